Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' SELTETIA10 (022): CheckSendFile.ExecCheckSendFile が &lt;app&gt;\FileS\Work\ の送付ファイルを ErrChkS.mdb の定義でチェックする。
''' </summary>
Public Class SELTETIA10Tests

    ''' <summary>ErrChkS.mdb、System\Log、FileS\Work、MyNumber を持つ新しいアプリケーションフォルダ (\ 区切り)。</summary>
    Friend Shared Function NewApp(Optional ByVal withDb As Boolean = True) As String
        ' Each folder is created under the temporary directory. The returned path is rewritten
        ' with \ separators. Callers that touch the disk themselves, such as LogText and the copy
        ' in the Japanese-name test, turn it back to /.
        Dim app As String = Suite.TempDir()
        For Each d As String In {"System/Log", "FileS/Work", "MyNumber"}
            Directory.CreateDirectory(Path.Combine(app, d))
        Next
        ' Pass False to leave ErrChkS.mdb out. The missing-database tests rely on this, and so
        ' does the test that seeds its own definitions and copies the database afterwards.
        If withDb Then
            Suite.FreshDb("ErrChkS")
            File.Copy(Path.Combine(Suite.Out, "ErrChkS.mdb"), Path.Combine(app, "ErrChkS.mdb"))
        End If
        Return app.Replace("/", "\")
    End Function

    ''' <summary>行を Shift_JIS で書いた送付ファイル。</summary>
    Friend Shared Function WriteFile(ByVal file As String, ByVal ParamArray lines() As String) As String
        ' Every line, the last included, ends in CRLF. Shift_JIS encoding makes each kanji take
        ' two bytes, which is what the byte-length rules count.
        System.IO.File.WriteAllText(file, String.Join(vbCrLf, lines) & vbCrLf, Suite.Sjis)
        Return file
    End Function

    ''' <summary>エラーリストの D1 行の「値|項目名|エラー内容」。</summary>
    Friend Shared Function Errors(ByVal list As String) As String()
        Dim rows As New List(Of String)
        For Each line As String In System.IO.File.ReadAllLines(list, Suite.Sjis)
            ' Only detail rows are read. For a row such as
            ' "D1","2","3","訂正区分","コード値が誤っています。","2,2,…", Substring(6) drops the leading "D1","
            ' (six characters). Splitting on "," then gives f(0)="2", f(1)="3", f(2)="訂正区分" and
            ' f(3)= the message. The result is 3|訂正区分|コード値が誤っています。.
            If line.StartsWith("""D1"",") Then
                Dim f() As String = line.Substring(6).Split({""","""}, StringSplitOptions.None)
                rows.Add(f(1) & "|" & f(2) & "|" & f(3).TrimEnd(","c).TrimEnd(""""c))
            End If
        Next
        Return rows.ToArray()
    End Function

    Friend Shared Function LogText(ByVal app As String) As String
        ' The checker's log is a per-day file named yyyyMMdd.log under System/Log, so this helper
        ' reads today's file in Shift_JIS. It only works while the date has not changed since the
        ' run.
        Return System.IO.File.ReadAllText(Path.Combine(app.Replace("\", "/"), "System/Log", Date.Now.ToString("yyyyMMdd") & ".log"), Suite.Sjis)
    End Function

    ''' <summary>
    ''' Control record for data kind 522 whose fourth field declares one data record. Tests change
    ''' that count, for example to 2 in the clean-file test and 20 in the paging test, when they add
    ''' records.
    ''' </summary>
    Private Const Ctrl As String = "1,1,0,1,522,,1234567890,,1,202404,"
    ''' <summary>
    ''' A data record that passes every rule, numbered 2, so it directly follows the control record.
    ''' </summary>
    Private Const Data As String = "2,2,J511,1234567890,1,20240401,3,5,11,10,0"

    ''' <summary>app\FileS\Work\IN.csv をチェックする。戻り値、テンプレート名、エラーリスト (無ければ Nothing)。</summary>
    Private Shared Function Check(ByVal app As String, ByRef template As String, ByRef list As String, ByVal ParamArray lines() As String) As Integer
        ' The file goes in FileS\Work because a file anywhere else makes ExecCheckSendFile return
        ' -1, as FileOutsideFileSWorkReturns0 shows.
        Dim chk As String = WriteFile(app & "\FileS\Work\IN.csv", lines)
        Dim err As String = app & "\FileS\Work\ERR.csv"
        ' template is preset to "x" so a test can see the checker overwrite it: with "" for a
        ' clean file and "SELTETIA10.XML" when there are errors.
        template = "x"
        Dim rc As Integer = New SELTETIA10.CheckSendFile().ExecCheckSendFile(chk, err, template)
        ' list is Nothing when no error list was written, which is what a clean file produces.
        list = If(System.IO.File.Exists(err), err, Nothing)
        Return rc
    End Function

    Private Shared Function ErrorsOf(ByVal ParamArray lines() As String) As String()
        Dim template As String = "", list As String = ""
        ' 9 is the return value for a file with errors; each caller of ErrorsOf expects at least
        ' one error row.
        Assert.Equal(9, Check(NewApp(), template, list, lines))
        Return Errors(list)
    End Function

    <Fact>
    Public Sub CleanFileReturns0AndWritesNoList()
        Dim app As String = NewApp(), template As String = "", list As String = ""
        ' The control count is raised to 2 for the two data records, and the end record is
        ' numbered 4. The log then reports 4 records in total and 0 errors.
        Assert.Equal(0, Check(app, template, list, Ctrl.Replace(",1,522", ",2,522"), Data, "2,3,J511,1234567890,2,20240402,1,1,13,01,0", "3,4"))
        Assert.Equal("", template)
        Assert.Null(list)
        Assert.Contains("対象ファイル：IN.csv （総件数：4、エラー件数：0）", LogText(app))
    End Sub

    <Fact>
    Public Sub ErrorsGiveTheListWith18RowsAPage()
        ' The control record declares 20 data records. Records 2 to 21 all carry the invalid
        ' correction type 3, so each produces exactly one error: 20 in all.
        Dim lines As New List(Of String) From {"1,1,0,20,522,,1234567890,,1,202404,"}
        For i As Integer = 2 To 21
            lines.Add("2," & i & ",J511,1234567890,3,20240401,3,5,11,10,0")
        Next
        lines.Add("3,22")
        Dim app As String = NewApp(), template As String = "", list As String = ""
        Assert.Equal(9, Check(app, template, list, lines.ToArray()))
        Assert.Equal("SELTETIA10.XML", template)
        Dim text() As String = System.IO.File.ReadAllLines(list, Suite.Sjis)
        Assert.Equal("""M"",簡易チェックエラーリスト,""" & app & "\FileS\Work\IN.csv"",""" & list & """", text(0))
        Assert.StartsWith("""H1"",""522:事業所訂正連絡票情報"",""IN.csv"",""令和", text(1))
        Assert.EndsWith(""",1", text(1))
        Assert.Equal("""D1"",""2"",""3"",""訂正区分"",""コード値が誤っています。"",""2,2,J511,1234567890,3,20240401,3,5,11,10,0""", text(2))
        Assert.EndsWith(""",2", text(20))
        Assert.Equal("""E""", text(23))
        Assert.Equal(24, text.Length)
        Assert.Contains("（総件数：22、エラー件数：20）", LogText(app))
    End Sub

    <Fact>
    Public Sub SkippedRecordNumberIsListedForTheRestOfTheBlock()
        ' Record number 4 follows 1 where 2 was due. Both it and the end record numbered 5 are
        ' listed, so one gap marks the rest of its block.
        Assert.Equal({"4|レコード番号|レコード番号が連続していません。", "5|レコード番号|レコード番号が連続していません。"}, ErrorsOf(Ctrl, "2,4,J511,1234567890,1,20240401,3,5,11,10,0", "3,5"))
    End Sub

    <Theory>
    <InlineData("1,1,0,1,522,,1234567890,,1,202404,,x", "1|レコード番号|項目数が誤っています。")>
    <InlineData("1,1,1,1,522,,1234567890,,1,202404,", "1|ボリューム通番|コード値が誤っています。")>
    <InlineData("1,1,0,1,999,,1234567890,,1,202404,", "999|データ種別|コード値が誤っています。")>
    <InlineData("1,1,0,1,522,123456,1234567890,,1,202404,", "123456|市町村番号|市町村・事業所・都道府県番号は一つだけ設定してください。")>
    <InlineData("1,1,0,1,522,,1234567890,,2,202404,", "2|媒体区分|コード値が誤っています。")>
    <InlineData("1,1,0,1,522,,1234567890,,1,202413,", "202413|処理対象年月|日付が誤っています。")>
    Public Sub ControlRecordRules(ByVal ctrlRecord As String, ByVal expected As String)
        ' Only the named error must be present; other rows may appear beside it.
        Assert.Contains(expected, ErrorsOf(ctrlRecord, Data, "3,3"))
    End Sub

    ''' <summary>
    ''' Each body follows Ctrl, and every error is reported against record 1. "3,2" alone has no
    ''' data record. A lone data record has no end record. Two data records do not match Ctrl's
    ''' declared count of 1.
    ''' </summary>
    <Theory>
    <InlineData("3,2", "1|レコード番号|データレコードがありません。")>
    <InlineData("2,2,J511,1234567890,1,20240401,3,5,11,10,0", "1|レコード番号|エンドレコードがありません。")>
    <InlineData("2,2,J511,1234567890,1,20240401,3,5,11,10,0|2,3,J511,1234567890,1,20240401,3,5,11,10,0|3,4", "1|レコード件数|レコード件数とデータレコードの件数が一致しません。")>
    Public Sub BlockRules(ByVal body As String, ByVal expected As String)
        Dim lines As New List(Of String) From {Ctrl}
        lines.AddRange(body.Split("|"c))
        Assert.Equal({expected}, ErrorsOf(lines.ToArray()))
    End Sub

    ''' <summary>
    ''' Each case changes one field of Data and must produce exactly that one error. For example, a
    ''' total count of 2 against a count of 3 fails the comparison rule. 20240230 is not a real
    ''' date.
    ''' </summary>
    <Theory>
    <InlineData("2,2,J511,,1,20240401,3,5,11,10,0", "|事業所番号|必須項目が設定されていません。")>
    <InlineData("2,2,J511,123456789,1,20240401,3,5,11,10,0", "123456789|事業所番号|桁数が誤っています。")>
    <InlineData("2,2,J511,123456789A,1,20240401,3,5,11,10,0", "123456789A|事業所番号|属性が誤っています。")>
    <InlineData("2,2,J511,1234567890,1,20240401,100,100,11,10,0", "100|件数|値が範囲外です。")>
    <InlineData("2,2,J511,1234567890,3,20240401,3,5,11,10,0", "3|訂正区分|コード値が誤っています。")>
    <InlineData("2,2,J511,1234567890,1,20240230,3,5,11,10,0", "20240230|訂正年月日|日付が誤っています。")>
    <InlineData("2,2,J511,1234567890,1,20240401,3,2,11,10,0", "2|合計件数|比較する項目の値より小さい値です。")>
    <InlineData("2,2,J511,1234567890,1,20240401,x,5,11,10,0", "x|件数|属性が誤っています。")>
    <InlineData("2,2,J511,1234567890,1,20240401,3,5,12,10,0", "12|サービス種類コード|コード値が誤っています。")>
    <InlineData("2,2,J511,1234567890,1,20240401,3,5,11,01,500", "500|利用者負担額|値が範囲外です。")>
    Public Sub DataItemRules(ByVal dataRecord As String, ByVal expected As String)
        Assert.Equal({expected}, ErrorsOf(Ctrl, dataRecord, "3,3"))
    End Sub

    <Fact>
    Public Sub JapaneseNamesOfAShiftJisFileAreCheckedByTheirBytes()
        ' 氏名 (漢字、20 バイトまで) とカナ氏名 (半角、20 バイトまで) を事業所訂正連絡票の項目 10、11 にする
        Suite.FreshDb("ErrChkS")
        ' Defines items 10 and 11 of J511 data records as a kanji field and a half-width field,
        ' each 1 to 20 bytes, from 20000101 onward.
        Suite.Query("ErrChkS", "INSERT INTO D0030_CHECK (KSKBTNO, RECSBT, ITEMPOS, YUKOSTRYMD, YUKOENDYMD, ITEMNM, KETACHKMIN, KETACHKMAX, ZOKUSEICHK) VALUES " &
                    "('J511', '00', '10', '20000101', '', '氏名', '1', '20', 'KNJ'), ('J511', '00', '11', '20000101', '', 'カナ氏名', '1', '20', 'ANK');")
        ' NewApp(True) would call FreshDb("ErrChkS") and wipe the rows just inserted, so the app
        ' is made without a database and the seeded file is copied in afterwards.
        Dim app As String = NewApp(False), template As String = "", list As String = ""
        System.IO.File.Copy(Path.Combine(Suite.Out, "ErrChkS.mdb"), Path.Combine(app.Replace("\", "/"), "ErrChkS.mdb"))
        Assert.Equal(0, Check(app, template, list, Ctrl, Data & ",山田　太郎,ﾔﾏﾀﾞ ﾀﾛｳ", "3,3"))
        Assert.Contains("対象ファイル：IN.csv （総件数：3、エラー件数：0）", LogText(app))

        ' 11 文字の漢字は 22 バイトで桁数の誤り。リストは値を 20 バイト、行を 60 バイトまで (文字の途中では切らずに) 写す
        Assert.Equal(9, Check(app, template, list, Ctrl, Data & ",山田　太郎左衛門之助丸,ﾔﾏﾀﾞ ﾀﾛｳ", "3,3"))
        ' Twenty bytes is ten kanji, so the listed value stops after 之助 and drops 丸.
        Assert.Equal({"山田　太郎左衛門之助|氏名|桁数が誤っています。"}, Errors(list))
        Assert.DoesNotContain(CByte(0), System.IO.File.ReadAllBytes(list))
        Assert.EndsWith(",""" & Data & ",山田　太郎左衛門""", System.IO.File.ReadAllLines(list, Suite.Sjis)(2))
    End Sub

    <Fact>
    Public Sub MissingDatabaseReturnsMinus1AndLogs()
        Dim app As String = NewApp(False), template As String = "", list As String = ""
        ' Without ErrChkS.mdb the checker returns -1 and writes a tab-separated error line from
        ' gfncStartBat to the day's log.
        Assert.Equal(-1, Check(app, template, list, Ctrl, Data, "3,3"))
        Assert.Contains(vbTab & "E" & vbTab & "gfncStartBat" & vbTab & "異常終了しました。", LogText(app))
    End Sub

    <Fact>
    Public Sub FileOutsideFileSWorkReturnsMinus1()
        Dim app As String = NewApp(), template As String = ""
        Dim chk As String = WriteFile(app & "\MyNumber\IN.csv", Ctrl, Data, "3,3")
        ' The same file content in MyNumber instead of FileS\Work is rejected with -1.
        Assert.Equal(-1, New SELTETIA10.CheckSendFile().ExecCheckSendFile(chk, app & "\MyNumber\ERR.csv", template))
    End Sub

    ''' <summary>同じインスタンスで 2 回目のチェックもエラーリストを書く</summary>
    <Fact>
    Public Sub SecondCheckOnTheSameInstanceListsItsErrors()
        Dim app As String = NewApp(), template As String = ""
        Dim chk As String = WriteFile(app & "\FileS\Work\IN.csv", Ctrl, "2,4,J511,1234567890,1,20240401,3,5,11,10,0", "3,5")
        Dim err As String = app & "\FileS\Work\ERR.csv"
        Dim checker As New SELTETIA10.CheckSendFile()
        ' The second call on the same instance returns 9 again and writes the list anew. Errors
        ' finding two rows, the same two as the skipped-record test, shows the file was not
        ' appended to and no errors carried over from the first call.
        Assert.Equal(9, checker.ExecCheckSendFile(chk, err, template))
        Assert.Equal(9, checker.ExecCheckSendFile(chk, err, template))
        Assert.Equal(2, Errors(err).Length)
    End Sub

End Class
