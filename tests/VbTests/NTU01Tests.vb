''' <summary>
''' NTU01 (007): exe の横の UpDate.dat を UpDate.bat にし ([UPDATEDIR] を自分のフォルダ、[INSTALLDIR] を N_DensoDB のフォルダに、大文字小文字を問わず置き換える)、
''' end.log を消して UpDate.bat を起動する。Mono の Shell は Windows のバッチを起動できず (File not found.)、NTU01 はそのメッセージを出して待つので、テストはそこで止める。
''' </summary>
Public Class NTU01Tests

    <Fact>
    Public Sub WritesUpDateBatWithBothFoldersAndDeletesEndLog()
        Suite.FreshDb("N_DensoDB")
        Dim dat As String = Path.Combine(Suite.Out, "UpDate.dat")
        Dim bat As String = Path.Combine(Suite.Out, "UpDate.bat")
        Dim endLog As String = Path.Combine(Suite.Out, "end.log")
        File.Delete(bat)
        File.WriteAllText(dat, "copy ""[UpdateDir]\NTU01.exe"" ""[INSTALLDIR]\Bin""" & vbCrLf & "echo [updatedir] [installdir]" & vbCrLf)
        File.WriteAllText(endLog, "STS=1" & vbCrLf)
        Dim psi As New System.Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(Suite.Out, "NTU01.exe") & """") With {.UseShellExecute = False}
        psi.EnvironmentVariables("LANG") = "ja_JP.SJIS"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("ODBCSYSINI") = Path.Combine(Suite.Root, "stubs", "odbc")
        psi.EnvironmentVariables("LD_LIBRARY_PATH") = Suite.Out
        Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
            Dim deadline As Date = Now.AddSeconds(60)
            While Not (File.Exists(bat) AndAlso File.ReadAllText(bat).Contains("echo") AndAlso File.ReadAllText(bat).EndsWith(vbCrLf)) AndAlso Now < deadline AndAlso Not p.HasExited
                Threading.Thread.Sleep(200)
            End While
            Threading.Thread.Sleep(1000)
            Dim exited As Boolean = p.HasExited
            If Not exited Then p.Kill()
            File.Delete(dat)
            Assert.False(exited)
        End Using
        Dim install As String = Suite.Out.Replace("/", "\")
        Assert.Equal("copy """ & Suite.Out & "\NTU01.exe"" """ & install & "\Bin""" & vbCrLf & "echo " & Suite.Out & " " & install & vbCrLf, File.ReadAllText(bat))
        Assert.False(File.Exists(endLog))
        File.Delete(bat)
    End Sub

End Class
