Imports System.Collections.Generic
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' NAF01 (027): 送信連絡情報設定機能。プログラムと同じく My.Forms の既定のインスタンスの画面を開き、
''' ﾌｧｲﾙ指定が呼ぶ IniFileRead でファイルを読み、更新ボタンで N1020_DENBSBTTBL を書き換える。
''' </summary>
Public Class NAF01Tests

    Private Const F As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' Loaded once, when the class is first used, into the test process itself; only UpdateScenario
    ''' runs in FormHost.
    ''' </summary>
    Private Shared ReadOnly Asm As Assembly = Assembly.LoadFrom(Path.Combine(Suite.Out, "NAF01.exe"))
    Private Const READ_NG As String = "送信連絡情報設定ファイルを正常に取得できませんでした。"

    ''' <summary>[main] COUNT と [1]..[n] の節 (Windows の INI と同じく Shift_JIS で書く)</summary>
    Private Shared Function IniFile(ByVal sections As String(), Optional ByVal count As Integer = -1) As String
        ' COUNT defaults to the number of sections; the refusal cases make it disagree by editing
        ' the COUNT line.
        Dim sb As New StringBuilder("[main]" & vbCrLf & "COUNT=" & If(count < 0, sections.Length, count) & vbCrLf)
        For i As Integer = 0 To sections.Length - 1
            ' Sections are numbered from 1, so section i is written as [i + 1].
            sb.Append("[" & (i + 1) & "]" & vbCrLf & sections(i))
        Next
        Dim ini As String = Path.Combine(Suite.TempDir(), "renraku.ini")
        File.WriteAllText(ini, sb.ToString(), Suite.Sjis)
        Return ini
    End Function

    Private Shared Function Section(ByVal code As String, ByVal name As String, ParamArray more As String()) As String
        ' Adds RESPONSEINF_UMU=0 unless one of the extra lines sets it, so every section has
        ' exactly one. For example, Section("CD02", name, "RESPONSEINF_UMU=1") keeps only the =1
        ' line.
        Return "DOKUJIINF=" & code & vbCrLf & "DOKUJIINF_DETAIL=" & name & vbCrLf & String.Join("", Array.ConvertAll(more, Function(m) m & vbCrLf)) &
               If(Array.Exists(more, Function(m) m.StartsWith("RESPONSEINF_UMU")), "", "RESPONSEINF_UMU=0" & vbCrLf)
    End Function

    ''' <summary>画面を開き (Load)、ファイルを読み、更新をクリックして、出たメッセージを返す</summary>
    Private Shared Function Update(ByVal ini As String) As String
        Dim forms As Object = Asm.GetType("NAF01.My.MyProject").GetProperty("Forms", F).GetValue(Nothing)
        Dim frm As Form = CType(forms.GetType().GetProperty("NAFG01", F).GetValue(forms), Form)
        Dim messages As New List(Of String)
        Dim closer As System.Windows.Forms.Timer = Nothing
        Try
            frm.Show()
            ' IniFileRead's message comes back in args(1) because Invoke copies ByRef arguments
            ' back into the array.
            Dim args As Object() = {ini, ""}
            ' A failed read returns its message without pressing update, which is what the refusal
            ' cases compare with READ_NG.
            If Not CBool(Asm.GetType("NAF01.NAFP01").GetMethod("IniFileRead", F).Invoke(Nothing, args)) Then Return CStr(args(1))
            CType(frm.GetType().GetProperty("txtIniFile", F).GetValue(frm), TextBox).Text = ini
            ' The message closer is started only now, so the messages returned come from the
            ' update alone.
            closer = Suite.CloseMessageBoxes(messages)
            CType(frm.GetType().GetProperty("cmdGoRun", F).GetValue(frm), Button).PerformClick()
            Return String.Join("|", messages)
        Finally
            ' Stops the timer and closes the form even when the read fails or the click throws.
            If closer IsNot Nothing Then closer.Dispose()
            frm.Close()
        End Try
    End Function

    Private Shared Function Rows() As String()
        ' Names are compared as hex so that Japanese text is compared as bytes; each row comes
        ' back with its columns joined by "|", as the expected rows show.
        Return Suite.Query("N_DensoDB", "SELECT N1020_DENBNSBT, hex(N1020_DENBNNM), N1020_SUBJECT, N1020_SNDRCVKBN, N1020_PARAMETERKBN, N1020_MAILMAKESBT, N1020_RETURNKBN, " &
                                        "N1020_FILETEMPSUU, N1020_TEMPFILESIZE FROM N1020_DENBSBTTBL ORDER BY N1020_DENBNSBT;")
    End Function

    Private Shared Function Hex(ByVal s As String) As String
        ' Uppercase hex of the UTF-8 bytes, without dashes. For example, "y" gives "79", as in the
        ' 26 row.
        Return BitConverter.ToString(Encoding.UTF8.GetBytes(s)).Replace("-", "")
    End Function

    <Fact>
    Public Sub GoodFileReplacesTheAToHRowsOnUpdate()
        Suite.FreshDb("N_DensoDB")
        ' After the update, C3 is expected to be gone while 26 stays, and the new A and B rows are
        ' added.
        Suite.Query("N_DensoDB", "INSERT INTO N1020_DENBSBTTBL (N1020_DENBNSBT, N1020_DENBNNM) VALUES ('C3', 'x'), ('26', 'y');")
        ' 独自情報名 30 文字 = Shift_JIS で 60 バイト (上限ちょうど)
        Dim longName As String = New String("名"c, 30)
        Dim ini As String = IniFile({Section("AB01", longName, "PARAM_UMU=1", "FILESIZE_LIMIT=2048", "TEMPUFILE_LIMIT=5"),
                                     Section("CD02", "介護保険連絡", "RESPONSEINF_UMU=1")})

        Assert.Equal("送信連絡情報設定処理は正常に完了しました。" & vbNewLine, Update(ini))

        ' Each section gives a send row A<n> and a receive row B<n> named with _下り.
        ' FILESIZE_LIMIT=2048 is stored as 2048000, and a section without limits gets 100 and
        ' 1024000.
        Assert.Equal({"26|79|||||||",
                      "A1|" & Hex(longName) & "|Transmit AB01|1|1|2|0|5|2048000",
                      "A2|" & Hex("介護保険連絡") & "|Transmit CD02|1|0|2|1|100|1024000",
                      "B1|" & Hex(longName & "_下り") & "|Transmit Contact|2|0|0|0|0|0",
                      "B2|" & Hex("介護保険連絡_下り") & "|Transmit Contact|2|0|0|0|0|0"}, Rows())
    End Sub

    <Theory>
    <InlineData("COUNT=1", "COUNT=2")>
    <InlineData("DOKUJIINF=AB01", "")>
    <InlineData("DOKUJIINF=AB01", "DOKUJIINF=あいうえおかきくけ")>
    <InlineData("DOKUJIINF_DETAIL=x", "DOKUJIINF_DETAIL=" & "一二三四五六七八九十一二三四五六七八九十一二三四五六七八九十壱")>
    <InlineData("RESPONSEINF_UMU=0", "RESPONSEINF_UMU=2")>
    <InlineData("RESPONSEINF_UMU=0", "FILESIZE_LIMIT=2147483648" & vbCrLf & "RESPONSEINF_UMU=0")>
    <InlineData("RESPONSEINF_UMU=0", "TEMPUFILE_LIMIT=2147483648" & vbCrLf & "RESPONSEINF_UMU=0")>
    Public Sub IniChecksRefuseTheFile(ByVal line As String, ByVal replacement As String)
        Dim ini As String = IniFile({Section("AB01", "x")})
        ' Replaces one whole line of the single section, or removes it when the replacement is
        ' empty. The cases cover a COUNT mismatch, a missing code, a code that is too long, a
        ' 31-character name, RESPONSEINF_UMU=2, and limits of 2147483648.
        File.WriteAllText(ini, File.ReadAllText(ini, Suite.Sjis).Replace(line & vbCrLf, If(replacement = "", "", replacement & vbCrLf)), Suite.Sjis)
        Suite.FreshDb("N_DensoDB")
        Assert.Equal(READ_NG, Update(ini))
        ' A refused file must leave the freshly emptied table empty.
        Assert.Empty(Rows())
    End Sub

    <Fact>
    Public Sub CodesRunPastA9AndAZ()
        Suite.FreshDb("N_DensoDB")
        ' Makes 36 sections, indexes 0 to 35, for 72 rows.
        Dim sections(35) As String
        For i As Integer = 0 To 35
            sections(i) = Section("X" & i, "n" & i)
        Next
        Assert.Equal("送信連絡情報設定処理は正常に完了しました。" & vbNewLine, Update(IniFile(sections)))
        Dim codes As String() = Array.ConvertAll(Rows(), Function(r) r.Substring(0, 2))
        ' The second character runs 1 to 9 and then A to Z, without 0, which gives 35 values.
        Dim seconds As String = "123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim expected As New List(Of String)
        For Each first As Char In "AB"
            For Each c As Char In seconds
                expected.Add(first & c)
            Next
        Next
        ' In sorted order, the expected codes are A1 to AZ, B1 to BZ, then C1 and D1, which makes
        ' 72 codes in all.
        expected.AddRange({"C1", "D1"})
        Assert.Equal(expected.ToArray(), codes)
    End Sub

    ''' <summary>FormHost のプロセスで: FORMHOST_ARG のファイルを読み、更新をクリックする</summary>
    Public Shared Function UpdateScenario() As String
        ' Runs inside the FormHost process, where the screen may end the whole process; the caller
        ' then gets Nothing back.
        Return Update(Environment.GetEnvironmentVariable("FORMHOST_ARG"))
    End Function

    ''' <summary>途中の行の登録に失敗すると (G の後の I1 が 2 度目に重複する) 更新全体が取り消され、元の行が残る</summary>
    <Fact>
    Public Sub FailedRowLeavesTheOldRows()
        Suite.FreshDb("N_DensoDB")
        Suite.Query("N_DensoDB", "INSERT INTO N1020_DENBSBTTBL (N1020_DENBNSBT, N1020_DENBNNM) VALUES ('C3', 'x'), ('26', 'y');")
        ' The old rows are read first so they can be compared after the failed update.
        Dim before As String() = Rows()
        ' Makes 142 sections, indexes 0 to 141, enough to reach the duplicate code described
        ' above.
        Dim sections(141) As String
        For i As Integer = 0 To 141
            sections(i) = Section("X" & i, "n" & i)
        Next
        ' Nothing means the process ended without returning; the table must still hold exactly the
        ' rows from before.
        Assert.Null(Suite.Host(GetType(NAF01Tests), "UpdateScenario", IniFile(sections)))
        Assert.Equal(before, Rows())
    End Sub

End Class
