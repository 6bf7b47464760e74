Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' NAA99 (016): 圧縮ファイル変換ツールの画面。tests/FormHost のプロセス (exe は out/、Application.StartupPath が out/) で、
''' プログラムと同じく NAAG99 の Main から画面を開いてボタンを押し、メッセージ、out/System/MailData に残るファイル、NAA99.log を読む。
''' </summary>
Public Class NAA99Tests

    ''' <summary>
    ''' These flags reach public and private, instance and shared members, which is needed to read
    ''' the program's controls and the message box's private text field through reflection.
    ''' </summary>
    Private Const F As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' This is under out/, which is also Application.StartupPath in FormHost, so Scenario's own
    ''' path built from StartupPath points at the same folder.
    ''' </summary>
    Private Shared ReadOnly MailData As String = Path.Combine(Suite.Out, "System", "MailData")
    Private Shared ReadOnly LogFile As String = Path.Combine(Suite.Out, "NAA99.log")
    ''' <summary>
    ''' The message box text shown when every file is converted; several tests expect it as the
    ''' middle part of the record.
    ''' </summary>
    Private Const DONE As String = "Lzh形式からZip形式への変換処理が正常終了しました。"

    ''' <summary>MailData を空にし、指定の LZH を Debian の jlha で作る (中身は 受信.txt と sub/b.txt、更新日時は 2020 年 + i 日)</summary>
    Private Shared Sub Prepare(ParamArray names As String())
        ' Deletes earlier archives and the log so each test sees only its own files and log lines.
        ' With no names given, MailData stays absent.
        If Directory.Exists(MailData) Then Directory.Delete(MailData, True)
        File.Delete(LogFile)
        For i As Integer = 0 To names.Length - 1
            Dim src As String = Suite.TempDir()
            Directory.CreateDirectory(Path.Combine(src, "sub"))
            File.WriteAllText(Path.Combine(src, "受信.txt"), "受信データ")
            File.WriteAllText(Path.Combine(src, "sub", "b.txt"), names(i))
            Dim arc As String = Path.Combine(MailData, names(i))
            Directory.CreateDirectory(Path.GetDirectoryName(arc))
            ' The archive path reaches sh as $0, so a path with spaces stays one argument. The
            ' glob * run in the temp folder packs 受信.txt and the sub folder.
            Dim psi As New ProcessStartInfo("sh", "-c ""jlha a \""$0\"" *"" """ & arc & """") With {.UseShellExecute = False, .WorkingDirectory = src, .RedirectStandardError = True, .RedirectStandardOutput = True}
            ' A plain locale, together with the MS932 option below, makes the archiver store the
            ' Japanese entry names in Shift_JIS, which ZipEntries reads back.
            psi.EnvironmentVariables("LANG") = "C.UTF-8"
            psi.EnvironmentVariables("JAVA_TOOL_OPTIONS") = "-Dlha.encoding=MS932"
            Using p As Process = Process.Start(psi)
                ' Both streams are read to the end before waiting, so that a full pipe cannot
                ' block the child; the output itself is thrown away.
                p.StandardOutput.ReadToEnd()
                p.StandardError.ReadToEnd()
                p.WaitForExit()
            End Using
            ' Modification dates are 2020-01-01 plus i days, so later names are newer. In the
            ' pause test, new.lzh (i = 2) is the newest and is expected to be converted first.
            File.SetLastWriteTime(arc, New Date(2020, 1, 1).AddDays(i))
        Next
    End Sub

    ''' <summary>FormHost で Scenario を動かし、その戻り値 (メッセージなど) を返す</summary>
    Private Shared Function Host(ByVal arg As String) As String
        ' The arg string reaches Scenario in the FormHost process through FORMHOST_ARG; what comes
        ' back is the "|"-joined record.
        Return Suite.Host(GetType(NAA99Tests), "Scenario", arg)
    End Function

    ''' <summary>MailData の下のファイル (MailData からの相対パス、/ 区切り、並べ替え済み)</summary>
    Private Shared Function Files() As String()
        ' Cuts off MailData and one separator to give relative paths. The ordinal sort makes the
        ' order fixed, for example "R_Mail/..." before "S_Mail/...".
        Return Directory.GetFiles(MailData, "*", SearchOption.AllDirectories).Select(Function(p) p.Substring(MailData.Length + 1)).OrderBy(Function(p) p, StringComparer.Ordinal).ToArray()
    End Function

    Private Shared Function ZipEntries(ByVal name As String) As String()
        ' Entry names are decoded as Shift_JIS to match the archive. Contents are decoded as UTF-8
        ' because Prepare wrote them with File.WriteAllText's default UTF-8.
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Path.Combine(MailData, name), New Ionic.Zip.ReadOptions With {.Encoding = Text.Encoding.GetEncoding("shift_jis")})
            ' Folder entries are dropped, and each file becomes "name=content", sorted ordinally.
            Return zip.Entries.Where(Function(e) Not e.IsDirectory).Select(Function(e)
                                                                               Dim ms As New MemoryStream()
                                                                               e.Extract(ms)
                                                                               Return e.FileName & "=" & Text.Encoding.UTF8.GetString(ms.ToArray())
                                                                           End Function).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub StartConvertsEveryLzhToZipAndRenamesTheSMailFiles()
        ' Archives under S_Mail's Files folder are expected to be renamed to ._lzh, while every
        ' other .lzh is replaced by a .zip.
        Prepare("R_Mail/001/r1.lzh", "S_Mail/002/Files/s1.lzh", "S_Mail/002/s2.lzh")
        ' The record reads: button pressed, message box text, then processed/total counts taken
        ' when the box was closed, here 3/3.
        Assert.Equal("開始|" & DONE & "|3/3", Host("開始"))
        Assert.Equal({"R_Mail/001/r1.zip", "S_Mail/002/Files/s1._lzh", "S_Mail/002/s2.zip"}, Files())
        ' b.txt holds the archive's original relative name, which shows that this zip came from
        ' r1.lzh.
        Assert.Equal({"sub/b.txt=R_Mail/001/r1.lzh", "受信.txt=受信データ"}, ZipEntries("R_Mail/001/r1.zip"))
        Assert.Contains("[INFO] NAAG99.NAA99_Convert " & DONE, File.ReadAllText(LogFile, Suite.Sjis))
    End Sub

    <Fact>
    Public Sub PauseStopsAfterTheNewestFileAndResumeConvertsTheRest()
        Prepare("R_Mail/1/old.lzh", "R_Mail/1/mid.lzh", "R_Mail/1/new.lzh")
        ' Pause is pressed after the first conversion. Because new.lzh has the newest date, the
        ' snapshot shows 1/3 with new.zip beside the two untouched .lzh files.
        Assert.Equal("開始|再開 1/3 R_Mail/1/mid.lzh,R_Mail/1/new.zip,R_Mail/1/old.lzh|" & DONE & "|3/3", Host("開始,一時停止"))
        Assert.Equal({"R_Mail/1/mid.zip", "R_Mail/1/new.zip", "R_Mail/1/old.zip"}, Files())
    End Sub

    <Fact>
    Public Sub ABrokenLzhIsCountedLoggedAndKept()
        Prepare("R_Mail/1/good.lzh")
        ' A text file with a .lzh name is counted in the total (2), but it is expected to fail to
        ' unpack.
        File.WriteAllText(Path.Combine(MailData, "R_Mail", "1", "bad.lzh"), "not an archive")
        ' Only one of the two files converts, so the message reports one failure and the counts
        ' read 1/2.
        Assert.Equal("開始|Lzh形式からZip形式への変換処理が1件失敗しました。|1/2", Host("開始"))
        Assert.Equal({"R_Mail/1/bad.lzh", "R_Mail/1/good.zip"}, Files())
        ' The log line carries the unpacker's code and its half-width katakana message, followed
        ' by a quote.
        Assert.Contains("[ERROR] NAAG99.NAA99_Convert Lzhファイルの解凍に失敗しました。801B:指定されたﾌｧｲﾙはLzhﾌｧｲﾙではありません。'", File.ReadAllText(LogFile, Suite.Sjis))
    End Sub

    <Fact>
    Public Sub WithoutMailDataItSaysSoAndEnds()
        ' With no names, MailData is deleted and not created again, which is the folder-missing
        ' case.
        Prepare()
        Assert.StartsWith("開始|伝送通信ソフトの送受信フォルダがありません。", Host("開始"))
        Assert.Contains("[INFO] NAAG99.NAA99_Convert 伝送通信ソフトの送受信フォルダがありません。", File.ReadAllText(LogFile, Suite.Sjis))
    End Sub

    <Fact>
    Public Sub CloseEndsTheScreen()
        Prepare("R_Mail/1/a.lzh")
        ' Only the button name is recorded because no message box appears before the screen
        ' closes.
        Assert.Equal("閉じる", Host("閉じる"))
        ' Closing without starting must leave the archive unconverted.
        Assert.Equal({"R_Mail/1/a.lzh"}, Files())
        Assert.Contains("[INFO] NAAG99.CloseBtn_Click 閉じるボタンが押下されました。", File.ReadAllText(LogFile, Suite.Sjis))
    End Sub

    ' ---- FormHost のプロセスで動く部分 ----

    Private Shared Function Ctl(Of T)(ByVal frm As Form, ByVal name As String) As T
        ' Finds the control as a property of the form by name through reflection and casts it to
        ' T.
        Return CType(frm.GetType().GetProperty(name, F).GetValue(frm), T)
    End Function

    ''' <summary>
    ''' FORMHOST_ARG のボタンを順に押す (一時停止は最初の 1 件の変換の後)。一時停止で止まったら、そのときのボタン名と件数と
    ''' MailData のファイルを記録して再開を押す。メッセージボックスは記録して閉じ、そのときの件数を続ける。画面が閉じれば返す。
    ''' </summary>
    Public Shared Function Scenario() As String
        ' FORMHOST_ARG is split on commas into a queue of button names, for example "開始,一時停止"
        ' gives 開始 and then 一時停止.
        Dim clicks As New Queue(Of String)(Split(Environment.GetEnvironmentVariable("FORMHOST_ARG"), ","))
        Dim record As New List(Of String)
        Dim main As Form = Nothing
        Dim resumed As Boolean = False
        ' Both are Windows Forms timers, so their ticks run on the UI thread together with the
        ' program's own events, including while a message box's loop is running.
        Dim driver As New Timer With {.Interval = 200}
        Dim closer As New Timer With {.Interval = 200}
        AddHandler driver.Tick, Sub()
                                    ' The form is searched for by type name on every tick because
                                    ' Main creates it, not this code.
                                    main = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "NAAG99")
                                    If main Is Nothing Then Return
                                    Dim btnStart As Button = Ctl(Of Button)(main, "StartBtn")
                                    If clicks.Count = 0 Then
                                        ' With the queue empty, it waits until the start button
                                        ' reads 再開 and is enabled, then acts once; the resumed
                                        ' flag stops it from clicking again.
                                        If resumed OrElse btnStart.Text <> "再開" OrElse Not btnStart.Enabled Then Return
                                        resumed = True
                                        Dim root As String = Path.Combine(Application.StartupPath, "System", "MailData")
                                        ' Records the counts and the relative file list at the
                                        ' moment of the pause; the pause test compares this
                                        ' snapshot.
                                        record.Add("再開 " & Ctl(Of Label)(main, "ProcessCount").Text & "/" & Ctl(Of Label)(main, "AllFileCount").Text & " " &
                                                   String.Join(",", Directory.GetFiles(root, "*", SearchOption.AllDirectories).Select(Function(p) p.Substring(root.Length + 1)).OrderBy(Function(p) p, StringComparer.Ordinal)))
                                        btnStart.PerformClick()
                                        Return
                                    End If
                                    Dim name As String = clicks.Dequeue()
                                    record.Add(name)
                                    ' A 一時停止 that reaches the front of the queue on a tick is only
                                    ' recorded. In the pause test it is taken by the TextChanged
                                    ' handler below instead, so it never shows in the record.
                                    If name = "一時停止" Then Return
                                    ' When 一時停止 follows, a handler on the processed count is
                                    ' hooked before the click, so that pause is pressed right
                                    ' after the first file instead of at an uncertain timer tick.
                                    If clicks.Count > 0 AndAlso clicks.Peek() = "一時停止" Then
                                        AddHandler Ctl(Of Label)(main, "ProcessCount").TextChanged, Sub()
                                                                                                       ' Ignores the count's reset to "0". After its
                                                                                                       ' Dequeue the queue is empty, so it clicks StopBtn
                                                                                                       ' only once.
                                                                                                       If clicks.Count = 0 OrElse Ctl(Of Label)(main, "ProcessCount").Text = "0" Then Return
                                                                                                       clicks.Dequeue()
                                                                                                       Ctl(Of Button)(main, "StopBtn").PerformClick()
                                                                                                   End Sub
                                    End If
                                    ' 閉じる maps to CloseBtn; every other name clicks StartBtn.
                                    Ctl(Of Button)(main, If(name = "閉じる", "CloseBtn", "StartBtn")).PerformClick()
                                End Sub
        AddHandler closer.Tick, Sub()
                                    ' Handles at most one message box per tick. It reads the
                                    ' private msgbox_text field and, while the count label is
                                    ' visible, also the processed/total counts, then closes the
                                    ' box.
                                    For Each box As Form In Application.OpenForms
                                        If box.GetType().Name = "MessageBoxForm" Then
                                            record.Add(CStr(box.GetType().GetField("msgbox_text", F).GetValue(box)))
                                            If main IsNot Nothing AndAlso Ctl(Of Label)(main, "ProcessCount").Visible Then
                                                record.Add(Ctl(Of Label)(main, "ProcessCount").Text & "/" & Ctl(Of Label)(main, "AllFileCount").Text)
                                            End If
                                            box.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        driver.Start()
        closer.Start()
        ' Runs the program's Main on this thread; the timers started above drive the screen during
        ' the call, so record is complete once Invoke returns.
        Assembly.LoadFrom(Path.Combine(Application.StartupPath, "NAA99.exe")).GetType("NAA99.NAAG99").GetMethod("Main", F).Invoke(Nothing, Nothing)
        Return String.Join("|", record)
    End Function

End Class
