Imports System.Collections.Generic
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' NEL20 (010): A8A/BHA 明細書一覧。NAC41 と同じく NEL20_CLASS.PrintCsv にデータファイルを渡し (examples/NELExample を
''' プロセスとして起動)、プリンタのスプールに渡った印刷用中間CSVを読む。NEL30Tests と NEL40Tests も Print を使う。
''' </summary>
Public Class NEL20Tests

    ''' <summary>
    ''' Taken once, when the class is first used, as yyyyMMdd; the H1 lines expected by the NEL20,
    ''' NEL30 and NEL40 tests all compare against this one value.
    ''' </summary>
    Friend Shared ReadOnly Today As String = Now.ToString("yyyyMMdd")

    ''' <summary>ヘッダ "1"、内容データ "2"、エンド "3" のデータファイルを Shift_JIS で書き、PrintCsv の戻り値とスプールされた CSV の行を返す</summary>
    Friend Shared Function Print(ByVal part As String, ByVal dataSbt As String, ByVal records As String(), ByRef lines As String()) As Integer
        ' The data file is named after the data kind, for example A8A.csv, and goes in
        ' Suite.TempDir().
        Dim csv As String = Path.Combine(Suite.TempDir(), dataSbt & ".csv")
        ' Header record "1" with sequence 000001; the data kind appears twice, once with "1"
        ' appended.
        Dim all As New List(Of String) From {"1,000001," & dataSbt & "1,0000," & dataSbt & ",131016,20240501,13"}
        For Each r As String In records
            ' The sequence is the list count plus one, taken before the add. With three records
            ' the numbers run 000002, 000003 and 000004, and the end record gets 000005.
            all.Add("2," & (all.Count + 1).ToString("000000") & "," & r)
        Next
        ' The end record takes the next free sequence number after the last content record.
        all.Add("3," & (all.Count + 1).ToString("000000"))
        ' Lines are joined with CRLF, get a trailing CRLF, and are written in Shift_JIS.
        File.WriteAllText(csv, String.Join(vbCrLf, all) & vbCrLf, Suite.Sjis)
        ' The PrintCsv database is reset before every print, so no run sees rows from an earlier
        ' one.
        Suite.FreshDb("PrintCsv")
        Dim spool As String = Path.Combine(Suite.Out, "Spool")
        If Directory.Exists(spool) Then
            ' Spool folders from earlier runs with this part's prefix are removed first, so any
            ' CSV read below can only come from this run.
            For Each d As String In Directory.GetDirectories(spool, part & "Test_*")
                Directory.Delete(d, True)
            Next
        End If

        ' The last argument, part & "Test", is the same prefix the spool folders are cleared and
        ' searched by.
        Dim rc As Integer = Suite.Run("NELExample", part, csv, "0", part & "Test")

        ' If no matching "_print" folder appears, lines stays Nothing and the callers'
        ' Assert.Equal fails.
        lines = Nothing
        If Directory.Exists(spool) Then
            ' If more than one folder matches, the file from the last folder enumerated is the one
            ' returned.
            For Each d As String In Directory.GetDirectories(spool, part & "Test_*_print")
                lines = File.ReadAllLines(Path.Combine(d, part & "_C.csv"), Suite.Sjis)
            Next
        End If
        Return rc
    End Function

    ''' <summary>A8A の内容データ: 都道府県, 受付年月, 事業所, 市町村, 受給者, 氏名カナ, 提供年月, 種類, 給付率, 総費用, 決定, 調整, 請求</summary>
    Private Shared Function A8A(ByVal uketuke As String, ByVal jigyosyo As String, ByVal jyukyusya As String, ByVal syurui As String, ByVal ritu As String,
                                ByVal kete As String, ByVal cyosei As String) As String
        ' Fields that are fixed in every record: prefecture 13, municipality 131016, the kana
        ' name, provision month 202404, total cost 1000 and claim 900. Those fixed costs make the
        ' subtotals below easy to trace.
        Return "A8A1,13," & uketuke & "," & jigyosyo & ",131016," & jyukyusya & ",ﾔﾏﾀﾞ ﾀﾛｳ,202404," & syurui & "," & ritu & ",1000," & kete & "," & cyosei & ",900"
    End Function

    ''' <summary>
    ''' The first two records share office 1310100001, giving a subtotal with count "2" and
    ''' 2000/1600/0/1800. The third office gets count "1", and the grand total is "3" with
    ''' 3000/2400/0/2700. Kind 24 prints as 生活介護 with rate 90, while unknown kind 99 prints
    ''' "サービス種類：99" with a blank rate. The third record keeps its rate as "090".
    ''' </summary>
    <Fact>
    Public Sub A8AGivesHeadsDetailsSubtotalsAndTotal()
        Dim lines As String() = Nothing
        Assert.Equal(0, Print("NEL20", "A8A", {A8A("202405", "1310100001", "0000000001", "24", "090", "800", "0"),
                                              A8A("202405", "1310100001", "0000000002", "99", "000", "800", "0"),
                                              A8A("201010", "1310100002", "0000000003", "11", "090", "800", "0")}, lines))
        Assert.Equal({"H1," & Today & ",",
                      "H2,13,202405",
                      "D1,1310100001,131016,0000000001,""ﾔﾏﾀﾞ ﾀﾛｳ"",202404,生活介護,90,1000,800,0,900",
                      "D1,1310100001,131016,0000000002,""ﾔﾏﾀﾞ ﾀﾛｳ"",202404,サービス種類：99,,1000,800,0,900",
                      "D1,,,,,,事業所計　件数,""2"",2000,1600,0,1800",
                      "D1,1310100002,131016,0000000003,""ﾔﾏﾀﾞ ﾀﾛｳ"",202404,居宅介護,090,1000,800,0,900",
                      "D1,,,,,,事業所計　件数,""1"",1000,800,0,900",
                      "D1,,,,,,合計,""3"",3000,2400,0,2700"}, lines)
    End Sub

    ''' <summary>件数: 同じ受給者・提供年月の続く行をまとめ、決定のみ +1、調整のみ -1、両方 0 (0 件は空欄)</summary>
    <Fact>
    Public Sub CountAddsKeteOnlySubtractsCyoseiOnlyAndSkipsBoth()
        ' Office one has two decision-only rows, one with adjustment "0" and one with it empty, so
        ' it counts 2. Office two has an adjustment-only row, giving -1. Office three has two rows
        ' for the same recipient and month, one with a decision and one with an adjustment; they
        ' merge into a group with both, giving 0, which prints blank. The total is 2 - 1 + 0 = 1.
        Dim lines As String() = Nothing
        Assert.Equal(0, Print("NEL20", "A8A", {A8A("202405", "1310100001", "0000000001", "24", "090", "800", "0"),
                                              A8A("202405", "1310100001", "0000000002", "24", "090", "800", ""),
                                              A8A("202405", "1310100002", "0000000003", "24", "090", "0", "-50"),
                                              A8A("202405", "1310100003", "0000000004", "24", "090", "800", "0"),
                                              A8A("202405", "1310100003", "0000000004", "24", "090", "0", "-50")}, lines))
        ' Only subtotal and total lines start with "D1,,". Field 7 of each is the quoted count, in
        ' the order office one, office two, office three, total.
        Assert.Equal({"""2""", """-1""", """""", """1"""},
                     Array.ConvertAll(Array.FindAll(lines, Function(l) l.StartsWith("D1,,")), Function(l) l.Split(","c)(7)))
    End Sub

    ''' <summary>読めないデータファイル: -1 と各部品の NELx0E メッセージ (ライブラリを呼び出し元と同じくプロセス内で呼ぶ)</summary>
    <Theory>
    <InlineData("NEL20")>
    <InlineData("NEL30")>
    <InlineData("NEL40")>
    Public Sub MissingFileGivesMinusOneAndItsMessage(ByVal part As String)
        ' The part's library is loaded by path from Suite.Out, and its <part>_CLASS is created by
        ' reflection. PrintCsv is then called late-bound on the Object.
        Dim printer As Object = Activator.CreateInstance(Assembly.LoadFrom(Path.Combine(Suite.Out, part & ".dll")).GetType(part & "." & part & "_CLASS"))
        Dim missing As String = Path.Combine(Suite.TempDir(), "none.csv")
        Dim messages As New List(Of String)
        ' The timer collects the text of any message box that opens. It is disposed in Finally so
        ' it stops even when the assertion throws.
        Dim closer As Timer = Suite.CloseMessageBoxes(messages)
        Try
            Assert.Equal(-1, CInt(printer.PrintCsv(missing, 0, "x")))
        Finally
            closer.Dispose()
        End Try
        ' Exactly one message is expected, and its code prefix is the part's own name.
        Assert.Equal({part & "E0001:指定したCSVファイル「" & missing & "」が存在しません。"}, messages)
    End Sub

End Class
