' Shared helpers for importing a comma-separated file whose lines are a header (field 0 is 1),
' detail lines (2) and a footer (anything else), plus printer selection, string utilities and a
' ListView sorter. NACP01_DataSbt_Get reads the data type from the first line, and
' NACP01_N1030_Get looks it up through g_objADOCn. NACP01_CreateTable indexes the detail lines
' into blocks, storing sort keys with byte offset and length in g_dtSort and the header and footer
' in g_strHead and g_strEnd; NACP01_SortCsv then uses these to write TempSort.csv with the blocks
' in a chosen order. NACP01_GetInterfaceItemCnt fills g_dicInterfaceItemCntInfo through
' g_objPrintCsvADOCn, and NACP01_InterfaceLayoutEdit reads it to pad detail lines into NAC41.csv.
' Each consumer must therefore run after the function that fills the module state it reads.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Public Module NACP41

    Public Const g_strTmpCsvFolder As String = "\List\Work"
    ''' <summary>
    ''' プリンタ出力先（WorkフォルダもしくはExcel_Write.datの出力表にしたフォルダ「TMP&MEISYOU」）
    ''' </summary>
    ''' <remarks></remarks>
    Public g_strUsePrintFolder As String
    ''' <summary>
    ''' File name of the padded output that NACP01_InterfaceLayoutEdit writes under the
    ''' application's Files\Work folder; any earlier copy is deleted first.
    ''' </summary>
    Private Const NAC41_CSV As String = "NAC41.csv"

    ''' <summary>
    ''' Connection that the data type query in NACP01_N1030_Get runs on; it must be open before that
    ''' call.
    ''' </summary>
    Public g_objADOCn As Object                               'ADO コネクション

    ''' <summary>
    ''' Connection that NACP01_GetInterfaceItemCnt reads the item count table from; it is separate
    ''' from g_objADOCn and must be open before that call.
    ''' </summary>
    Public g_objPrintCsvADOCn As Object                       'ADO コネクション

    ''' <summary>
    ''' インタフェース項目数.csv情報取得用Dic
    ''' </summary>
    ''' <remarks></remarks>
    Public g_dicInterfaceItemCntInfo As Dictionary(Of String, Integer)

    ''' <summary>
    ''' Sort用のテーブル
    ''' </summary>
    ''' <remarks></remarks>
    Public g_dtSort As DataTable
    ''' <summary>
    ''' ヘッダ情報
    ''' </summary>
    ''' <remarks></remarks>
    Public g_strHead As String
    ''' <summary>
    ''' フッタ情報
    ''' </summary>
    ''' <remarks></remarks>
    Public g_strEnd As String
    ''' <summary>
    ''' <para>機能：windowsのプロファイルセクションからデータを取り出す</para>
    ''' <para>備考：GetPrivateProfileStringのWindows API関数宣言</para>
    ''' </summary>
    ''' <remarks></remarks>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
            (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, _
             <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, _
             <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, _
             ByVal lpReturnedString As System.Text.StringBuilder, _
             ByVal nSize As Integer, _
             <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ANSI entry point that reads one key of a section from the Windows profile; NACP01_GetPrinter
    ''' passes a preallocated string as the receiving buffer.
    ''' </summary>
    Public Declare Function GetProfileString Lib "kernel32" Alias "GetProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer) As Integer

    '機能      :取込ファイルのデータ種別取得
    '
    'ＩＮＰＵＴ    :strReadFile(取込ファイルパス)
    '        lngErrCD (エラーコード)
    '        strErrMsg (エラーメッセージ)
    'ＯＵＴＰＵＴ  :strDataSbt(取込データ種別)
    '
    '
    '備考      :
    '--------------------------------------------------------------------------------
    Function NACP01_DataSbt_Get( _
                ByVal strReadFile As String, _
                ByRef strDataSbt As String, _
                ByRef strToDo As String, _
                ByRef strSiCyo As String, _
                ByRef lngErrCD As Integer, _
                ByRef strErrMsg As String _
            ) As Boolean

        ' Reads only the first line of strReadFile, splits it on commas and returns fields 4, 7
        ' and 5 (zero based) as strDataSbt, strToDo and strSiCyo; True means the data type passed
        ' the length check. A first line with fewer than eight fields raises an index error, which
        ' the handler below turns into False.
        Dim objStreamReader As StreamReader = Nothing
        Dim strReadData As String
        Dim lngFilelen As Long
        Dim arrData() As String

        ' Any runtime error from here on jumps to the label at the end, which closes the reader if
        ' it was opened and clears strDataSbt; strToDo and strSiCyo keep whatever was set before
        ' the error.
        On Error GoTo NACP01_DataSbt_Get_Err

        objStreamReader = New StreamReader(strReadFile)

        ' The size is read through FileLen while the reader is already open, so a missing file
        ' fails first in the StreamReader constructor and reaches the handler.
        lngFilelen = FileLen(strReadFile)

        ' An empty file has no line to read, so the reader is closed and False is returned without
        ' calling ReadLine; no error has been raised at this point, so the code and message are
        ' copied from Err as it stands.
        If lngFilelen = 0 Then
            objStreamReader.Close()
            strDataSbt = ""              'データ種別
            lngErrCD = Err.Number
            strErrMsg = Err.Description
            Return False
        End If

        strReadData = objStreamReader.ReadLine()
        arrData = Split(strReadData, ",")
        ' Fields are trimmed but their quotes are kept here; only strDataSbt has its surrounding
        ' quotes removed further down, so strToDo and strSiCyo reach the caller as they appear in
        ' the file.
        strDataSbt = Trim(arrData(4))
        strToDo = Trim(arrData(7))
        strSiCyo = Trim(arrData(5))
        'データ種別の桁数ｃｈｋ
        If Microsoft.VisualBasic.Len(strDataSbt) < 3 Then
            ' The length test runs before the quotes are removed, so it counts them: "AB" is four
            ' characters and passes, then becomes AB, while a bare AB is two characters and is
            ' rejected with code -1.
            objStreamReader.Close()
            strDataSbt = ""              'データ種別
            lngErrCD = -1
            strErrMsg = "データ種別の桁数に誤りがあります。"
            Return False
        End If
        ' Only a value that both starts and ends with a double quote is unwrapped; Mid from
        ' position 2 with length Len - 2 drops exactly one character at each end, e.g. "E75" (five
        ' characters) gives E75.
        If Microsoft.VisualBasic.Left(strDataSbt, 1) = """" And Microsoft.VisualBasic.Right(strDataSbt, 1) = """" Then
            strDataSbt = Microsoft.VisualBasic.Mid(strDataSbt, 2, Microsoft.VisualBasic.Len(strDataSbt) - 2)
        End If


        objStreamReader.Close()

        Erase arrData

        ' Success is reported as code 0 with an empty message, the same shape the other functions
        ' here use.
        lngErrCD = 0
        strErrMsg = ""

        Return True
NACP01_DataSbt_Get_Err:
        If objStreamReader IsNot Nothing Then objStreamReader.Close()
        strDataSbt = ""              'データ種別
        lngErrCD = Err.Number
        strErrMsg = Err.Description
        Return False

    End Function

    '機能      :取込データ種別マスタの取得
    '
    'ＩＮＰＵＴ  　:strDataSbt(データ種別)
    '        lngErrCD (エラーコード)
    '        strErrMsg (エラーメッセージ)
    'ＯＵＴＰＵＴ :
    '        strDataSbtNM　（データ種別名称）
    '        strPrintUseKbn　（プリンタ出力使用区分）
    '
    '備考      :
    '--------------------------------------------------------------------------------
    Function NACP01_N1030_Get( _
                ByVal strDataSbt As String, _
                ByRef strDataSbtNM As String, _
                ByRef strPrintUseKbn As String, _
                ByRef lngErrCD As Integer, _
                ByRef strErrMsg As String _
            ) As Boolean

        ' Looks up strDataSbt in N1030_DATASBTTBL through g_objADOCn and returns the name and
        ' printer output flag of the first matching row. There is no error handler in this
        ' function, so a failure in CreateObject, Open or a field access propagates to the caller
        ' instead of coming back through lngErrCD.
        Dim rsN1030_DATASBTTBL As ADODB.Recordset
        Dim strSQL As String

        'データ区分の属するデータ種別名称を取得する
        rsN1030_DATASBTTBL = CreateObject("ADODB.Recordset")

        'SQLの設定
        strSQL = "SELECT * FROM N1030_DATASBTTBL" _
               & " WHERE N1030_DATASBT='" & Replace(strDataSbt, "'", "''") & "';"

        ' Cursor type 1 and lock type 3 are ADO's keyset cursor and optimistic locking; single
        ' quotes in the key were doubled above so the value stays inside the SQL string literal.
        rsN1030_DATASBTTBL.Open(strSQL, g_objADOCn, 1, 3)


        ' No matching row: the recordset is closed and released, and strPrintUseKbn is still set
        ' to its default "0", so a caller reading it after a False result gets a defined value.
        If rsN1030_DATASBTTBL.EOF Then
            rsN1030_DATASBTTBL.Close()
            rsN1030_DATASBTTBL = Nothing
            strDataSbtNM = ""              'データ種別名称
            strPrintUseKbn = "0"           'プリンタ出力使用区分（初期値）
            lngErrCD = -1
            strErrMsg = "該当のデータ種別がＤＢに存在しません。"
            Return False
        Else
            'データ種別名称
            strDataSbtNM = rsN1030_DATASBTTBL.Fields("N1030_DATASBTNM").Value.ToString

            'プリンタ出力使用区分
            If IsDBNull(rsN1030_DATASBTTBL.Fields("N1030_PRINTUSEKBN").Value) Then
                ' A NULL printer flag column falls back to the same default "0" used when the row
                ' is missing, so a NULL never reaches the caller as an empty flag.
                strPrintUseKbn = "0"       'プリンタ出力使用区分（初期値）
            Else
                strPrintUseKbn = rsN1030_DATASBTTBL.Fields("N1030_PRINTUSEKBN").Value.ToString
            End If

        End If

        ' Both the found and not-found paths close and release the recordset before returning.
        rsN1030_DATASBTTBL.Close()
        rsN1030_DATASBTTBL = Nothing

        lngErrCD = 0
        strErrMsg = ""

        Return True

    End Function

    ''' <summary>
    ''' Fills NACG41.cmbPrinter with the installed printer names, then selects the entry matching
    ''' the Windows default printer; False means no printer is installed (code -1) or a runtime
    ''' error occurred.
    ''' </summary>
    Public Function NACP01_GetPrinter(ByRef lngErrCD As Integer, ByRef strErrMsg As String) As Boolean
        On Error GoTo NACP01_GetPrinter_Err
        ' The list is cleared first so repeated calls do not append the same printers again.
        NACG41.cmbPrinter.Items.Clear()

        Dim strDefault As String
        Dim lngBuff As Integer
        Dim intPos As Short
        Dim i As Short
        '標準プリンタ名検索
        '2015/07/02 Ins Start --------------------------
        Dim strPrinter As String
        Dim lngPrintCount As Integer = 0
        Dim lngRTN As Integer
        lngPrintCount = Printing.PrinterSettings.InstalledPrinters.Count()
        For i = 0 To lngPrintCount - 1
            strPrinter = Printing.PrinterSettings.InstalledPrinters.Item(i)
            NACG41.cmbPrinter.Items.Add(strPrinter)
        Next i
        ' The count is checked after the loop, so with no printers the combo is left empty and the
        ' function returns before the default printer lookup.
        If lngPrintCount = 0 Then
            lngErrCD = -1
            strErrMsg = "プリンタ情報が設定されていません。"
            Return False
        End If

        '2015/07/02 Ins End ----------------------------

        lngBuff = 50
        ' A 50-character buffer of NUL characters receives the value; the Declare ByVal String
        ' form lets the API write into it, a longer value is cut to fit, and unused characters
        ' stay NUL.
        strDefault = New String(Chr(0), lngBuff)
        Dim strSection As String
        Dim strKey As String
        strSection = "windows"
        strKey = "device"

        ' Reads the device key of the windows section, whose value lists the printer name, driver
        ' and port separated by commas; if the key is missing, the default text 未定義 is copied
        ' instead.
        lngRTN = GetProfileString(strSection, strKey, "未定義", strDefault, lngBuff)

        ' Only the text before the first comma is the printer name. If the value has no comma, as
        ' with the default 未定義, intPos is 0, Left receives -1, and the resulting error ends in the
        ' handler with False.
        intPos = InStr(strDefault, ",")                  '","のバイト位置をサーチ
        strPrinter = Left(strDefault, intPos - 1)        'プリンター名称取得
        ' Each combo entry is compared with the name by exact equality; if none matches, the combo
        ' keeps no selection after the Clear above.
        For i = 0 To NACG41.cmbPrinter.Items.Count - 1    'Combo一覧比較ﾙｰﾌﾟ
            If NACG41.cmbPrinter.Items(i) = strPrinter Then
                NACG41.cmbPrinter.SelectedIndex = i       'プリンタ名称をcomboﾃﾞﾌｫ値に
                Exit For                                  '一致した時点でFor...Next抜ける
            End If
        Next i

        lngErrCD = 0
        strErrMsg = ""

        Return True

NACP01_GetPrinter_Err:

        ' Any runtime error in the listing or lookup is returned as Err's number and text.
        lngErrCD = Err.Number
        strErrMsg = Err.Description
        Return False

    End Function

    ''' <summary>
    ''' Splits sMoji on the separator string sBunk into the caller's array sTbl and returns how many
    ''' slots were filled. sTbl must already be large enough, because writing past its end raises an
    ''' error whose handler shows a message box and ends the whole application with End.
    ''' </summary>
    Public Function SplitMoji(ByVal sMoji As String, ByVal sBunk As String, ByRef sTbl() As String, Optional ByRef lMax As Integer = 0) As Integer
        '/* 機能：文字を指定した文字列で分割して配列に取り込む */
        '/* 引数：ARG1-FROM:分割する文字  ARG2-FROM:分割に使う文字列  */
        '/*       ARG3-TO  :分割後の文字列を格納する配列 */
        '/*       ARG4-IN  :配列に格納する最大数 (省略時は自動セット) */
        '/* 機能：文字を指定した文字で分割して配列に取り込む */
        '/* 戻値：配列数 */
        '/*                                             */

        On Error GoTo SplitMoji_Err

        ' A negative lMax is treated as 0, meaning no limit; because lMax is ByRef, the caller's
        ' variable is reset to 0 as well.
        If lMax < 0 Then lMax = 0
        Dim lBasLen As Integer = Microsoft.VisualBasic.Len(sBunk)
        Dim lX As Integer
        Dim lP As Integer

        ' The whole input is trimmed once, and each remainder is left-trimmed after a cut, so
        ' pieces lose leading spaces but keep any spaces before the separator: "a , b" split on
        ' "," gives "a " and "b".
        sMoji = Microsoft.VisualBasic.Trim(sMoji)
        lP = InStr(sMoji, sBunk)

        lX = 0
        ' The loop stops one slot before lMax so that the last slot can take the whole unsplit
        ' rest. Example with "a,b,c", "," and lMax 2: the first pass stores a, leaves b,c and sets
        ' lX to 1; then lMax > 2 fails, so b,c goes into sTbl(1) and 2 is returned.
        Do While Microsoft.VisualBasic.Len(sMoji) > 0 And lP > 0 And (lMax = 0 Or lMax > (lX + 1))
            sTbl(lX) = Microsoft.VisualBasic.Mid(sMoji, 1, lP - 1)
            ' Mid from lP + lBasLen skips the whole separator, which may be several characters
            ' long.
            sMoji = LTrim(Microsoft.VisualBasic.Mid(sMoji, lP + lBasLen))
            lP = InStr(sMoji, sBunk)
            lX = lX + 1
        Loop

        ' A non-empty remainder becomes the last piece. A trailing separator leaves an empty
        ' remainder that is not stored, so "a," yields one piece, and an all-blank input returns
        ' 0.
        If Microsoft.VisualBasic.Len(sMoji) > 0 Then
            sTbl(lX) = sMoji
            lX = lX + 1
        End If

        SplitMoji = lX
        Exit Function

SplitMoji_Err:
        MsgBox("文字分割関数でエラーが発生しました。 処理終了します。" & vbCrLf & " Code=" & CStr(Err.Number) & " Reason=" & Err.Description, MsgBoxStyle.Critical, "SplitMoji")
        End
    End Function

    '機能      :引数の用紙-"?"を取り出す
    '
    'ＩＮＰＵＴ    :
    '        strData (データ)
    'ＯＵＴＰＵＴ  :
    '        TrimMoji (取り出し後のデータ)
    '
    '備考      :
    '--------------------------------------------------------------------------------

    Public Function TrimMoji(ByRef sData As String) As String
        '機能：引数の用紙-"?"を取り出す

        If Microsoft.VisualBasic.InStr(1, sData, """") = 1 Then
            ' When the value starts with a double quote, one character is removed from each end,
            ' whatever the last one is, and the rest is trimmed, e.g. " A4" wrapped in quotes
            ' gives A4; otherwise the value is only trimmed. sData is ByRef but is not modified.
            TrimMoji = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Mid(sData, 2, Microsoft.VisualBasic.Len(sData) - 2))
        Else
            TrimMoji = Microsoft.VisualBasic.Trim(sData)
        End If

    End Function

    ''' <summary>
    ''' Cuts a string at its first NUL character, the form fixed-size buffers take after an API
    ''' fills them; a string with no NUL is returned unchanged, and "ABC" &amp; Chr(0) &amp; "x"
    ''' gives ABC.
    ''' </summary>
    Public Function NullTrim(ByVal sBuff As String) As String
        Dim lBuf As Integer = InStr(sBuff, Chr(&H0))

        If lBuf = 0 Then
            NullTrim = sBuff
        Else
            NullTrim = Microsoft.VisualBasic.Left(sBuff, lBuf - 1)
        End If
    End Function

    '機能      :存在するフォルダ検索
    '
    '返り値      :existパス
    '
    'ＩＮＰＵＴ    :strPath：検索するフォルダパス
    'ＯＵＴＰＵＴ  ：なし
    '
    '備考      :
    '--------------------------------------------------------------------------------
    Public Function NACP01_GetExsitFolder(ByVal strPath As String) As String

        ' Returns strPath with a trailing backslash if that folder exists; otherwise it recurses
        ' on the parent folder until one exists, so C:\A\B\C with only C:\A present gives C:\A\.
        ' If no ancestor exists, Parent eventually is Nothing, the FullName access raises, and
        ' every level returns an empty string through this handler.
        On Error GoTo NACP01_GetExsitFolder_Err

        'フォルダー存在チェック
        If Directory.Exists(strPath) = True Then
            Return strPath & "\"
        Else

            Dim newPath As DirectoryInfo = New DirectoryInfo(strPath)

            Return NACP01_GetExsitFolder(newPath.Parent.FullName)
        End If

        Exit Function

NACP01_GetExsitFolder_Err:

        Return ""

    End Function

    ''' <summary>
    ''' ＣＳＶ読込．ＣＳＶファイルを読込み，ＤｂaseTableへ設定する
    ''' </summary>
    ''' <param name="strReadFile">ｲﾝﾎﾟｰﾄCSVファイルパス</param>
    ''' <param name="lngErrCD">エラーコード</param>
    ''' <param name="strReason">エラー内容</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NACP01_CreateTable(ByVal strReadFile As String, ByRef lngErrCD As Integer, ByRef strReason As String) As Boolean

        ' Scans the Shift_JIS file once and records each block of detail lines as a row of
        ' g_dtSort: four sort keys plus the block's byte offset and byte length in the file. It
        ' also keeps the header line in g_strHead and the first line that is neither header nor
        ' detail in g_strEnd. NACP01_SortCsv depends on these offsets matching the same file byte
        ' for byte.
        Const MAX_HED_BODY As Integer = 3
        Dim lngRunFlg As Integer
        ' lngSeekIdx is the byte offset where the line being read starts, and lngSeek is the start
        ' offset of the block currently open; their difference is the block length.
        Dim lngSeek As Integer
        Dim lngSeekIdx As Integer
        Dim lngSize As Integer
        Dim strBuf As String
        Dim strData() As String
        Dim strDataSbt As String = ""
        ' blnFirst becomes True at the first block start, so that start only opens a block and
        ' every later start first closes the previous one.
        Dim blnFirst As Boolean = False

        ' Errors jump to [CATCH], which puts lngRunFlg, the last stage number reached, in front of
        ' the error text.
        On Error GoTo [CATCH]

        '2016/03/02 SortのテーブルをＩｍｐｏｒｔ後生成  ↓ 
        g_dtSort = New DataTable("NACD41")
        ' A new table and a cleared footer on each call keep rows and footer from a previous file
        ' out of this one; strSortKey below has four slots, 0 to MAX_HED_BODY, because VB array
        ' bounds are inclusive.
        g_strEnd = Nothing
        '2016/03/02 SortのテーブルをＩｍｐｏｒｔ後生成  ↑
        Dim strSortKey(MAX_HED_BODY) As String

        ' GRPSTART and GRPSIZE, columns 4 and 5, hold the byte offset and length that
        ' NACP01_SortCsv reads back by index; the first four are string keys that its sort
        ' expression can name.
        g_dtSort.Columns.Add("SERVICEYM", Type.GetType("System.String"))
        g_dtSort.Columns.Add("JIGNO", Type.GetType("System.String"))
        g_dtSort.Columns.Add("JIKYUNO", Type.GetType("System.String"))
        g_dtSort.Columns.Add("YOWUSIKI", Type.GetType("System.String"))
        g_dtSort.Columns.Add("GRPSTART", Type.GetType("System.Int32"))
        g_dtSort.Columns.Add("GRPSIZE", Type.GetType("System.Int32"))

        '読込ファイルチェック
        lngRunFlg = 1
        Using objStreamReader = New StreamReader(strReadFile, System.Text.Encoding.GetEncoding("Shift_JIS"))

            Do While objStreamReader.Peek() >= 0

                lngRunFlg = 2
                strBuf = objStreamReader.ReadLine()
                ' Quotes are removed before splitting, so the field tests below see bare values;
                ' field 0 is the record kind: 1 header, 2 detail, anything else the footer that
                ' ends the scan.
                strData = strBuf.Replace(Chr(34), "").Split(",")
                Select Case strData(0)
                    Case "1"
                        g_strHead = strBuf
                        ' Blocks start no earlier than just past the header: its Shift_JIS byte
                        ' count plus 2 for a CR LF ending, so a 40-byte header at offset 0 puts
                        ' lngSeek at 42. Field 4 of the header selects which detail layout rules
                        ' apply below.
                        lngSeek = lngSeekIdx + Encoding.GetEncoding("Shift_JIS").GetByteCount(strBuf) + 2
                        strDataSbt = strData(4)
                    Case "2"
                        ' For E75 and B73, the subtype is field 3 and the block-start marker 01 is
                        ' field 4; for B72, E72 and E73 they sit one field earlier. Detail lines
                        ' of other data types or unlisted subtypes never start a block and count
                        ' toward whichever block is open.
                        Select Case strDataSbt
                            Case "E75"
                                Select Case strData(3)
                                    Case "J121", "J131", "J141", "J221", "L121"
                                        ' Only a line whose field 4 is 01 starts a block, and the
                                        ' lines after it add to its length until the next start.
                                        ' Example: starts at offsets 42 and 142 close the first
                                        ' block as GRPSTART 42, GRPSIZE 100.
                                        lngRunFlg = 3
                                        '最初の１行目
                                        If strData(4) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(8)
                                            strSortKey(1) = strData(10)
                                            strSortKey(2) = strData(11)
                                            strSortKey(3) = strData(3)
                                        End If
                                    Case "J311", "J312", "J321"
                                        ' For these subtypes every line starts its own block
                                        ' without a 01 test, so each line is placed separately by
                                        ' the sort.
                                        lngRunFlg = 4
                                        If Not blnFirst Then
                                            blnFirst = True
                                        Else
                                            lngSize = lngSeekIdx - lngSeek
                                            g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                        End If
                                        lngSeek = lngSeekIdx
                                        strSortKey(0) = strData(5)
                                        strSortKey(1) = strData(7)
                                        ' The third key comes from field 8 when field 4 is 03 for
                                        ' J312 or J321, and from field 9 otherwise.
                                        If strData(4) = "03" And (strData(3) = "J312" OrElse strData(3) = "J321") Then
                                            strSortKey(2) = strData(8)
                                        Else
                                            strSortKey(2) = strData(9)
                                        End If
                                        strSortKey(3) = strData(3)
                                    Case "J611"
                                        ' The fourth key joins the subtype with field 9, so J611
                                        ' blocks of one subtype can also be ordered by that field.
                                        lngRunFlg = 5
                                        '最初の１行目
                                        If strData(4) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(5)
                                            strSortKey(1) = strData(7)
                                            strSortKey(2) = strData(8)
                                            strSortKey(3) = strData(3) & strData(9)
                                        End If
                                    Case "J411", "J421"
                                        ' Same block rule as the J121 group, with keys taken from
                                        ' fields 5, 8 and 9.
                                        lngRunFlg = 6
                                        If strData(4) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(5)
                                            strSortKey(1) = strData(8)
                                            strSortKey(2) = strData(9)
                                            strSortKey(3) = strData(3)
                                        End If
                                End Select
                            Case "B73"
                                Select Case strData(3)
                                    Case "K121", "K122", "K221"
                                        ' Same block rule and key fields as the J121 group of E75.
                                        lngRunFlg = 7
                                        '最初の１行目
                                        If strData(4) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(8)
                                            strSortKey(1) = strData(10)
                                            strSortKey(2) = strData(11)
                                            strSortKey(3) = strData(3)
                                        End If
                                    Case "K311", "K321"
                                        ' As in the J311 group, each line is its own block; the 03
                                        ' test names the same two subtypes as this Case, so field
                                        ' 8 is taken for every line whose field 4 is 03.
                                        lngRunFlg = 22
                                        If Not blnFirst Then
                                            blnFirst = True
                                        Else
                                            lngSize = lngSeekIdx - lngSeek
                                            g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                        End If
                                        lngSeek = lngSeekIdx
                                        strSortKey(0) = strData(5)
                                        strSortKey(1) = strData(7)
                                        If strData(4) = "03" And (strData(3) = "K311" OrElse strData(3) = "K321") Then
                                            strSortKey(2) = strData(8)
                                        Else
                                            strSortKey(2) = strData(9)
                                        End If
                                        strSortKey(3) = strData(3)
                                    Case "K611"
                                        ' Same as the J611 group: the fourth key joins the subtype
                                        ' with field 9.
                                        lngRunFlg = 8
                                        '最初の１行目
                                        If strData(4) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(5)
                                            strSortKey(1) = strData(7)
                                            strSortKey(2) = strData(8)
                                            strSortKey(3) = strData(3) & strData(9)
                                        End If
                                    Case "K411", "K421"
                                        ' Same as the J411 group, with keys from fields 5, 8 and
                                        ' 9.
                                        lngRunFlg = 9
                                        If strData(4) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(5)
                                            strSortKey(1) = strData(8)
                                            strSortKey(2) = strData(9)
                                            strSortKey(3) = strData(3)
                                        End If
                                End Select
                            Case "B72"
                                Select Case strData(2)
                                    Case "B721"
                                        ' This layout yields only two keys; keys 2 and 3 are set
                                        ' to empty strings so that they compare equal across its
                                        ' blocks.
                                        lngRunFlg = 19
                                        '最初の１行目
                                        If strData(3) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(4)
                                            strSortKey(1) = strData(6)
                                            strSortKey(2) = ""
                                            strSortKey(3) = ""
                                        End If
                                End Select
                            Case "E72"
                                Select Case strData(2)
                                    Case "E721"
                                        ' Same two-key rule as B721, with the subtype in field 2
                                        ' and the start marker in field 3.
                                        lngRunFlg = 20
                                        '最初の１行目
                                        If strData(3) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(4)
                                            strSortKey(1) = strData(6)
                                            strSortKey(2) = ""
                                            strSortKey(3) = ""
                                        End If
                                End Select
                            Case "E73"
                                Select Case strData(2)
                                    Case "E731"
                                        ' Same two-key rule as B721 and E721.
                                        lngRunFlg = 21
                                        '最初の１行目
                                        If strData(3) = "01" Then
                                            If Not blnFirst Then
                                                blnFirst = True
                                            Else
                                                lngSize = lngSeekIdx - lngSeek
                                                g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)
                                            End If
                                            lngSeek = lngSeekIdx
                                            strSortKey(0) = strData(4)
                                            strSortKey(1) = strData(6)
                                            strSortKey(2) = ""
                                            strSortKey(3) = ""
                                        End If
                                End Select
                        End Select
                    Case Else
                        ' The first line whose kind is neither 1 nor 2 is kept as the footer and
                        ' ends the scan; any lines after it are not read, so they are not indexed.
                        g_strEnd = strBuf
                        Exit Do
                End Select
                lngRunFlg = 10
                ' Advances by the line's Shift_JIS byte count plus 2 for CR LF, so a 98-byte line
                ' at 42 moves it to 142; the footer leaves the loop before this step, so
                ' lngSeekIdx then stays at the footer's start.
                lngSeekIdx += Encoding.GetEncoding("Shift_JIS").GetByteCount(strBuf) + 2
            Loop

            lngRunFlg = 11
            ' Without a footer, lngSeekIdx has reached the end of the data, so the last block runs
            ' to the end of the file.
            lngSize = lngSeekIdx - lngSeek
            ' The last block is closed here and ends before the footer. This row is added even if
            ' no block start was seen; it then runs from the line after the header and its keys are unset.
            g_dtSort.Rows.Add(strSortKey(0), strSortKey(1), strSortKey(2), strSortKey(3), lngSeek, lngSize)


        End Using

        Return True

[CATCH]:
        ' g_dtSort keeps the rows added before the error; lngRunFlg shows which layout branch or
        ' step was running, e.g. 3 for a J121-group line with too few fields.
        lngErrCD = Err.Number
        strReason = "(RunFlag = " & lngRunFlg & ")" & Err.Description
        Return False

    End Function

    ''' <summary>
    ''' ＣＳＶソート．CSVをソートし，ですティーマ．インサートテーブルを作成する
    ''' </summary>
    ''' <param name="strReadFile">ｲﾝﾎﾟｰﾄCSVファイルパス</param>
    ''' <param name="strSort">ソート順</param>
    ''' <param name="lngErrCD">エラーコード</param>
    ''' <param name="strReason">エラー内容</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NACP01_SortCsv(ByVal strReadFile As String, ByVal strSort As String, ByRef lngErrCD As Integer, ByRef strReason As String) As Boolean

        ' Rewrites strReadFile into Files\Work\TempSort.csv under the application folder: the
        ' header line, then each block recorded by NACP01_CreateTable copied as raw bytes in
        ' sorted order, then the footer. It must run after NACP01_CreateTable on the same
        ' unchanged file, because it relies on the stored offsets and lengths.
        Dim sortRows() As DataRow
        Dim lngRunFlg As Integer
        Dim dataRow As DataRow
        Dim byteBuf(0) As Byte
        Dim strWorkDir As String

        On Error GoTo [CATCH]
        ' strSort is a DataTable sort expression over g_dtSort's column names, such as "SERVICEYM,
        ' JIGNO"; Select with no filter returns every row in that order.
        lngRunFlg = 12

        '２６ソート
        sortRows = g_dtSort.Select(Nothing, strSort)

        'ワーキングディレクトリの設定
        strWorkDir = My.Application.Info.DirectoryPath & "\Files\Work\"
        If Not System.IO.Directory.Exists(strWorkDir) Then
            lngRunFlg = 13
            System.IO.Directory.CreateDirectory(strWorkDir)
        End If
        ' The writer below opens in append mode, so an earlier TempSort.csv is deleted first;
        ' otherwise the new output would be added after its old content.
        If System.IO.File.Exists(strWorkDir & "TempSort.csv") Then
            lngRunFlg = 14
            System.IO.File.Delete(strWorkDir & "TempSort.csv")
        End If
        lngRunFlg = 15
        ' The reader is used only for its underlying stream, which is positioned and read
        ' directly, so its text decoding and buffer play no part.
        Using objStreamReader = New StreamReader(strReadFile, System.Text.Encoding.GetEncoding("Shift_JIS"))
            Using objStreamWriter = New StreamWriter(strWorkDir & "TempSort.csv", True, System.Text.Encoding.GetEncoding("Shift_JIS"))

                lngRunFlg = 16
                ' The header is written as text and then flushed; the blocks go straight to
                ' BaseStream, bypassing the writer's buffer, so without this Flush the header
                ' could land after them.
                objStreamWriter.WriteLine(g_strHead)
                objStreamWriter.Flush()

                lngRunFlg = 17
                For Each dataRow In sortRows
                    ' Item(4) and Item(5) are GRPSTART and GRPSIZE; seeking to the start and
                    ' copying GRPSIZE bytes moves a whole block, line endings included, without
                    ' decoding it. Example: start 42, size 100 copies bytes 42 through 141.
                    objStreamReader.BaseStream.Position = dataRow.Item(4)
                    ' ReDim with upper bound n gives n + 1 bytes, one more than is read; only the
                    ' first n are written.
                    ReDim byteBuf(dataRow.Item(5))
                    objStreamReader.BaseStream.Read(byteBuf, 0, dataRow.Item(5))
                    objStreamWriter.BaseStream.Write(byteBuf, 0, dataRow.Item(5))
                    objStreamWriter.Flush()
                Next

                lngRunFlg = 18
                ' In VB a string compared with Nothing also equals an empty string, so the footer
                ' is written only when NACP01_CreateTable found a non-empty one.
                If Not g_strEnd = Nothing Then
                    objStreamWriter.WriteLine(g_strEnd)
                    objStreamWriter.Flush()
                End If
            End Using
        End Using

        Return True

[CATCH]:
        lngErrCD = Err.Number
        strReason = "(RunFlag = " & lngRunFlg & ")" & Err.Description
        Return False

    End Function

    '機能      :インタフェース項目数の取得
    '
    'ＩＮＰＵＴ  　:
    'ＯＵＴＰＵＴ :なし
    '
    '備考      :
    '--------------------------------------------------------------------------------
    Function NACP01_GetInterfaceItemCnt( _
            ByRef lngErrCD As Integer, _
            ByRef strErrMsg As String _
        ) As Boolean

        ' Loads every row of VALDARIX_03_INTERFACEKOUMOKUSUU whose delete flag is 0 into
        ' g_dicInterfaceItemCntInfo, keyed by three fields joined together and valued by the item
        ' count; NACP01_InterfaceLayoutEdit looks its keys up there, so this must run first.
        Dim rsVALDARIX_03_INTERFACEKOUMOKUSUU As ADODB.Recordset
        Dim strSQL As String
        Dim strKey As String
        Dim intKoumokuSuu As Integer

        Try
            ' A new dictionary is made on each call, so counts from an earlier load are gone even
            ' when this call fails.
            g_dicInterfaceItemCntInfo = New Dictionary(Of String, Integer)

            rsVALDARIX_03_INTERFACEKOUMOKUSUU = CreateObject("ADODB.Recordset")

            'SQLの設定
            strSQL = "SELECT * FROM VALDARIX_03_INTERFACEKOUMOKUSUU" _
                   & " WHERE VALDARIX_03_DELFLG = 0;"

            ' This reads from g_objPrintCsvADOCn, not g_objADOCn. Rows whose VALDARIX_03_DELFLG is
            ' not 0 are left out.
            rsVALDARIX_03_INTERFACEKOUMOKUSUU.Open(strSQL, g_objPrintCsvADOCn, 1, 3)


            ' An empty result is reported as error -1, since the dictionary would then hold no
            ' keys for the layout step.
            If rsVALDARIX_03_INTERFACEKOUMOKUSUU.EOF Then
                rsVALDARIX_03_INTERFACEKOUMOKUSUU.Close()
                rsVALDARIX_03_INTERFACEKOUMOKUSUU = Nothing
                lngErrCD = -1
                strErrMsg = "インタフェース項目数がＤＢに存在しません。"
                Return False
            End If

            ' The three fields are joined without a separator. Dictionary.Add throws on a key
            ' already present, which ends the load through the Catch with the dictionary only
            ' partly filled.
            While Not rsVALDARIX_03_INTERFACEKOUMOKUSUU.EOF
                '辞書のキー項目は交換識別+入力    　　　　 +レコード種別
                strKey = rsVALDARIX_03_INTERFACEKOUMOKUSUU.Fields("VALDARIX_03_KOKANSIKIBETU").Value.ToString & _
                    rsVALDARIX_03_INTERFACEKOUMOKUSUU.Fields("VALDARIX_03_NYURYOKUSIKIBETU").Value.ToString & _
                    rsVALDARIX_03_INTERFACEKOUMOKUSUU.Fields("VALDARIX_03_RECODESYUBETU").Value.ToString
                ' The count is assigned to an Integer without a NULL check; a NULL value raises a
                ' conversion error and ends in the Catch.
                intKoumokuSuu = rsVALDARIX_03_INTERFACEKOUMOKUSUU.Fields("VALDARIX_03_INTERFACEKOUMOKUSUU").Value
                'Dicへ取得したインタフェース項目の設定
                g_dicInterfaceItemCntInfo.Add(strKey, intKoumokuSuu)

                'レコード移動
                rsVALDARIX_03_INTERFACEKOUMOKUSUU.MoveNext()
            End While

            rsVALDARIX_03_INTERFACEKOUMOKUSUU.Close()
            rsVALDARIX_03_INTERFACEKOUMOKUSUU = Nothing

            lngErrCD = 0
            strErrMsg = ""
            Return True

        Catch ex As Exception

            ' VB fills Err for exceptions caught by Try/Catch, so the code and text here come from
            ' the caught exception.
            lngErrCD = Err.Number
            strErrMsg = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies a Shift_JIS CSV line by line into Files\Work\NAC41.csv, widening each detail line
    ''' (kind 2) with empty fields until it has the item count that g_dicInterfaceItemCntInfo gives
    ''' for its key; header, footer and lines already long enough are written unchanged.
    ''' NACP01_GetInterfaceItemCnt must have filled the dictionary first.
    ''' </summary>
    Public Function NACP01_InterfaceLayoutEdit(ByVal strReadFile As String, ByRef lngErrCD As Integer, ByRef strErrMsg As String) As Boolean

        Dim strWorkDir As String = ""
        Dim lngRunFlag As Integer = 19
        Dim strKey As String = ""
        Dim Line As String = ""
        Dim strReadDatas() As String
        Dim strLineArray() As String
        Dim strDataSbt As String = ""
        Dim intKomokuSuKa As Integer = 0
        Dim intAddCnt As Integer = 0

        Try

            strWorkDir = My.Application.Info.DirectoryPath & "\Files\Work\"
            If Not System.IO.Directory.Exists(strWorkDir) Then
                lngRunFlag = 19
                System.IO.Directory.CreateDirectory(strWorkDir)
            End If
            ' The writer opens in append mode, so an earlier NAC41.csv is deleted to keep old
            ' lines out of the new file.
            If System.IO.File.Exists(strWorkDir & NAC41_CSV) Then
                lngRunFlag = 20
                System.IO.File.Delete(strWorkDir & NAC41_CSV)
            End If


            Using objStreamReader = New StreamReader(strReadFile, System.Text.Encoding.GetEncoding("Shift_JIS"))
                Using objStreamWriter = New StreamWriter(strWorkDir & NAC41_CSV, True, System.Text.Encoding.GetEncoding("Shift_JIS"))

                    Try

                        '取込ファイルの読込終端まで繰り返し
                        Do While objStreamReader.Peek() >= 0

                            lngRunFlag = 21
                            Line = objStreamReader.ReadLine()
                            ' The same line is split twice: strReadDatas has quotes removed for
                            ' key building and counting, while strLineArray keeps the fields as
                            ' written so that the output retains its quoting.
                            strReadDatas = Line.Replace(Chr(34), "").Split(",")
                            strLineArray = Line.Split(",")

                            ' The data type from field 4 of the kind 1 line decides how the key is
                            ' built for every later detail line.
                            If strReadDatas(0) = "1" Then
                                strDataSbt = strReadDatas(4)
                            ElseIf strReadDatas(0) = "2" Then

                                lngRunFlag = 22

                                strKey = strReadDatas(2)

                                ' Keys match the dictionary's three joined fields: E75 and B73
                                ' append fields 3 and 4, B72, E72 and E73 append 0000 and field 3,
                                ' and any other type appends 000000. Example: E721 with field 3 of
                                ' 01 gives E721000001.
                                If strDataSbt <> "E75" AndAlso strDataSbt <> "B73" Then
                                    If strDataSbt = "B72" OrElse strDataSbt = "E72" OrElse strDataSbt = "E73" Then
                                        strKey = strKey & "0000" & strReadDatas(3)
                                    Else
                                        strKey = strKey & "000000"
                                    End If
                                Else
                                    strKey = strKey & strReadDatas(3) & strReadDatas(4)
                                End If

                                ' Item throws for a key that is not in the dictionary, so one such
                                ' line stops the whole copy with RunFlag 23; the lookup also fails
                                ' if the dictionary was never created.
                                lngRunFlag = 23
                                'すでに 同一データ交換識別が含まれるのであれば継続
                                intKomokuSuKa = g_dicInterfaceItemCntInfo.Item(strKey)

                                ' Length - 2 leaves the last two fields out of the count, and the
                                ' padding goes in ahead of them. Example: count 10 on a line of 10
                                ' fields: 10 > 8, so 2 empty fields are inserted before the final
                                ' two, giving 12 fields.
                                lngRunFlag = 24
                                'データを読み込むまでの配列の数とインタフェース項目数を比較
                                'インタフェースマスタ定義のほうが データの数より大きいのであれば空値で補填
                                If intKomokuSuKa > strReadDatas.Length - 2 Then
                                    intAddCnt = intKomokuSuKa - (strReadDatas.Length - 2)

                                    Dim lstadd As New List(Of String)
                                    lstadd.AddRange(strLineArray)
                                    '追加必要数分だけ 補填値である空値を保持する配列へ追加する
                                    For intLn As Integer = 0 To intAddCnt - 1
                                        ' Inserting at Count - 2 each time keeps the two original
                                        ' last fields at the end, with all new empty fields just
                                        ' before them.
                                        lstadd.Insert(lstadd.Count - 2, String.Empty)
                                    Next

                                    ' Rejoined with plain commas, so the added fields are empty
                                    ' and unquoted while the original fields keep their quoting.
                                    Line = String.Join(",", lstadd.ToArray)

                                End If
                            End If

                            ' Every line, changed or not, is written in file order; flushing after
                            ' each line means lines already processed stay in NAC41.csv if a later
                            ' one fails.
                            objStreamWriter.WriteLine(Line)
                            objStreamWriter.Flush()
                        Loop
                        objStreamReader.Close()
                        objStreamWriter.Close()

                    Catch ex As Exception

                        ' A failing line reports its stage: 21 for reading or a header without
                        ' field 4, 22 for a detail line with too few fields to build its key, 23
                        ' for a missing key, 24 for padding.
                        objStreamReader.Close()
                        objStreamWriter.Close()

                        lngErrCD = Err.Number
                        strErrMsg = "(RunFlag = " & lngRunFlag & ")" & Err.Description
                        Return False
                    End Try

                End Using
            End Using

            Return True

        Catch ex As Exception

            ' Reached for failures before the copy loop, such as creating the folder, deleting the
            ' old file or opening either stream.
            lngErrCD = Err.Number
            strErrMsg = "(RunFlag = " & lngRunFlag & ")" & Err.Description
            Return False
        End Try

    End Function

    ''' <summary>
    ''' IComparer for ListViewItems that compares the text of one sub-item column, ignoring case,
    ''' and reverses the result for descending order; with SortOrder.None, which the constructor
    ''' sets, every pair compares equal, so Order must be set before sorting.
    ''' </summary>
    Public Class ListViewColumnSorter
        Implements System.Collections.IComparer

        Public ColumnToSort As Integer
        Public OrderOfSort As System.Windows.Forms.SortOrder
        ''' <summary>
        ''' The parameterless CaseInsensitiveComparer uses the current thread's culture to compare
        ''' the texts.
        ''' </summary>
        Public ObjectCompare As System.Collections.CaseInsensitiveComparer

        Public Sub New()
            ' 列の初期化
            ColumnToSort = 0

            ' 順序の初期化
            OrderOfSort = System.Windows.Forms.SortOrder.None

            ' CaseInsensitiveComparerオブジェクトの初期化
            ObjectCompare = New System.Collections.CaseInsensitiveComparer()
        End Sub

        ''' <summary>
        ''' SubItems index 0 is the item's own text, so SortColumn 0 sorts by the first column.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements System.Collections.IComparer.Compare

            Dim compareResult As Integer

            Dim listviewX As System.Windows.Forms.ListViewItem
            Dim listviewY As System.Windows.Forms.ListViewItem

            ' 比較するListViewItemにキャスト
            listviewX = CType(x, System.Windows.Forms.ListViewItem)
            listviewY = CType(y, System.Windows.Forms.ListViewItem)

            ' それぞれテキストを比べる
            compareResult = ObjectCompare.Compare(listviewX.SubItems(ColumnToSort).Text, listviewY.SubItems(ColumnToSort).Text)

            ' 並び順に応じた結果を返す
            If OrderOfSort = SortOrder.Ascending Then
                Return compareResult
            ElseIf OrderOfSort = SortOrder.Descending Then
                ' Negating the ascending result reverses the order without a second comparison.
                Return (-compareResult)
            Else
                ' Returning 0 for every pair leaves the sort no order to impose.
                Return (0)
            End If
        End Function

        ''' <summary>
        ''' The public fields ColumnToSort and OrderOfSort can also be set directly; these
        ''' properties read and write the same values.
        ''' </summary>
        Public Property SortColumn() As Integer
            Set(ByVal Value As Integer)
                ColumnToSort = Value
            End Set
            Get
                Return ColumnToSort
            End Get
        End Property

        Public Property Order() As System.Windows.Forms.SortOrder
            Set(ByVal Value As System.Windows.Forms.SortOrder)
                OrderOfSort = Value
            End Set
            Get
                Return OrderOfSort
            End Get
        End Property

    End Class

End Module
