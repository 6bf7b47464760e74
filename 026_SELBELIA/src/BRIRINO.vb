' Rewrites the Nengou key in the Other Information section of an N_Entry.ini file with a fixed
' list of era entries, and keeps item data in a structure of the AccessData class. Main stops if
' another process with the same name is running, removes any old error log, then calls
' Ini_NEntry_Update. That function returns an empty string on success or a message on failure, and
' Main writes a log file only in the failure case. The install location comes from registry subkey
' names, and the INI file is changed through the Win32 profile API.
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Public Class AccessData

    '項目データ用
    Public Structure lstC020DataIns
        Dim strSCCD As String
        Dim strSICD As String
        Dim strSFNM As String
        Dim strSSNM As String
        Dim intUNIT As Integer
        Dim intTIMEF As Integer
        Dim intTIMET As Integer
        Dim strCALCF As String
        Dim strSNDC As String
        Dim strUNF As String
        Dim strVST As String
        Dim strVED As String
        Dim strUDT As String
        Public Sub New(ByVal pSCCD As String,
                       ByVal pSICD As String,
                       ByVal pSFNM As String,
                       ByVal pSSNM As String,
                       ByVal pUNIT As String,
                       ByVal pTIMEF As Integer,
                       ByVal pTIMET As Integer,
                       ByVal pCALCF As String,
                       ByVal pSNDC As String,
                       ByVal pUNF As String,
                       ByVal pVST As String,
                       ByVal pVED As String,
                       ByVal pUDT As String)
            strSCCD = pSCCD
            strSICD = pSICD
            strSFNM = pSFNM
            strSSNM = pSSNM
            ' CInt throws when pUNIT is not numeric and rounds halves to even, so "2.5" becomes 2.
            intUNIT = CInt(pUNIT)
            intTIMEF = pTIMEF
            intTIMET = pTIMET
            strCALCF = pCALCF
            strSNDC = pSNDC
            strUNF = pUNF
            strVST = pVST
            strVED = pVED
            strUDT = pUDT
        End Sub
    End Structure

End Class

Module BRIRINO

    'INIファイル更新関数宣言
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" _
       (ByVal lpApplicationName As String,
        ByVal lpKeyName As String,
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String,
        ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Each entry is a number and a name joined by a colon, and the entries are separated by
    ''' slashes.
    ''' </summary>
    Private Const Nengou As String = "1:明治/2:大正/3:昭和/4:平成/5:令和"

    '書き込むエラーログファイル
    Private ReadOnly m_ErrLogFile As String =
Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "BRIRINO.err")

    '処理振り分け
    Public Sub Main()

        Dim StrMsg As String = String.Empty
        Dim StrName As String = String.Empty

        '二重起動チェック
        If Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length - 1 > 0 Then
            End
        End If
        ' Dir returns an empty string when the file is missing, so Kill only runs on an existing
        ' log.
        If Dir(m_ErrLogFile) <> "" Then
            Kill(m_ErrLogFile)
        End If

        '処理呼び振分け
        StrMsg = Ini_NEntry_Update()


        ' An empty message means success, so no log is left behind.
        If String.IsNullOrEmpty(StrMsg) Then
            File.Delete(m_ErrLogFile)
        Else
            'エラー発生時
            WriteErrLog(StrMsg)
        End If
    End Sub

    ''' <summary>
    ''' エラーログファイルにエラー文言を書き込む
    ''' </summary>
    ''' <param name="pStrMsg">エラーログに書き込むエラーメッセージ</param>
    Private Sub WriteErrLog(ByVal pStrMsg As String)
        ' Opening the path without the append flag overwrites the file, so the log only ever holds
        ' the latest message.
        Using writeObj As New StreamWriter(m_ErrLogFile)
            writeObj.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "))
            writeObj.Write(pStrMsg)
            writeObj.Flush()
            writeObj.Close()
        End Using
    End Sub

    ''' <summary>
    ''' N_Entry.iniに記載されている元号情報の更新処理
    ''' </summary>
    Private Function Ini_NEntry_Update() As String

        Dim fileSaveName As String
        Dim MyAssembly As System.Reflection.Assembly

        Dim nRet As Integer
        Dim Errormsg As String = String.Empty
        Dim strInstallPath_Name As String = String.Empty

        '"Installer"の"Assemblies"以下を列挙
        Dim assembliesKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Installer\Assemblies")
        ' A missing Installer\Assemblies key gives an empty array, so the loop is skipped and the
        ' install path error is returned.
        Dim installfoldersubkey() As String =
                If(assembliesKey Is Nothing, New String() {}, assembliesKey.GetSubKeyNames())
        For Each subKeyName As String In installfoldersubkey
            'それぞれのキーを列挙する
            If subKeyName.EndsWith("NAA01.exe", StringComparison.CurrentCultureIgnoreCase) Then
                ' The first subkey name that ends in NAA01.exe wins, and later matches are
                ' ignored.
                strInstallPath_Name = subKeyName
                Exit For
            End If
        Next subKeyName

        'インストールパスを取得できない場合、処理を終了
        If strInstallPath_Name.Length = 0 Then
            Errormsg = "インストールパスの取得が失敗しました。"

            Return Errormsg
        Else
            ' Subkey names use "|" where a path has "\". Only the root is kept, so
            ' "C:|Apps|NAA01.exe" gives "C:\", and the INI path becomes "C:\NAA01\N_Entry.ini".
            strInstallPath_Name = Directory.GetDirectoryRoot(strInstallPath_Name.Replace("|", "\\"))

            '現在、実行されているアセンブリを取得します
            MyAssembly = Assembly.GetExecutingAssembly()


            '書き込むファイル指定
            fileSaveName = strInstallPath_Name & "NAA01\N_Entry.ini"

            If File.Exists(fileSaveName) = False Then
                Errormsg = "N_Entry.iniが存在しません"
                Return Errormsg
            Else

                'データを消してから更新する
                nRet = BRIRINO.WritePrivateProfileString("Other Information", "Nengou", Nothing, fileSaveName)
                ' Passing Nothing as the value removes the key, and a return of 0 means the API
                ' call failed.
                If nRet = 0 Then
                    Errormsg = "N_Entry.iniの情報のNengou削除に失敗しました"
                    Return Errormsg
                End If

                'データを更新する
                nRet = BRIRINO.WritePrivateProfileString("Other Information", "Nengou", Nengou, fileSaveName)
                ' The new value is only written after the old key has been deleted successfully.
                If nRet = 0 Then
                    Errormsg = "N_Entry.iniの情報のNengou書き込みに失敗しました"
                    Return Errormsg
                End If
            End If
        End If

        ' This line is reached only when both writes succeed, so the message is still empty here.
        Return Errormsg

    End Function

End Module
