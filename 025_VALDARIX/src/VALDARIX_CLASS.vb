Imports System.IO
Imports System.Text

<Runtime.InteropServices.ProgId("VALDARIX_CLASS_NET.VALDARIX_CLASS")>
Partial Public Class VALDARIX_CLASS
    Dim arr_KeyValue As VALDARIX_COMFUNC.SyoriKeyValue
    Dim arr_ID(23) As VALDARIX_COMFUNC.DataBaseData

    Private lngIdCount As Integer                           '取得件数

    Dim strCapXmlFileName As String

    'G_INT_PDSELECT
    Dim int_PCSM01 As Integer = 0
    Dim int_PCSR01 As Integer = 1
    Dim int_PCST01 As Integer = 2
    Dim int_PCST02 As Integer = 3
    Dim int_PCST03 As Integer = 4
    Dim int_PCST04 As Integer = 5
    Dim int_PCST05 As Integer = 6
    Dim int_PCST06 As Integer = 7
    Dim int_PCST07 As Integer = 8
    Dim int_PCST08 As Integer = 9
    Dim int_PCST09 As Integer = 10
    Dim int_PCST10 As Integer = 11
    Dim int_PCST11 As Integer = 12
    Dim int_PCST12 As Integer = 13
    Dim int_PCST13 As Integer = 14
    Dim int_PCST14 As Integer = 15
    Dim int_PCST15 As Integer = 16
    Dim int_PCST16 As Integer = 17
    Dim int_PCST17 As Integer = 18
    Dim int_PCST18 As Integer = 19
    Dim int_PCST21 As Integer = 20
    Dim int_PCST22 As Integer = 21
    Dim int_PCRK01 As Integer = 22
    Dim int_PCST19 As Integer = 23
    Dim int_PCSM02 As Integer = 24
    Dim int_PCSM03 As Integer = 25
    Dim int_PCSM04 As Integer = 26
    Dim int_PCSR02 As Integer = 27
    Dim int_PCST20 As Integer = 28
    Dim int_PCST50 As Integer = 29
    Dim int_PCST51 As Integer = 30
    Dim int_PCST23 As Integer = 31
    Dim int_PCST24 As Integer = 32
    Dim int_PCST25 As Integer = 33
    Dim int_PCST26 As Integer = 34
    Dim int_PCSR03 As Integer = 35
    Dim int_PCST27 As Integer = 36
    Dim int_PCST28 As Integer = 37
    Dim int_PCRK02 As Integer = 38
    Dim int_PCSR04 As Integer = 39
    Dim int_PCSR05 As Integer = 40
    Dim int_PCST52 As Integer = 41
    Dim int_PCST53 As Integer = 42
    Dim int_PCST29 As Integer = 43
    Dim arr_csv(43) As Array

    ''' <summary>
    ''' ANSI alias. When the key or the file is missing, the empty default is copied into the
    ''' buffer, up to nSize characters.
    ''' </summary>
    Declare Function GetPrivateProfileStringP Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Dim intPDcount As Integer = 0
    Dim arrPXmlFile As ArrayList = New ArrayList()

    ''' <summary>
    ''' 明細書印刷メイン処理（ファイルサイズにより一括印刷／分割印刷を振り分け）
    ''' </summary>
    Public Function PrintCsv(ByVal strCsvFilePath As String,
                             ByVal lngPrintMode As Integer,
                             ByVal strPrintName As Object) As Integer

        Dim strAppPath As String
        Dim sbValue As New StringBuilder(512)
        strAppPath = ""
        Dim strOrgSize As String = ""
        Dim strSinSize As String = ""
        Dim strListSize As String = ""
        Dim dblOrgSize As Double = 0
        Dim dblSinSize As Double = 0
        Dim dblListSize As Double = 0

        ' Returns 0 or -1 from whichever path runs. The three size limits are read from VALDARIX.ini
        ' in the startup folder, in MB.
        strAppPath = System.Windows.Forms.Application.StartupPath

        ' The handler is set after StartupPath is read, so it covers the file lookup, the INI
        ' reads and both print calls.
        On Error GoTo ERR_PrintCsv

        Dim objFileInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(strCsvFilePath)

        PrintCsv = 0

        '元ファイルサイズ取得
        GetPrivateProfileStringP(VALDARIX_FILE_SESSION, VALDARIX_PART_ORGFILEF, "", sbValue, 512, strAppPath & "\VALDARIX.ini")
        strOrgSize = sbValue.ToString()
        FlagCheckP(strOrgSize, dblOrgSize)

        '単票ファイルサイズ取得
        GetPrivateProfileStringP(VALDARIX_FILE_SESSION, VALDARIX_PART_SINREPORT, "", sbValue, 512, strAppPath & "\VALDARIX.ini")
        strSinSize = sbValue.ToString()
        FlagCheckP(strSinSize, dblSinSize)

        '一覧ファイルサイズ取得
        GetPrivateProfileStringP(VALDARIX_FILE_SESSION, VALDARIX_PART_LISTREPORT, "", sbValue, 512, strAppPath & "\VALDARIX.ini")
        strListSize = sbValue.ToString()
        FlagCheckP(strListSize, dblListSize)

        ' A zero limit means the key is absent, non-numeric or not positive, so the file is
        ' printed whole without reading its length.
        If dblOrgSize = 0 Then
            Return PrintCsvA(strCsvFilePath, lngPrintMode, strPrintName)
        End If

        ' With OrgFileSize=10, the limit is 10,485,760 bytes. A 12,000,000-byte CSV goes to the
        ' split path, while a file of exactly 10,485,760 bytes is printed whole.
        If objFileInfo.Length > dblOrgSize Then
            Return PrintCsvP(strCsvFilePath, lngPrintMode, strPrintName, dblSinSize, dblListSize)
        End If

        Return PrintCsvA(strCsvFilePath, lngPrintMode, strPrintName)

ERR_PrintCsv:

        ' Shows the VB error number and text and logs them under the same code. PrintCsv therefore
        ' returns -1 here, or otherwise whatever the chosen print function returns.
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("明細書印刷メイン処理", "NEL10E9999", Err.Description)
        Return -1

    End Function

    ''' <summary>
    ''' 設定ファイルサイズ（MB）をバイト数に変換
    ''' </summary>
    Public Sub FlagCheckP(ByVal strFileSize As String, ByRef dblFileSize As Double)

        ' Positive values below VALDARIX_MIN_SIZE are raised to it, so "0.5" becomes 1,048,576 bytes.
        ' Zero, negative, non-numeric or failing input gives 0, which callers treat as no limit.
        Try
            If IsNumeric(strFileSize) Then
                If CDbl(strFileSize) > 0 Then
                    If CDbl(strFileSize) < VALDARIX_MIN_SIZE Then
                        dblFileSize = VALDARIX_MIN_SIZE * 1024 * 1024
                    Else
                        ' Fractions above the floor are kept. For example, "1.5" gives 1.5 × 1024
                        ' × 1024 = 1,572,864 bytes, and "2" gives 2,097,152.
                        dblFileSize = CDbl(strFileSize) * 1024 * 1024
                    End If
                Else
                    dblFileSize = 0
                End If
            Else
                dblFileSize = 0
            End If
        Catch ex As Exception
            dblFileSize = 0
        End Try

    End Sub

End Class
