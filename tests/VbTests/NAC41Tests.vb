Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' NAC41 (014): 帳票印刷機能の画面。tests/FormHost のプロセス (exe は out/) で、プログラムと同じく My.Forms の既定の
''' インスタンスの画面を開き、ﾌｫﾙﾀﾞ指定・ソートする・印刷を操作して、一覧、メッセージ、プリンタのスプールを読む。
''' </summary>
Public Class NAC41Tests

    ''' <summary>
    ''' Public, private, instance and shared flags let reflection reach the form's control
    ''' properties and the message box's private text field.
    ''' </summary>
    Private Const F As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ''' <summary>データ種別ごとのファイル (ヘッダ 1: 4 データ種別, 5 市町村, 7 都道府県)</summary>
    Private Shared ReadOnly Files As New Dictionary(Of String, String()) From {
        {"a8a.csv", {"1,000001,A8A1,0000,A8A,131016,20240501,13",
                     "2,000002,A8A1,13,202405,1310100001,131016,0000000001,ﾔﾏﾀﾞ ﾀﾛｳ,202404,24,090,1000,800,0,900", "3,000003"}},
        {"b72.csv", {"1,000001,B721,0000,B72,131016,20240501,13",
                     "2,000002,B721,01,202404,1310100001,131016,0000000001" & New String("x"c, 17).Replace("x", ",x") & ",20240510,1",
                     "2,000003,B721,02,202404,0,0,1,24,3,1000,100000,90000,500,300,200", "3,000004"}},
        {"e72.csv", {"1,000001,E721,0000,E72,131016,20240501,13",
                     "2,000002,E721,01,202404,1310100001,131016,0000000001" & New String("x"c, 17).Replace("x", ",x") & ",20240510,2",
                     "2,000003,E721,02,202404,0,0,3,24,3,,100000,90000", "3,000004"}},
        {"e73_kokuho_shi.csv", {"1,000001,E731,0000,E73,131016,20240501,00", "3,000002"}},
        {"e73_kokuho_ken.csv", {"1,000001,E731,0000,E73,130001,20240501,00", "3,000002"}},
        {"b7a.csv", {"1,000001,B7A1,0000,B7A,131016,20240501,13", "3,000002"}},
        {"broken.csv", {"1,000001"}},
        {"a8x.csv", {"1,000001,A8A1,0000,A8A,131016,20240501,13", "2,000002,A8X1,13,202405", "3,000003"}},
        {"e75.csv", {"1,000001,E751,J611,E75,131016,20240501,13", E751("01", 147, 10, "山田太郎"), E751("02", 91, 13, "11"), "3,000004"}}}

    ''' <summary>E75 (VALDARIX の様式１ E751/J611/0101) の内容データ: レコード種別、項目数、項目番号と値</summary>
    Private Shared Function E751(ByVal kind As String, ByVal n As Integer, ByVal k As Integer, ByVal value As String) As String
        ' Starts from n empty fields, fills the fixed ones, puts value at index k and 202404 in
        ' the last field. For example, E751("02", 91, 13, "11") gives 91 fields with field 13 set
        ' to "11"; field 8 stays empty.
        Dim f As String() = Enumerable.Repeat("", n).ToArray()
        f(0) = "2" : f(1) = "1" : f(2) = "E751" : f(3) = "J611" : f(4) = kind : f(5) = "202404" : f(6) = "1310100001" : f(7) = "0000012345"
        ' The assignments run in order, so a k of 9 overwrites the 0101, and a k of n - 1 is
        ' overwritten by 202404.
        f(9) = "0101" : f(k) = value : f(n - 1) = "202404"
        Return String.Join(",", f)
    End Function

    ''' <summary>N_Denso.ini に UsePrintSWS=1、印刷しない B7A の N1030 の行 (印刷する種別の行は N_DensoDB にある)、新しい PrintCsv、指定のファイルだけのフォルダ</summary>
    Private Shared Function Prepare(ParamArray names As String()) As String
        ' Copies data/N_Denso.ini into out and adds UsePrintSWS=1 right after the section header.
        ' If that header is not followed by CRLF, Replace finds nothing and the file is copied
        ' unchanged.
        File.WriteAllText(Path.Combine(Suite.Out, "N_Denso.ini"),
                          File.ReadAllText(Path.Combine(Suite.Root, "data", "N_Denso.ini")).Replace("[Option InformationS]" & vbCrLf, "[Option InformationS]" & vbCrLf & "UsePrintSWS=1" & vbCrLf))
        Suite.FreshDb("N_DensoDB")
        ' B7A is entered with N1030_PRINTUSEKBN '0', which the list test expects to show as 対象外.
        Suite.Query("N_DensoDB", "INSERT INTO N1030_DATASBTTBL (N1030_DATASBT, N1030_DATASBTNM, N1030_PRINTUSEKBN) VALUES ('B7A', '一次審査結果票', '0');")
        Suite.FreshDb("PrintCsv")
        Dim folder As String = Suite.TempDir()
        For Each name As String In names
            ' Each file is its lines from Files joined with CRLF, ending with CRLF, in Shift_JIS.
            File.WriteAllText(Path.Combine(folder, name), String.Join(vbCrLf, Files(name)) & vbCrLf, Suite.Sjis)
        Next
        Return folder
    End Function

    ''' <summary>FormHost で Scenario を動かし、その戻り値を返す (画面が End で終わったときは Nothing)</summary>
    Private Shared Function Host(ByVal scenario As String, ByVal arg As String) As String
        ' The scenario's name and the argument go to the FormHost process; a Nothing result means
        ' the screen ended the process instead of returning.
        Return Suite.Host(GetType(NAC41Tests), scenario, arg)
    End Function

    ' ---- FormHost のプロセスで動く部分 ----

    Private Shared ReadOnly Messages As New List(Of String)

    ''' <summary>メッセージボックスを記録して閉じ、フォルダ参照ダイアログはキャンセルで閉じるタイマー</summary>
    Private Shared Function Closer() As Timer
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' Handles one form per tick: message boxes are recorded and closed,
                               ' and a folder dialog is closed without a choice.
                               For Each box As Form In Application.OpenForms
                                   If box.GetType().Name = "MessageBoxForm" Then
                                       Messages.Add(CStr(box.GetType().GetField("msgbox_text", F).GetValue(box)))
                                       box.Close()
                                       Exit For
                                   ElseIf box.GetType().Name = "DialogForm" Then
                                       box.Close()
                                       Exit For
                                   End If
                               Next
                           End Sub
        ' The timer is started before it is returned, so ticks begin as soon as the UI thread
        ' pumps messages.
        t.Start()
        Return t
    End Function

    Private Shared Function Ctl(Of T)(ByVal frm As Form, ByVal name As String) As T
        Return CType(frm.GetType().GetProperty(name, F).GetValue(frm), T)
    End Function

    ''' <summary>プログラムと同じく既定のインスタンスの画面を開き (Load)、ﾌｫﾙﾀﾞ指定で FORMHOST_ARG のフォルダを一覧にする</summary>
    Private Shared Function OpenWithFolder() As Form
        Dim asm As Assembly = Assembly.LoadFrom(Path.Combine(Application.StartupPath, "NAC41.exe"))
        ' Takes the default instance from the program's My.Forms through reflection, which is the
        ' same form object the program's own code would use.
        Dim forms As Object = asm.GetType("NAC41.My.MyProject").GetProperty("Forms", F).GetValue(Nothing)
        Dim frm As Form = CType(forms.GetType().GetProperty("NACG41", F).GetValue(forms), Form)
        ' The closer is started before Show, so any box or dialog raised while the form loads is
        ' also handled.
        Closer()
        frm.Show()
        ' Only the part before the first "|" is the folder; ListScenario's argument is just the
        ' folder.
        Ctl(Of TextBox)(frm, "txtCsvFolder").Text = Split(Environment.GetEnvironmentVariable("FORMHOST_ARG"), "|")(0)
        ' Any folder dialog this opens is closed by the closer, and the tests expect the list to
        ' come from the folder already typed in the box.
        Ctl(Of Button)(frm, "cmdCsvFile").PerformClick()
        Return frm
    End Function

    Public Shared Function ListScenario() As String
        Dim frm As Form = OpenWithFolder()
        Dim printer As ComboBox = Ctl(Of ComboBox)(frm, "cmbPrinter")
        ' The first output line is "printer <selected> of <item count>".
        Dim lines As New List(Of String) From {"printer " & printer.Text & " of " & printer.Items.Count}
        For Each itm As ListViewItem In Ctl(Of ListView)(frm, "lstListView").Items
            ' Each row becomes: file name, target flag, data type, type name, which is the form
            ' the list test expects.
            lines.Add(itm.SubItems(3).Text & "," & itm.SubItems(2).Text & "," & itm.SubItems(4).Text & "," & itm.SubItems(5).Text)
        Next
        Return String.Join(vbLf, lines)
    End Function

    ''' <summary>FORMHOST_ARG = フォルダ|印刷モード(0 プレビュー / 1 プリンタ)|ソートキー1,2,3 (空ならソートしない)</summary>
    Public Shared Function PrintScenario() As String
        Dim frm As Form = OpenWithFolder()
        ' The parts are: arg(0) is the folder, arg(1) is the print mode, and arg(2) holds the sort
        ' keys.
        Dim arg As String() = Split(Environment.GetEnvironmentVariable("FORMHOST_ARG"), "|")
        ' The mode picks the radio button by name, _optPrint_0 or _optPrint_1.
        Ctl(Of RadioButton)(frm, "_optPrint_" & arg(1)).Checked = True
        If arg(2) <> "" Then
            ' A non-empty key part must have exactly three comma-separated indexes, which go to
            ' cmbKey1 to cmbKey3 in order; 0 means no key.
            Ctl(Of RadioButton)(frm, "_optSort_1").PerformClick()
            Dim keys As String() = Split(arg(2), ",")
            For k As Integer = 0 To 2
                Ctl(Of ComboBox)(frm, "cmbKey" & (k + 1)).SelectedIndex = CInt(keys(k))
            Next
        End If
        ' Clears the messages from Load and from listing the folder, so only the messages from
        ' printing are returned.
        Messages.Clear()
        Ctl(Of Button)(frm, "cmdGoRun").PerformClick()
        Dim results As New List(Of String)
        For Each itm As ListViewItem In Ctl(Of ListView)(frm, "lstListView").Items
            ' SubItem 1 is the result column, which shows ○ or × after printing.
            results.Add(itm.SubItems(1).Text)
        Next
        ' The output is the result flags, a line feed, then the messages. A check that stops the
        ' run before any result gives an empty first line.
        Return String.Join(",", results) & vbLf & String.Join(vbLf, Messages)
    End Function

    ' ---- テスト ----

    <Fact>
    Public Sub FolderListsEachFileWithItsTargetRule()
        Dim folder As String = Prepare("a8a.csv", "e73_kokuho_shi.csv", "e73_kokuho_ken.csv", "b7a.csv", "broken.csv")
        ' The first line is the printer line and the rest are file rows; the rows are sorted
        ' ordinally so their order on screen does not matter.
        Dim lines As New List(Of String)(Host("ListScenario", folder).Split(CChar(vbLf)))
        ' Exactly one printer is expected in the list, which is FilePrinter.
        Assert.Equal("printer FilePrinter of 1", lines(0))
        lines.RemoveAt(0)
        lines.Sort(StringComparer.Ordinal)
        Assert.Equal({"a8a.csv,対象,A8A,明細書一覧",
                      "b7a.csv,対象外,B7A,一次審査結果票",
                      "broken.csv,対象外,,",
                      "e73_kokuho_ken.csv,対象,E73,一次審査済特例介護給付費・特例訓練等給付費請求書情報",
                      "e73_kokuho_shi.csv,対象外,E73,一次審査済特例介護給付費・特例訓練等給付費請求書情報"}, lines)
    End Sub

    ''' <summary>ソートするのキー: E75/B73 は4キー、B72/E72/E73 は2キー、A8A/BHA は不可。第１キーから順に、重複なし</summary>
    <Theory>
    <InlineData("a8a.csv", "1,0,0", "明細書一覧は、ソート条件を指定できません。" & vbCrLf & vbCrLf & "［ソートしない］を選択してください。")>
    <InlineData("b72.csv", "3,0,0", "ソートキー項目に「受給者証番号」、「様式」の指定はできません。" & vbCrLf & vbCrLf & "正しいソートキー項目を選択してください。")>
    <InlineData("e72.csv", "1,4,0", "ソートキー項目に「受給者証番号」、「様式」の指定はできません。" & vbCrLf & vbCrLf & "正しいソートキー項目を選択してください。")>
    <InlineData("b72.csv", "0,0,0", "ソート項目を設定してください。")>
    <InlineData("e72.csv", "0,1,0", "ソート項目は第１キーから順番に設定してください。")>
    <InlineData("b72.csv", "2,2,0", "ソート項目が重複しています。" & vbCrLf & vbCrLf & "ソート項目を設定しなおして下さい。")>
    Public Sub SortKeysAreCheckedByDataType(ByVal file As String, ByVal keys As String, ByVal message As String)
        Dim folder As String = Prepare(file)
        ' Each case picks printer mode and bad keys; the empty first line shows that no file got a
        ' result before the check message.
        Assert.Equal("" & vbLf & message, Host("PrintScenario", folder & "|1|" & keys))
    End Sub

    ''' <summary>印刷: 作業ファイル Files\Work\NAC41.csv をデータ種別の部品に渡し、結果欄に ○、終了メッセージ、プリンタのスプールに帳票 (D1 にデータの氏名)</summary>
    <Theory>
    <InlineData("e75.csv", "4,2,0", "VALDARIX_X.xml", "VALDARIX_X.xml", "山田太郎")>
    <InlineData("a8a.csv", "", "NEL20_C.csv", "PCA8A1.xml", "ﾔﾏﾀﾞ ﾀﾛｳ")>
    <InlineData("b72.csv", "2,1,0", "NEL30_C.csv", "PCB721.xml", "")>
    <InlineData("e72.csv", "", "NEL40_C.csv", "PCE721.xml", "")>
    Public Sub PrintHandsTheFileToItsLibrary(ByVal file As String, ByVal keys As String, ByVal report As String, ByVal template As String, ByVal name As String)
        Dim folder As String = Prepare(file)
        ' Deletes earlier FilePrinter_* spool folders so that exactly one print folder can be
        ' expected after this run.
        Dim spool As String = Path.Combine(Suite.Out, "Spool")
        If Directory.Exists(spool) Then
            For Each d As String In Directory.GetDirectories(spool, "FilePrinter_*")
                Directory.Delete(d, True)
            Next
        End If

        ' A successful run shows a single ○ and the finish message, which ends in CRLF.
        Assert.Equal("○" & vbLf & "帳票印刷処理は終了しました。" & vbCrLf, Host("PrintScenario", folder & "|1|" & keys))

        ' Exactly one print folder must exist, and it must hold the type's template file.
        Dim printed As String() = Directory.GetDirectories(spool, "FilePrinter_*_print")
        Assert.Single(printed)
        Assert.True(System.IO.File.Exists(Path.Combine(printed(0), template)))
        ' Some D1 line of the report must contain the name; an empty expected name matches any D1
        ' line.
        Assert.Contains(System.IO.File.ReadAllLines(Path.Combine(printed(0), report), Suite.Sjis), Function(l) l.StartsWith("D1,") AndAlso l.Contains(name))
    End Sub

    ''' <summary>ブロック開始行の無いファイル (E73 のヘッダとトレーラだけ) をソートした作業ファイルは元と同じ行: ヘッダは 1 回だけ</summary>
    <Fact>
    Public Sub SortedFileHoldsTheHeaderOnce()
        Dim folder As String = Prepare("e73_kokuho_ken.csv")
        ' The return value is not checked here; only the sort work file is compared.
        Host("PrintScenario", folder & "|1|1,0,0")
        ' With no block lines, the sorted work file must equal the source lines, with the header
        ' written only once.
        Assert.Equal(Files("e73_kokuho_ken.csv"), File.ReadAllLines(Path.Combine(Suite.Out, "Files", "Work", "TempSort.csv"), Suite.Sjis))
    End Sub

    ''' <summary>レコード変換に失敗したファイル (インタフェース項目数の無い交換識別) は結果欄が ×、取込元のＣＳＶファイルは残る</summary>
    <Fact>
    Public Sub FailedFileIsLeftInItsFolder()
        Dim folder As String = Prepare("a8x.csv")
        ' An empty key part means no sort. The file still fails, and its result column shows ×.
        Assert.StartsWith("×" & vbLf & "レコード変換処理時、エラーが発生しました。", Host("PrintScenario", folder & "|1|"))
        ' The source CSV must still be in its folder after the failure.
        Assert.True(File.Exists(Path.Combine(folder, "a8x.csv")))
    End Sub

End Class
