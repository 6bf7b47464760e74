Imports System.Linq
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' VALDARIX (025): 明細書印刷。NAC41 と同じく VALDARIX_CLASS.PrintCsv にインタフェースCSVを渡し (examples/VALDARIXExample
''' をプロセスとして起動)、FileS/Work の中間CSV・カプセル化XML、プリンタのスプール、System/Log_PrintCsv のログを読む。
''' </summary>
Public Class VALDARIXTests

    ''' <summary>
    ''' Work holds the intermediate VALDARIX_C.csv and VALDARIX_X.xml, which each test reads after a
    ''' run.
    ''' </summary>
    Private Shared ReadOnly Work As String = Path.Combine(Suite.Out, "FileS", "Work")
    ''' <summary>
    ''' Print and the error tests delete this log before running, so its text comes only from the
    ''' current run.
    ''' </summary>
    Private Shared ReadOnly LogFile As String = Path.Combine(Suite.Out, "System", "Log_PrintCsv", "VALDARIX_R.log")

    ''' <summary>内容データ "2" の1行: 交換識別、入力識別、レコード種別、年月 (項目 5 と末尾)、様式 (項目 9)、項目数 n</summary>
    Private Shared Function Rec(ByVal kokan As String, ByVal nyuryoku As String, ByVal kind As String, ByVal ym As String, ByVal yousiki As String,
                                ByVal n As Integer, ParamArray extra As String()) As String
        ' f holds n fields, and the extra pairs name them by index; item numbers in these tests
        ' are these indices. f(0) is dropped by Skip(1) and replaced by an unquoted 2, so each
        ' line reads 2,"1","E751",… with n fields in all.
        Dim f(n - 1) As String
        f(0) = "2" : f(1) = "1" : f(2) = kokan : f(3) = nyuryoku : f(4) = kind : f(5) = ym
        ' Fixed values fill indices 6 to 8. Extras are applied afterwards, so a pair such as
        ' "8","202404" overrides the fixed "ABC"; the page-break key tests rely on this.
        f(6) = "1310100001" : f(7) = "0000012345" : f(8) = "ABC" : f(9) = yousiki : f(n - 1) = ym
        For k As Integer = 0 To extra.Length - 1 Step 2
            f(CInt(extra(k))) = extra(k + 1)
        Next
        Return "2," & String.Join(",", Array.ConvertAll(f.Skip(1).ToArray(), Function(v) """" & v & """"))
    End Function

    ''' <summary>様式１ (E751/J611/0101) の1件: 氏名とカナ氏名の D1 と、サービス種類 11 の D2 を count 行 (項目 14 に連番)</summary>
    Private Shared Function Yousiki1(ByVal ym As String, ByVal count As Integer, Optional ByVal pad As String = "") As List(Of String)
        ' The first record is a 147-field D1 with the name at index 10 and the kana name at index
        ' 11. Each of the count 91-field D2 records has service type 11 at index 13, a running
        ' number at index 14, and pad at index 80 to make the file larger.
        Dim lines As New List(Of String) From {Rec("E751", "J611", "01", ym, "0101", 147, "10", "山田太郎", "11", "ﾔﾏﾀﾞ ﾀﾛｳ")}
        For i As Integer = 1 To count
            lines.Add(Rec("E751", "J611", "02", ym, "0101", 91, "13", "11", "14", CStr(i), "80", pad))
        Next
        Return lines
    End Function

    Private Shared Function WriteCsv(ByVal records As IEnumerable(Of String)) As String
        Dim csv As String = Path.Combine(Suite.TempDir(), "in.csv")
        ' Records are wrapped between a control record and the end record "3,9". The end count
        ' stays 9 whatever the number of records.
        File.WriteAllText(csv, "1,1,""0"",""E751"",""E75"",""202405""" & vbCrLf & String.Join(vbCrLf, records) & vbCrLf & "3,9" & vbCrLf, Suite.Sjis)
        Return csv
    End Function

    ''' <summary>新しい PrintCsv とログで VALDARIXExample を動かし、戻り値と VALDARIX_C.csv の行を返す</summary>
    Private Shared Function Print(ByVal csv As String, ByVal mode As String, ByRef lines As String(), Optional ByVal sql As String = Nothing) As Integer
        ' Each print starts from a fresh PrintCsv database. Optional SQL, such as the SETINFO
        ' update in the edit-code test, is applied before the run.
        Suite.FreshDb("PrintCsv")
        If sql IsNot Nothing Then Suite.Query("PrintCsv", sql)
        File.Delete(LogFile)
        ' VALDARIXTest is the third argument; the spool folders in the one-pass test are named
        ' VALDARIXTest_*_print or VALDARIXTest_*_preview.
        Dim rc As Integer = Suite.Run("VALDARIXExample", csv, mode, "VALDARIXTest")
        Dim c As String = Path.Combine(Work, "VALDARIX_C.csv")
        ' lines is Nothing when the run wrote no intermediate CSV.
        lines = If(File.Exists(c), File.ReadAllLines(c, Suite.Sjis), Nothing)
        Return rc
    End Function

    ''' <summary>各行の種別 (先頭の項目) を空白で繋ぐ</summary>
    Private Shared Function Kinds(ByVal lines As String()) As String
        Return String.Join(" ", Array.ConvertAll(lines, Function(l) l.Split(","c)(0)))
    End Function

    Private Shared Function Many(ByVal kind As String, ByVal count As Integer) As String
        Return String.Join(" ", Enumerable.Repeat(kind, count))
    End Function

    ''' <summary>H1 行。作成日 (和暦年月日) は DATE に置き換える</summary>
    Private Shared Function Heads(ByVal lines As String()) As String()
        ' The creation date, a Reiwa date with an optional space before 作成, becomes DATE so the H1
        ' lines can be compared on any day.
        Return Array.ConvertAll(Array.FindAll(lines, Function(l) l.StartsWith("H1,")),
                                Function(h) Text.RegularExpressions.Regex.Replace(h, ",""令和\d+年\d+月\d+日 ?作成"",", ",DATE,"))
    End Function

    ''' <summary>種別 kind の行の、種別より後ろ</summary>
    Private Shared Function Rows(ByVal lines As String(), ByVal kind As String) As String()
        ' The returned text keeps the comma that follows the kind, so "D1,a" gives ",a".
        Return Array.ConvertAll(Array.FindAll(lines, Function(l) l.StartsWith(kind & ",")), Function(l) l.Substring(kind.Length))
    End Function

    <Theory>
    <InlineData("0", "print", "印刷")>
    <InlineData("1", "preview", "プレビュー")>
    Public Sub OnePassPrintGivesPagesXmlSpoolAndLog(ByVal mode As String, ByVal spoolKind As String, ByVal modeName As String)
        ' Spool folders from earlier runs are removed so that Assert.Single sees only this run's
        ' folder.
        Dim spool As String = Path.Combine(Suite.Out, "Spool")
        If Directory.Exists(spool) Then
            For Each d As String In Directory.GetDirectories(spool, "VALDARIXTest_*")
                Directory.Delete(d, True)
            Next
        End If
        Dim lines As String() = Nothing
        ' Thirty-three D2 rows with a 31-row limit give page 1 with 31 rows and page 2 with 2
        ' rows.
        Assert.Equal(0, Print(WriteCsv(Yousiki1("202404", 33)), mode, lines))

        ' 31 行で改頁: H1 に総頁と頁、各頁に D1、最後の頁の D1 は T1 になる
        Assert.Equal("XML_ID=""PCST01"" XML_File=""PCST01.xml""", lines(0))
        Assert.Equal("XML_ID=""PCST01"" XML_File=""PCST01.xml"" H1 D1 " & Many("D2", 31) & " T1 H1 D1 D2 D2 T1 E", Kinds(lines))
        ' H1 ends with total pages and page number: 2,1 on the first page and 2,2 on the last.
        Assert.EndsWith(",2,1", Array.Find(lines, Function(l) l.StartsWith("H1")))
        Assert.EndsWith(",2,2", Array.FindLast(lines, Function(l) l.StartsWith("H1")))
        ' The D2 row ends with the service type name 居宅介護 for these records.
        Assert.EndsWith(",""居宅介護""", Array.Find(lines, Function(l) l.StartsWith("D2")))
        Assert.Contains(",""0101"",""山田太郎"",""ﾔﾏﾀﾞ ﾀﾛｳ"",", Array.Find(lines, Function(l) l.StartsWith("D1")))

        Dim xml As String() = File.ReadAllLines(Path.Combine(Work, "VALDARIX_X.xml"), Suite.Sjis)
        Assert.StartsWith("<?xml", xml(0))
        Assert.Equal("<CapsuleXML>", xml(1))
        ' Everything after </CapsuleXML> is exactly the intermediate CSV, line for line.
        Assert.Equal(lines, xml.Skip(Array.IndexOf(xml, "</CapsuleXML>") + 1).ToArray())
        Dim spooled As String() = Directory.GetDirectories(spool, "VALDARIXTest_*_" & spoolKind)
        Assert.Single(spooled)
        ' The spooled XML is an exact copy of the one in FileS/Work.
        Assert.Equal(xml, File.ReadAllLines(Path.Combine(spooled(0), "VALDARIX_X.xml"), Suite.Sjis))

        Dim log As String = File.ReadAllText(LogFile, Suite.Sjis)
        Assert.Contains("印刷モード=" & modeName, log)
        Assert.Contains(",PCST01,居宅介護サービス提供実績記録票（様式１）,2ページ出力しました。", log)
        Assert.Contains("--- End ---", log)
    End Sub

    ''' <summary>OrgFileSize (MB) より大きい入力は入力識別ごとの部品ファイルと ListFileSize ごとの区切りを通り、同じ頁になる</summary>
    <Fact>
    Public Sub SplitPathGivesTheSamePages()
        ' Sixteen statements of one D1 and 32 D2 rows each make 512 D2 rows. Each row carries 2000
        ' padding characters plus 90 quoted fields, about 1.2 million bytes in all.
        Dim records As New List(Of String)
        For doc As Integer = 1 To 16
            records.AddRange(Yousiki1("202404", 32, New String("X"c, 2000)))
        Next
        Dim csv As String = WriteCsv(records)
        Dim ini As String = Path.Combine(Suite.Out, "VALDARIX.ini")
        ' The shipped VALDARIX.ini is restored in Finally, so a failed assertion cannot leave the
        ' 1 MB limits in place for later tests.
        Dim shipped As String = File.ReadAllText(ini)
        Dim onePass As String() = Nothing, split As String() = Nothing
        Try
            Assert.Equal(0, Print(csv, "0", onePass))
            ' Setting all three sizes to 1 forces the second run through the split path with the
            ' same input.
            File.WriteAllText(ini, "[Part Information]" & vbCrLf & "OrgFileSize=1" & vbCrLf & "SingleFileSize=1" & vbCrLf & "ListFileSize=1" & vbCrLf)
            Assert.Equal(0, Print(csv, "0", split))
        Finally
            File.WriteAllText(ini, shipped)
        End Try
        Assert.Contains("明細書印刷処理システムP出力処理", File.ReadAllText(LogFile, Suite.Sjis))
        ' 区切りごとに XML_ID と終了レコード E が付く。頁の行は一括印刷と同じ
        Assert.Equal(2, Array.FindAll(split, Function(l) l = "E").Length)
        Dim pageLines As Func(Of String(), String()) = Function(a) Array.FindAll(a, Function(l) l.StartsWith("H1") OrElse l.StartsWith("D") OrElse l.StartsWith("T1"))
        ' Each statement's 32 D2 rows fill page 1 with 31 and page 2 with 1. Each page has H1, D1
        ' and T1, so the count is 16 × 2 × 3 + 16 × 32 = 96 + 512 = 608.
        Assert.Equal(16 * 2 * 3 + 16 * 32, pageLines(onePass).Length)
        Assert.Contains(",""0101"",""山田太郎"",""ﾔﾏﾀﾞ ﾀﾛｳ"",", Array.Find(split, Function(l) l.StartsWith("D1")))
        ' The split run yields the same header, detail and total lines in the same order as the
        ' one-pass run.
        Assert.Equal(pageLines(onePass), pageLines(split))
    End Sub

    ''' <summary>様式 1801 は適用年月 (項目 5) で帳票が決まる: 201203 までは PCST18、201204 からは PCST28</summary>
    <Theory>
    <InlineData("201203", "PCST18")>
    <InlineData("201204", "PCST28")>
    Public Sub Yousiki1801ChoosesTheReportByDate(ByVal ym As String, ByVal report As String)
        Dim lines As String() = Nothing
        ' 201204 までの様式の単位数 (D1 の項目 17-30 と 85、D2 の 17) は桁数変換で 10 倍される数値
        Dim units As String() = Enumerable.Range(18, 14).Concat({86}).SelectMany(Function(k) {CStr(k), "1"}).ToArray()
        Assert.Equal(0, Print(WriteCsv({Rec("E751", "J611", "01", ym, "1801", 147, units),
                                        Rec("E751", "J611", "02", ym, "1801", 91, "13", "11", "18", "1")}), "0", lines))
        ' The first line names the report chosen for 1801 by ym: PCST18 for 201203, PCST28 for
        ' 201204.
        Assert.Equal("XML_ID=""" & report & """ XML_File=""" & report & ".xml""", lines(0))
    End Sub

    ''' <summary>SETINFO の編集区分 (列 10+項目): 2 は 0 を空欄、3 は時刻、4・5・6 は小数、9 は数値、91 は 999 で頭打ち、1 はそのまま、
    ''' "1,コード番号" は年月で有効なコード変換 (無ければ空)</summary>
    <Fact>
    Public Sub EditCodesFormatTheFields()
        Dim lines As String() = Nothing
        ' Pairs of column suffix and edit code. For example, "20","2" becomes
        ' VALDARIX_02_HENSYU020 = '2' in the SET clause built next.
        Dim edit As String() = {"20", "2", "21", "3", "22", "4", "23", "5", "24", "6", "25", "9", "26", "91", "27", "91", "28", "1,SV", "29", "1,SV", "30", "1"}
        Dim sets As String = String.Join(", ", Enumerable.Range(0, edit.Length \ 2).Select(Function(i) "VALDARIX_02_HENSYU0" & edit(2 * i) & " = '" & edit(2 * i + 1) & "'"))
        Assert.Equal(0, Print(WriteCsv({Rec("E751", "J611", "01", "202404", "0101", 147),
                                        Rec("E751", "J611", "02", "202404", "0101", 91, "21", "0", "22", "930", "23", "12345", "24", "123", "25", "5",
                                            "26", "007", "27", "998", "28", "999", "29", "24", "30", "99", "31", "99")}), "0", lines,
                              "UPDATE VALDARIX_02_SETINFO SET " & sets & " WHERE VALDARIX_02_REPORTID = 'PCST01' AND VALDARIX_02_RECODESYUBETU = '02';"))
        ' Output column 20 + j of the D2 line holds Rec index 21 + j. So 0 prints empty, 930
        ' becomes 09:30, 12345 becomes 12.345, 123 becomes 12.3 and 5 becomes 0.05. Under 91, 998
        ' prints 99.8 and 999 prints 999. Code 24 gives 生活介護, 99 has no code so it prints empty,
        ' and 99 under 1 stays 99.
        Dim d2 As String() = Array.Find(lines, Function(l) l.StartsWith("D2")).Split(","c)
        Assert.Equal({"""""", """09:30""", """12.345""", """12.3""", """0.05""", """7""", """99.8""", """999""", """生活介護""", """""", """99"""},
                     d2.Skip(20).Take(11).ToArray())
    End Sub

    ''' <summary>明細書 (PCSM02、J121): 1 頁に D2 は 4 行、D3 は 12 行まで、各頁に D1。レコード 01 で次の明細書になり頁を 1 から数える。
    ''' H1 に変換項目 1-3 の名称、総頁、頁。頁の間は T1、明細書の最後は D1 の T1 行 (合計)、ログは全頁数</summary>
    <Fact>
    Public Sub PcsmPagesByLimitsPerSectionAndStatement()
        Dim lines As String() = Nothing
        ' Statement one has key 202404 at index 8, five D2 records and thirteen D3 records. Page 1
        ' takes 4 D2 and 12 D3, and page 2 takes the remaining one of each. Statement two, marked
        ' by HANAKO, has one D5 and is page 1 of 1.
        Dim records As New List(Of String) From {Rec("E751", "J121", "01", "202404", "", 42, "8", "202404")}
        records.AddRange(Enumerable.Repeat(Rec("E751", "J121", "02", "202404", "", 32), 5))
        records.AddRange(Enumerable.Repeat(Rec("E751", "J121", "03", "202404", "", 32), 13))
        records.AddRange({Rec("E751", "J121", "01", "202404", "", 42, "8", "202404", "10", "HANAKO"), Rec("E751", "J121", "05", "202404", "", 32)})
        Assert.Equal(0, Print(WriteCsv(records), "0", lines))
        Assert.Equal("XML_ID=""PCSM02"" XML_File=""PCSM02.xml"" H1 D1 " & Many("D2", 4) & " " & Many("D3", 12) & " T1 H1 D1 D2 D3 T1 H1 D1 D5 T1 E", Kinds(lines))
        Dim head As String = "H1,""介護給付費・訓練等給付費等明細書"",DATE,""明細書"",""事業所"",""受給者"","
        Assert.Equal({head & "2,1", head & "2,2", head & "1,1"}, Heads(lines))
        ' Only T1 lines with fields match "T1,": one per statement, after its last page. Each
        ' repeats its statement's D1 fields. The bare T1 lines between pages are not matched.
        Assert.Equal(Rows(lines, "D1").Distinct(), Rows(lines, "T1"))
        Assert.Contains(",PCSM02,一次審査済明細書等情報介護給付費・訓練等給付費等明細書,3ページ出力しました。", File.ReadAllText(LogFile, Suite.Sjis))
    End Sub

    ''' <summary>明細書の中で改頁キー (項目 8) が替わった行は次の頁の先頭になる (頁が終わらず出力が増え続けることはない)</summary>
    <Fact>
    Public Sub PcsmTurnsThePageWhereTheKeyChanges()
        Dim lines As String() = Nothing
        Assert.Equal(0, Print(WriteCsv({Rec("E751", "J121", "01", "202404", "", 42, "8", "202404"), Rec("E751", "J121", "02", "202404", "", 32),
                                        Rec("E751", "J121", "02", "202404", "", 32, "8", "XYZ")}), "0", lines))
        ' The second D2's key changes to XYZ, so it starts page 2 even though the first page has
        ' room.
        Assert.Equal("XML_ID=""PCSM02"" XML_File=""PCSM02.xml"" H1 D1 D2 T1 H1 D1 D2 T1 E", Kinds(lines))
        Assert.Contains("XYZ", Rows(lines, "D2")(1))
    End Sub

    ''' <summary>請求書 (PCSR02、K311/K321 の D2): 1 頁 17 行、受給者 (項目 6) が替わると次の頁。入力識別が替わると次の帳票の見出しで
    ''' 頁を 1 から数え、ログは帳票ごと。H1 は帳票名、作成日、頁</summary>
    <Fact>
    Public Sub PcsrPagesBy17RowsRecipientAndReport()
        Dim lines As String() = Nothing
        ' Eighteen K311 rows for one recipient give 17 rows on page 1 and 1 on page 2. A row for
        ' recipient 1310100002 starts page 3. The K321 row starts a new report at page 1.
        Dim records As New List(Of String)(Enumerable.Repeat(Rec("B731", "K311", "02", "202404", "", 32), 18))
        records.AddRange({Rec("B731", "K311", "02", "202404", "", 32, "6", "1310100002"), Rec("B731", "K321", "02", "202404", "", 32)})
        Assert.Equal(0, Print(WriteCsv(records), "0", lines))
        Assert.Equal("XML_ID=""PCSR02"" XML_File=""PCSR02.xml"" H1 " & Many("D2", 17) & " H1 D2 H1 D2 H1 D2 E", Kinds(lines))
        ' PCSR02 headings carry only the page number, with no total page count.
        Assert.Equal({"H1,""障害児通所給付費請求書"",DATE,1", "H1,""障害児通所給付費請求書"",DATE,2", "H1,""障害児通所給付費請求書"",DATE,3",
                      "H1,""障害児入所給付費請求書"",DATE,1"}, Heads(lines))
        Dim log As String = File.ReadAllText(LogFile, Suite.Sjis)
        Assert.Contains(",PCSR02,障害児通所給付費請求書,3ページ出力しました。", log)
        Assert.Contains(",PCSR02,障害児入所給付費請求書,1ページ出力しました。", log)
    End Sub

    ''' <summary>実績記録票 (PCST21、B731/K611 様式 0101) は 1 頁 31 行、上限額管理結果票 (PCRK01、J411) は 15 行。受給者 (改頁キーの項目 8) が
    ''' 替わると次の頁、レコード 01 ごとに頁を 1 から数える。H1 に帳票名 (PCRK01 は変換項目 1 の名称も)、総頁、頁。頁の間は T1、
    ''' 最後は D1 の T1 行 (合計)、ログは全頁数</summary>
    <Theory>
    <InlineData("B731", "K611", "0101", 147, 91, 31, "PCST21", "児童発達支援サービス提供実績記録票（様式１）", "")>
    <InlineData("E751", "J411", "", 42, 42, 15, "PCRK01", "利用者負担額上限額管理結果票", """上限額管理事業所"",")>
    Public Sub PcstAndPcrkPageByRowsRecipientAndRecord01(ByVal kokan As String, ByVal nyuryoku As String, ByVal yousiki As String, ByVal n1 As Integer,
                                                         ByVal n2 As Integer, ByVal perPage As Integer, ByVal report As String, ByVal name As String, ByVal field1 As String)
        Dim lines As String() = Nothing
        Dim records As New List(Of String) From {Rec(kokan, nyuryoku, "01", "202404", yousiki, n1)}
        ' perPage + 1 rows give a full page and a one-row page. The XYZ row starts page 3. The
        ' second 01 record, also XYZ, begins a new set whose single D2 is page 1 of 1.
        records.AddRange(Enumerable.Repeat(Rec(kokan, nyuryoku, "02", "202404", yousiki, n2), perPage + 1))
        records.AddRange({Rec(kokan, nyuryoku, "02", "202404", yousiki, n2, "8", "XYZ"),
                          Rec(kokan, nyuryoku, "01", "202404", yousiki, n1, "8", "XYZ"), Rec(kokan, nyuryoku, "02", "202404", yousiki, n2, "8", "XYZ")})
        Assert.Equal(0, Print(WriteCsv(records), "0", lines))
        Assert.Equal("XML_ID=""" & report & """ XML_File=""" & report & ".xml"" H1 D1 " & Many("D2", perPage) & " T1 H1 D1 D2 T1 H1 D1 D2 T1 H1 D1 D2 T1 E", Kinds(lines))
        Dim head As String = "H1,""" & name & """,DATE," & field1
        ' Each set's heading counts its own pages: 3 for the first, 1 for the second.
        Assert.Equal({head & "3,1", head & "3,2", head & "3,3", head & "1,1"}, Heads(lines))
        Assert.Equal(Rows(lines, "D1").Distinct(), Rows(lines, "T1"))
        Assert.Contains("," & report & "," & name & ",4ページ出力しました。", File.ReadAllText(LogFile, Suite.Sjis))
    End Sub

    ''' <summary>SETINFO に無いキーは -1、NEL10E9999 のメッセージとログ (呼び出し元と同じくプロセス内、tests/FormHost で)</summary>
    <Fact>
    Public Sub UnknownKeyGivesMinusOneAndItsMessage()
        Suite.FreshDb("PrintCsv")
        File.Delete(LogFile)
        ' Runs PrintScenario in the FormHost process so that the message box the error raises can
        ' be recorded and closed instead of blocking the run.
        Dim result As String = Suite.Host(GetType(VALDARIXTests), "PrintScenario", WriteCsv({Rec("E751", "J611", "01", "202404", "9999", 147)}))
        ' The result is -1 followed by the recorded message text.
        Assert.Equal("-1|NEL10E9999:例外。" & vbCrLf & "Err.Number = NEL10E9999" & vbCrLf & "Err.Description = 条件に合至するデータは存在しません。", result)
        Assert.Contains(",-- Error --,DB実行処理,NEL10E9999 条件に合至するデータは存在しません。", File.ReadAllText(LogFile, Suite.Sjis))
    End Sub

    ''' <summary>FormHost のプロセスで: メッセージボックスを記録して閉じながら、一つの VALDARIX_CLASS で FORMHOST_ARG の各ファイル ("|" 区切り) に
    ''' PrintCsv を呼び、"戻り値|…|メッセージ" を返す</summary>
    Public Shared Function PrintScenario() As String
        ' VALDARIX.dll is loaded from the host's startup folder and held as Object, so PrintCsv is
        ' late-bound.
        Dim printer As Object = Activator.CreateInstance(Assembly.LoadFrom(Path.Combine(Application.StartupPath, "VALDARIX.dll")).GetType("VALDARIX.VALDARIX_CLASS"))
        Dim messages As New List(Of String)
        ' The timer closes each message box and records its text while PrintCsv runs. It is
        ' disposed only after every file has been printed.
        Dim closer As Timer = Suite.CloseMessageBoxes(messages)
        Dim results As New List(Of String)
        ' The csv files given to Suite.Host arrive "|"-separated and are printed in turn on the
        ' same instance, in mode 0.
        For Each csv As String In Environment.GetEnvironmentVariable("FORMHOST_ARG").Split("|"c)
            results.Add(CStr(printer.PrintCsv(csv, 0, "VALDARIXTest")))
        Next
        closer.Dispose()
        ' Return values come first, then messages. With no messages the string ends in "|", as in
        ' "0|0|".
        Return String.Join("|", results) & "|" & String.Join("|", messages)
    End Function

    ''' <summary>一つのインスタンスで 2 回目も印刷する (NAC41 が選んだファイルを順に渡すように): 一括と分割</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PrintsAgainOnTheSameInstance(ByVal split As Boolean)
        Dim records As New List(Of String)
        For doc As Integer = 1 To 16
            records.AddRange(Yousiki1("202404", 32, New String("X"c, 2000)))
        Next
        Dim ini As String = Path.Combine(Suite.Out, "VALDARIX.ini")
        Dim shipped As String = File.ReadAllText(ini)
        Suite.FreshDb("PrintCsv")
        Try
            ' For the split case, the INI is replaced before the run so both prints on the
            ' instance go through the split path.
            If split Then File.WriteAllText(ini, "[Part Information]" & vbCrLf & "OrgFileSize=1" & vbCrLf & "SingleFileSize=1" & vbCrLf & "ListFileSize=1" & vbCrLf)
            Dim csv As String = WriteCsv(records)
            ' The same file is passed twice. "0|0|" means both prints returned 0 and no message
            ' box appeared.
            Assert.Equal("0|0|", Suite.Host(GetType(VALDARIXTests), "PrintScenario", csv & "|" & csv))
        Finally
            File.WriteAllText(ini, shipped)
        End Try
    End Sub

End Class
