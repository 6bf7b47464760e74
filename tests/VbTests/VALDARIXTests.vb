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

    Private Shared ReadOnly Work As String = Path.Combine(Suite.Out, "FileS", "Work")
    Private Shared ReadOnly LogFile As String = Path.Combine(Suite.Out, "System", "Log_PrintCsv", "VALDARIX_R.log")

    ''' <summary>内容データ "2" の1行: 交換識別、入力識別、レコード種別、年月 (項目 5 と末尾)、様式 (項目 9)、項目数 n</summary>
    Private Shared Function Rec(ByVal kokan As String, ByVal nyuryoku As String, ByVal kind As String, ByVal ym As String, ByVal yousiki As String,
                                ByVal n As Integer, ParamArray extra As String()) As String
        Dim f(n - 1) As String
        f(0) = "2" : f(1) = "1" : f(2) = kokan : f(3) = nyuryoku : f(4) = kind : f(5) = ym
        f(6) = "1310100001" : f(7) = "0000012345" : f(8) = "ABC" : f(9) = yousiki : f(n - 1) = ym
        For k As Integer = 0 To extra.Length - 1 Step 2
            f(CInt(extra(k))) = extra(k + 1)
        Next
        Return "2," & String.Join(",", Array.ConvertAll(f.Skip(1).ToArray(), Function(v) """" & v & """"))
    End Function

    ''' <summary>様式１ (E751/J611/0101) の1件: D1 と、サービス種類 11 の D2 を count 行 (項目 14 に連番)</summary>
    Private Shared Function Yousiki1(ByVal ym As String, ByVal count As Integer, Optional ByVal pad As String = "") As List(Of String)
        Dim lines As New List(Of String) From {Rec("E751", "J611", "01", ym, "0101", 147, "10", "TARO")}
        For i As Integer = 1 To count
            lines.Add(Rec("E751", "J611", "02", ym, "0101", 91, "13", "11", "14", CStr(i), "80", pad))
        Next
        Return lines
    End Function

    Private Shared Function WriteCsv(ByVal records As IEnumerable(Of String)) As String
        Dim csv As String = Path.Combine(Suite.TempDir(), "in.csv")
        File.WriteAllText(csv, "1,1,""0"",""E751"",""E75"",""202405""" & vbCrLf & String.Join(vbCrLf, records) & vbCrLf & "3,9" & vbCrLf, Suite.Sjis)
        Return csv
    End Function

    ''' <summary>新しい PrintCsv とログで VALDARIXExample を動かし、戻り値と VALDARIX_C.csv の行を返す</summary>
    Private Shared Function Print(ByVal csv As String, ByVal mode As String, ByRef lines As String(), Optional ByVal sql As String = Nothing) As Integer
        Suite.FreshDb("PrintCsv")
        If sql IsNot Nothing Then Suite.Query("PrintCsv", sql)
        File.Delete(LogFile)
        Dim rc As Integer = Suite.Run("VALDARIXExample", csv, mode, "VALDARIXTest")
        Dim c As String = Path.Combine(Work, "VALDARIX_C.csv")
        lines = If(File.Exists(c), File.ReadAllLines(c), Nothing)
        Return rc
    End Function

    <Theory>
    <InlineData("0", "print", "印刷")>
    <InlineData("1", "preview", "プレビュー")>
    Public Sub OnePassPrintGivesPagesXmlSpoolAndLog(ByVal mode As String, ByVal spoolKind As String, ByVal modeName As String)
        Dim spool As String = Path.Combine(Suite.Out, "Spool")
        If Directory.Exists(spool) Then
            For Each d As String In Directory.GetDirectories(spool, "VALDARIXTest_*")
                Directory.Delete(d, True)
            Next
        End If
        Dim lines As String() = Nothing
        Assert.Equal(0, Print(WriteCsv(Yousiki1("202404", 33)), mode, lines))

        ' 31 行で改頁: H1 に総頁と頁、各頁に D1、最後の頁の D1 は T1 になる
        Assert.Equal("XML_ID=""PCST01"" XML_File=""PCST01.xml""", lines(0))
        Dim kinds As String = String.Join(" ", Array.ConvertAll(lines, Function(l) l.Split(","c)(0)))
        Assert.Equal("XML_ID=""PCST01"" XML_File=""PCST01.xml"" H1 D1 " & String.Join(" ", Enumerable.Repeat("D2", 31)) & " T1 H1 D1 D2 D2 T1 E", kinds)
        Assert.EndsWith(",2,1", Array.Find(lines, Function(l) l.StartsWith("H1")))
        Assert.EndsWith(",2,2", Array.FindLast(lines, Function(l) l.StartsWith("H1")))
        Assert.EndsWith(",""居宅介護""", Array.Find(lines, Function(l) l.StartsWith("D2")))

        Dim xml As String() = File.ReadAllLines(Path.Combine(Work, "VALDARIX_X.xml"))
        Assert.StartsWith("<?xml", xml(0))
        Assert.Equal("<CapsuleXML>", xml(1))
        Assert.Equal(lines, xml.Skip(Array.IndexOf(xml, "</CapsuleXML>") + 1).ToArray())
        Dim spooled As String() = Directory.GetDirectories(spool, "VALDARIXTest_*_" & spoolKind)
        Assert.Single(spooled)
        Assert.Equal(xml, File.ReadAllLines(Path.Combine(spooled(0), "VALDARIX_X.xml")))

        Dim log As String = File.ReadAllText(LogFile)
        Assert.Contains("印刷モード=" & modeName, log)
        Assert.Contains(",PCST01,居宅介護サービス提供実績記録票（様式１）,2ページ出力しました。", log)
        Assert.Contains("--- End ---", log)
    End Sub

End Class
