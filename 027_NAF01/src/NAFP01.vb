' Reads and validates an INI settings file, fills the list view on NAFG01 with its sections, and
' allocates and stores message-type code pairs in table N1020_DENBSBTTBL. IniFileRead first calls
' GetSessionName to count the bracketed sections and check them against COUNT in [main]. It then
' reads each numbered section into one list row. DenbnSbtGet derives the next up/down code pair
' from the table and sets the flag to 2. DensoTblUpdate takes a N1020DENBSBTTBL record, that flag
' and the down code, and inserts or updates both rows through the shared connection g_objADOCn.
Option Strict Off
Option Explicit On
Imports ADODB

Module NAFP01

    '-------------------------------------------------------------------------------
    '　機能：INIファイルの値を取得
    '　戻値：True  - 正常
    '　　　：False - 異常
    '　備考：
    '-------------------------------------------------------------------------------
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Returns True only after every numbered section passes all checks. Each failed check sets
    ''' strErrMsg and returns False at once. A runtime error jumps to IniFileReadErr, which sets a
    ''' different message, so the caller can tell a bad file from a failed read.
    ''' </summary>
    Public Function IniFileRead(ByRef strIniFile As String, ByRef strErrMsg As String) As Boolean

        ' One buffer is reused for every key read, and each GetPrivateProfileString call
        ' overwrites it.
        Dim str_sess As System.Text.StringBuilder = New System.Text.StringBuilder(512)
        Dim valIniVal As String                                 'INIファイルから取得した値(文字設定)
        Dim i As Integer
        Dim objListItem As ListViewItem
        Dim wrkITM1, wrkITM1_KEY, wrkITM2, wrkITM3, wrkITM4, wrkITM5 As String
        Dim key_ttl_ary As String
        Dim key_ttl_array() As String

        On Error GoTo IniFileReadErr

        IniFileRead = False

        '---------------------------------------------------------
        '送信連絡情報取得＆重複チェック
        '---------------------------------------------------------
        'INIファイルからSendConnectionの中身確認
        GetPrivateProfileString("main", "COUNT", "", str_sess, 1024, strIniFile.Clone)
        valIniVal = NACP41.NullTrim(str_sess.ToString)

        ' In Visual Basic a string compares equal to Nothing when it is empty, so a missing COUNT
        ' key and an empty value both fail here.
        If valIniVal = Nothing Then
            IniFileRead = False
            strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
            Exit Function
        End If

        If Not IsNumeric(valIniVal) Then
            IniFileRead = False
            strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
            Exit Function
        End If

        key_ttl_ary = Nothing
        '全てのセッションを取得
        key_ttl_ary = GetSessionName(strIniFile)

        ' Drops the trailing comma that GetSessionName leaves. For example, "main,1,2," becomes
        ' "main,1,2", which splits into three names with UBound 2, so COUNT must be 2 because
        ' [main] takes one section. An empty result compares equal to Nothing and is not cut.
        If key_ttl_ary <> Nothing Then
            key_ttl_ary = key_ttl_ary.Substring(0, key_ttl_ary.Length - 1)
        End If

        '配列に変換
        key_ttl_array = key_ttl_ary.Split(","c)

        'INIファイルのCOUNTと[]角かっこの個数が合っているか確認
        If Not (Val(valIniVal) = UBound(key_ttl_array)) Then
            IniFileRead = False
            strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
            Exit Function
        End If

        'リストビューをクリア
        NAFG01.lstListView.Items.Clear()

        '全てのセッション数分ループさせる
        For i = 1 To CInt(Val(valIniVal))

            '独自情報を取得
            GetPrivateProfileString(i, "DOKUJIINF", "", str_sess, 512, strIniFile.Clone)
            ' The section name passed is the loop number i, converted to a string under Option
            ' Strict Off, so sections must be named [1] to [COUNT]. The names GetSessionName found
            ' are only counted, never matched. The list was cleared before the loop, so a failure
            ' part way through leaves rows for the earlier sections on screen.
            wrkITM1 = NACP41.NullTrim(str_sess.ToString)

            '取得NGならFALSE
            If wrkITM1 = Nothing Then
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            End If
            ' Counts bytes in the system default ANSI encoding, where a double-byte character
            ' counts as 2. Adding 9 and comparing with 25 allows at most 16 bytes. For example, 8
            ' double-byte characters make 16 bytes and pass, while 9 make 18 and fail.
            If System.Text.Encoding.Default.GetByteCount(wrkITM1) + 9 > 25 Then
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            End If

            '独自情報編集を取得
            GetPrivateProfileString(i, "DOKUJIINF_DETAIL", "", str_sess, 512, strIniFile.Clone)
            wrkITM1_KEY = NACP41.NullTrim(str_sess.ToString)

            '取得NGならFALSE
            If wrkITM1_KEY = Nothing Then
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            End If
            ' The detail text may use at most 60 bytes in the same default encoding.
            If System.Text.Encoding.Default.GetByteCount(wrkITM1_KEY) > 60 Then
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            End If

            'パラメータ使用有無を取得
            GetPrivateProfileString(i, "PARAM_UMU", "", str_sess, 512, strIniFile.Clone)
            wrkITM2 = NACP41.NullTrim(str_sess.ToString)

            ' PARAM_UMU is optional and defaults to "0". A non-numeric value fails, and Val of 2
            ' or more fails, so 0 and 1 pass.
            If wrkITM2 = Nothing Then
                'NULLの場合0
                wrkITM2 = "0"

            ElseIf Not IsNumeric(wrkITM2) Then
                'NUMERIC以外FALSE
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            Else
                If Val(wrkITM2) >= 2 Then
                    IniFileRead = False
                    strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                    Exit Function
                End If
            End If

            'ファイルサイズ制限を取得
            GetPrivateProfileString(i, "FILESIZE_LIMIT", "", str_sess, 512, strIniFile.Clone)
            wrkITM3 = NACP41.NullTrim(str_sess.ToString)

            ' FILESIZE_LIMIT defaults to "1024" when absent. Numeric values above 2147483647, the
            ' largest 32-bit Integer, are rejected.
            If wrkITM3 = Nothing Then
                'NULLの場合デフォルト1024
                wrkITM3 = "1024"

            ElseIf Not IsNumeric(wrkITM3) Then
                'NUMERIC以外FALSE
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            Else
                If Val(wrkITM3) > 2147483647 Then
                    IniFileRead = False
                    strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                    Exit Function
                End If
            End If

            'テンポラリファイル制限を取得
            GetPrivateProfileString(i, "TEMPUFILE_LIMIT", "", str_sess, 512, strIniFile.Clone)
            wrkITM4 = NACP41.NullTrim(str_sess.ToString)

            ' TEMPUFILE_LIMIT follows the same rules as FILESIZE_LIMIT but defaults to "100".
            If wrkITM4 = Nothing Then
                'NULLの場合デフォルト100
                wrkITM4 = "100"

            ElseIf Not IsNumeric(wrkITM4) Then
                'NUMERIC以外FALSE
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            Else
                If Val(wrkITM4) > 2147483647 Then
                    IniFileRead = False
                    strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                    Exit Function
                End If
            End If

            '返信要否を取得
            GetPrivateProfileString(i, "RESPONSEINF_UMU", "", str_sess, 512, strIniFile.Clone)
            wrkITM5 = NACP41.NullTrim(str_sess.ToString)

            '取得NGならFALSE
            If wrkITM5 = Nothing Then
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            End If

            '数値以外ならFALSE
            If Not IsNumeric(wrkITM5) Then
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            End If

            '0,1以外ならFALSE
            If Val(wrkITM5) >= 2 Then
                IniFileRead = False
                strErrMsg = "送信連絡情報設定ファイルを正常に取得できませんでした。"
                Exit Function
            End If

            '値を表示
            objListItem = NAFG01.lstListView.Items.Add(CStr(i))

            ' A new item from Items.Add holds one subitem, its own text. So each Count check finds
            ' exactly the index being set, Insert is taken, and columns 1 to 6 are appended in
            ' order. The Text branch runs only for an item that already has those columns.
            With objListItem

                '独自情報
                If .SubItems.Count > 1 Then
                    .SubItems(1).Text = wrkITM1
                Else
                    .SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, wrkITM1))
                End If

                '独自情報編集
                If .SubItems.Count > 2 Then
                    .SubItems(2).Text = wrkITM1_KEY
                Else
                    .SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, wrkITM1_KEY))
                End If

                'パラメータ使用有無
                If .SubItems.Count > 3 Then
                    .SubItems(3).Text = wrkITM2
                Else
                    .SubItems.Insert(3, New ListViewItem.ListViewSubItem(Nothing, wrkITM2))
                End If

                'ファイルサイズ制限
                If .SubItems.Count > 4 Then
                    .SubItems(4).Text = wrkITM3
                Else
                    .SubItems.Insert(4, New ListViewItem.ListViewSubItem(Nothing, wrkITM3))
                End If

                'テンポラリファイル制限
                If .SubItems.Count > 5 Then
                    .SubItems(5).Text = wrkITM4
                Else
                    .SubItems.Insert(5, New ListViewItem.ListViewSubItem(Nothing, wrkITM4))
                End If

                '返信要否
                If .SubItems.Count > 6 Then
                    .SubItems(6).Text = wrkITM5
                Else
                    .SubItems.Insert(6, New ListViewItem.ListViewSubItem(Nothing, wrkITM5))
                End If

            End With
            objListItem = Nothing

        Next

        ' Reached only when all COUNT sections were read and validated.
        IniFileRead = True
        Exit Function

IniFileReadErr:

        ' Catches runtime errors only. Validation failures have already exited with their own
        ' message.
        IniFileRead = False
        strErrMsg = "送信連絡情報設定ファイルの取得に失敗しました。"
        Exit Function

    End Function

    ''' <summary>
    ''' Returns every section name in file order, each followed by a comma, such as "main,1,2,". It
    ''' returns "" when the file has no sections or when reading throws.
    ''' </summary>
    Public Function GetSessionName(ByVal strPath As String) As String
        Dim stream As System.IO.StreamReader
        Dim work_str As String
        Dim strKey As String
        Dim strSessionNames As String = ""

        Try

            '処理情報の取得
            stream = New System.IO.StreamReader(strPath, System.Text.Encoding.Default)

            ' The StreamReader constructor runs before this existence check. A missing file
            ' therefore throws in the constructor, and the Catch returns "".
            If System.IO.File.Exists(strPath) = True Then     '指定したファイルが存在すればTrue
                Do Until stream.Peek() < 0

                    work_str = stream.ReadLine 'データの読込

                    '空行以外
                    If work_str <> "" Then
                        '先頭の文字が"["、末尾の文字が"]"
                        If (work_str.Substring(0, 1) = "[") And (work_str.Substring(work_str.Length - 1, 1) = "]") Then
                            strKey = work_str.Substring(1, work_str.Length - 2)
                            '角かっこを取り除いたセッション名に","を付けて保持
                            strSessionNames &= strKey & ","
                        End If
                    End If
                Loop
            End If
            stream.Close()

            GetSessionName = strSessionNames '　検索完了
        Catch ex As System.Exception
            GetSessionName = "" ' 検索失敗
        End Try
    End Function

    ''-------------------------------------------------------------------------------
    ''　機能：電文種別の新規採番
    ''　引数：ByRef strDenbnsbt - 電文種別
    ''　　　：ByRef strDenbnsbt_K - 下り電文種別
    ''　戻値：
    ''　備考：
    ''-------------------------------------------------------------------------------
    Public Sub DenbnSbtGet(ByRef strDenbnsbt As String, ByRef strDenbnsbt_K As String, ByRef intUpFlg As Short, ByVal strSubject As Object)
        ' Computes the next free up-link code and its paired down-link code from the codes already
        ' stored. It returns them through the ByRef arguments and sets intUpFlg to 2, the value
        ' DensoTblUpdate treats as a new registration.
        Dim proc_rs As ADODB.Recordset = New ADODB.Recordset         '処理レコードオブジェクト
        Dim sql As String

        On Error GoTo DenbnSbtGet_Err

        ' Only up-link codes are read, those starting with A, C, E or G. The paired down-link
        ' codes start with the next letter, B, D, F or H.
        sql = "SELECT * FROM N1020_DENBSBTTBL" & _
        " WHERE (N1020_DENBNSBT LIKE 'A%') OR (N1020_DENBNSBT LIKE 'C%')" & _
        " OR (N1020_DENBNSBT LIKE 'E%') OR (N1020_DENBNSBT LIKE 'G%')" & _
        " ORDER BY N1020_DENBNSBT ASC;"

        proc_rs.Open(sql, g_objADOCn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockReadOnly)

        ' With no up-link codes stored, allocation starts at A1 with down code B1.
        If proc_rs.EOF Then
            proc_rs.Close()
            strDenbnsbt = "A1"
            strDenbnsbt_K = "B1"
            intUpFlg = 2
            Exit Sub
        Else
            ' Rows are sorted ascending, so the last row holds the highest existing code, and the
            ' new code is derived from it.
            proc_rs.MoveLast()
            strDenbnsbt = proc_rs.Fields("N1020_DENBNSBT").Value

            ' The second character steps from 1 to 9, then to A, then through the letters. For
            ' example, A3 becomes A4, A9 becomes AA, and AK becomes AL.
            If (IsNumeric(Mid(strDenbnsbt, 2, 1))) Then
                If Mid(strDenbnsbt, 2, 1) = "9" Then
                    strDenbnsbt = Mid(strDenbnsbt, 1, 1) & "A"
                Else
                    strDenbnsbt = Mid(strDenbnsbt, 1, 1) & CStr(Val(Mid(strDenbnsbt, 2, 1)) + 1)
                End If
            Else
                ' After Z the first letter moves up by two, skipping the down-link letter, and the
                ' digit restarts at 1. For example, AZ becomes C1.
                If Mid(strDenbnsbt, 2, 1) = "Z" Then
                    strDenbnsbt = CStr(Chr(Asc(Mid(Trim(strDenbnsbt), 1, 1)) + 2)) & "1"
                Else
                    strDenbnsbt = Mid(strDenbnsbt, 1, 1) & CStr(Chr(Asc(Mid(Trim(strDenbnsbt), 2, 1)) + 1))
                End If
            End If
            ' The down code is the up code's first letter plus one, with the same second
            ' character. For example, A4 gives B4 and C1 gives D1.
            strDenbnsbt_K = CStr(Chr(Asc(Mid(Trim(strDenbnsbt), 1, 1)) + 1)) & Mid(strDenbnsbt, 2, 1)

        End If

        intUpFlg = 2
        proc_rs.Close()

        Exit Sub
DenbnSbtGet_Err:
        ' On any error the code is cleared and the flag is set to 0. strDenbnsbt_K keeps whatever
        ' value it had before the error.
        strDenbnsbt = ""
        intUpFlg = 0

    End Sub

    ''-------------------------------------------------------------------------------
    ''　機能：電送マスタを更新
    ''　引数：type_N1020 - 電送マスタレコード
    ''　　　：intUpFlg - 更新フラグ、1-更新、2-新規
    ''　戻値：True  - 正常
    ''　　　：False - 異常
    ''　備考：
    ''-------------------------------------------------------------------------------
    Public Function DensoTblUpdate(ByRef typN1020 As N1020DENBSBTTBL, ByVal intUpFlg As Object, ByVal strDenbnsbt_K As Object) As Boolean
        ' Writes an up-link row and its down-link partner in N1020_DENBSBTTBL according to
        ' intUpFlg. Any exception returns False.
        Dim errinfo As String
        Dim sqlstring As String

        Try
            DensoTblUpdate = False

            ' Only 1 (update) and 2 (new) run SQL. Any other value, such as the 0 that DenbnSbtGet
            ' sets on failure, executes nothing and still returns True.
            Select Case intUpFlg

                Case 1              '更新
                    ' Updates only the editable settings of the existing up-link row. The code,
                    ' subject, direction and system columns keep their values.
                    sqlstring = "UPDATE N1020_DENBSBTTBL SET" & _
                    " N1020_DENBNNM = '" & SqlText(typN1020.strTblDenbnnm) & "'," & _
                    "N1020_PARAMETERKBN = '" & SqlText(typN1020.strTblParameterkbn) & "'," & _
                    "N1020_TEMPFILESIZE = " & typN1020.lngTblTempfilesize & "," & _
                    "N1020_FILETEMPSUU = " & typN1020.lngTblFiletempsuu & "," & _
                    "N1020_RETURNKBN = '" & SqlText(typN1020.strTblReturnkbn) & "'" & _
                    " WHERE N1020_DENBNSBT = '" & SqlText(typN1020.strTblDenbnsbt) & "';"

                    ' The statements run in the caller's transaction, which commits or rolls back
                    ' the whole update; on an error the function returns False.
                    g_objADOCn.Execute(sqlstring)

                    ' The down-link row gets only its name changed, to the up-link name plus the
                    ' "_下り" suffix, so the two names stay paired.
                    sqlstring = "UPDATE N1020_DENBSBTTBL SET" & _
                    " N1020_DENBNNM = '" & SqlText(typN1020.strTblDenbnnm) & "_下り'" & _
                    " WHERE N1020_DENBNSBT = '" & SqlText(strDenbnsbt_K) & "';"

                    g_objADOCn.Execute(sqlstring)

                Case 2              '新規
                    ' The values follow the column list in the same order. Note that FILETEMPSUU
                    ' comes before TEMPFILESIZE here, the reverse of the UPDATE above.
                    sqlstring = "INSERT INTO N1020_DENBSBTTBL (" _
                    & "N1020_DENBNSBT" & "," _
                    & "N1020_DENBNNM" & "," _
                    & "N1020_SUBJECT" & "," _
                    & "N1020_SNDRCVKBN" & "," _
                    & "N1020_PARAMETERKBN" & "," _
                    & "N1020_MAILMAKESBT" & "," _
                    & "N1020_RETURNKBN" & "," _
                    & "N1020_FILETEMPSUU" & "," _
                    & "N1020_TEMPFILESIZE" & "," _
                    & "N1020_YOBI1" & "," _
                    & "N1020_YOBI2" & "," _
                    & "N1020_YOBI3" & "," _
                    & "N1020_YOBI4" & "," _
                    & "N1020_YOBI5" & "," _
                    & "N1020_SYSUSERID" & "," _
                    & "N1020_SYSREGDATE" & "," _
                    & "N1020_SYSUPDDATE" & "," _
                    & "N1020_DUMMY" & _
                    ") VALUES ('" _
                    & SqlText(typN1020.strTblDenbnsbt) & "','" _
                    & SqlText(typN1020.strTblDenbnnm) & "','" _
                    & SqlText(typN1020.strTblSubject) & "','" _
                    & SqlText(typN1020.strTblSndrcvkbn) & "','" _
                    & SqlText(typN1020.strTblParameterkbn) & "','" _
                    & SqlText(typN1020.strTblMailmakesbt) & "','" _
                    & SqlText(typN1020.strTblReturnkbn) & "'," _
                    & typN1020.lngTblFiletempsuu & "," _
                    & typN1020.lngTblTempfilesize & ",'" _
                    & SqlText(typN1020.strTblYobi1) & "','" _
                    & SqlText(typN1020.strTblYobi2) & "','" _
                    & SqlText(typN1020.strTblYobi3) & "','" _
                    & SqlText(typN1020.strTblYobi4) & "','" _
                    & SqlText(typN1020.strTblYobi5) & "','" _
                    & SqlText(typN1020.strTblSysuserid) & "','" _
                    & typN1020.dteTblSysregdate & "','" _
                    & typN1020.dteTblSysupddate & "','" _
                    & SqlText(typN1020.strTblDummy) & "')"

                    g_objADOCn.Execute(sqlstring)

                    '下り電文種別を登録
                    sqlstring = "INSERT INTO N1020_DENBSBTTBL (" _
                    & "N1020_DENBNSBT" & "," _
                    & "N1020_DENBNNM" & "," _
                    & "N1020_SUBJECT" & "," _
                    & "N1020_SNDRCVKBN" & "," _
                    & "N1020_PARAMETERKBN" & "," _
                    & "N1020_MAILMAKESBT" & "," _
                    & "N1020_RETURNKBN" & "," _
                    & "N1020_FILETEMPSUU" & "," _
                    & "N1020_TEMPFILESIZE" & "," _
                    & "N1020_YOBI1" & "," _
                    & "N1020_YOBI2" & "," _
                    & "N1020_YOBI3" & "," _
                    & "N1020_YOBI4" & "," _
                    & "N1020_YOBI5" & "," _
                    & "N1020_SYSUSERID" & "," _
                    & "N1020_SYSREGDATE" & "," _
                    & "N1020_SYSUPDDATE" & "," _
                    & "N1020_DUMMY" & _
                    ") VALUES ('" _
                    & SqlText(strDenbnsbt_K) & "','" _
                    & SqlText(typN1020.strTblDenbnnm) & "_下り" & "','" _
                    & "Transmit Contact','2','0','0','0',0,0,'" _
                    & SqlText(typN1020.strTblYobi1) & "','" _
                    & SqlText(typN1020.strTblYobi2) & "','" _
                    & SqlText(typN1020.strTblYobi3) & "','" _
                    & SqlText(typN1020.strTblYobi4) & "','" _
                    & SqlText(typN1020.strTblYobi5) & "','" _
                    & SqlText(typN1020.strTblSysuserid) & "','" _
                    & typN1020.dteTblSysregdate & "','" _
                    & typN1020.dteTblSysupddate & "','" _
                    & SqlText(typN1020.strTblDummy) & "')"

                    ' The down-link row copies the name with the "_下り" suffix, the spare columns,
                    ' the user and the dates from the record. The subject is fixed to 'Transmit
                    ' Contact', SNDRCVKBN to '2', the other flag columns to '0', and both numeric
                    ' limits to 0.
                    g_objADOCn.Execute(sqlstring)
            End Select

            ' Reached only after every statement for the chosen case has run without an exception.
            DensoTblUpdate = True
            Exit Function

        Catch ex As System.Exception

            ' The message is kept only in a local variable. The caller sees just the False return.
            errinfo = ex.Message
            Exit Function

        End Try

    End Function

    'SQL文字列リテラル用に単一引用符をエスケープ
    Private Function SqlText(ByVal value As Object) As String
        ' Appending "" turns Nothing into an empty string. Each single quote is then doubled so
        ' the value stays inside a SQL string literal, for example "it's" becomes "it''s". The
        ' date values in DensoTblUpdate are not passed through here; they become text by Visual
        ' Basic's default Date conversion.
        Return Replace(CStr(value & ""), "'", "''")
    End Function

    ''' <summary>
    ''' Holds one row of N1020_DENBSBTTBL for DensoTblUpdate, with one field per column that the
    ''' INSERT writes.
    ''' </summary>
    Public Structure N1020DENBSBTTBL
        Public strTblDenbnsbt As String
        Public strTblDenbnnm As String
        Public strTblSubject As String
        Public strTblSndrcvkbn As String
        Public strTblParameterkbn As String
        Public strTblMailmakesbt As String
        Public strTblReturnkbn As String
        ''' <summary>
        ''' These two limits are 32-bit Integer fields despite the lng prefix, so they hold values
        ''' up to 2147483647, the same bound IniFileRead checks.
        ''' </summary>
        Public lngTblFiletempsuu As Integer
        Public lngTblTempfilesize As Integer
        Public strTblYobi1 As String
        Public strTblYobi2 As String
        Public strTblYobi3 As String
        Public strTblYobi4 As String
        Public strTblYobi5 As String
        Public strTblSysuserid As String
        Public dteTblSysregdate As Date
        Public dteTblSysupddate As Date
        Public strTblDummy As String
    End Structure

End Module
