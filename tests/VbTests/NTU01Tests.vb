Imports System.Collections.Generic
Imports System.Reflection

''' <summary>
''' NTU01 (007): exe の横の UpDate.dat を UpDate.bat にし ([UPDATEDIR] を自分のフォルダ、[INSTALLDIR] を N_DensoDB のフォルダに、大文字小文字を問わず置き換える)、
''' end.log を消して UpDate.bat を起動する。Mono の Shell は Windows のバッチを起動できないので、NTU01 はその理由のメッセージを出して終わる。
''' </summary>
Public Class NTU01Tests

    ' ---- FormHost のプロセスで動く部分 ----

    ''' <summary>プログラムと同じく NTU01 の main を動かし、出たメッセージを返す</summary>
    Public Shared Function MainScenario() As String
        ' This runs inside the FormHost process started by Suite.Host. It invokes NTU01's static
        ' main with no arguments and joins any messages with "|".
        Dim messages As New List(Of String)
        ' Using stops the message-closing timer once main has returned.
        Using closer As System.Windows.Forms.Timer = Suite.CloseMessageBoxes(messages)
            Assembly.LoadFrom(Path.Combine(Suite.Out, "NTU01.exe")).GetType("NTU01").GetMethod("main").Invoke(Nothing, Nothing)
        End Using
        Return String.Join("|", messages)
    End Function

    <Fact>
    Public Sub WritesUpDateBatFromAShiftJisUpDateDatAndShowsWhyTheBatchDidNotStart()
        Suite.FreshDb("N_DensoDB")
        Dim dat As String = Path.Combine(Suite.Out, "UpDate.dat")
        Dim bat As String = Path.Combine(Suite.Out, "UpDate.bat")
        Dim endLog As String = Path.Combine(Suite.Out, "end.log")
        ' The placeholders appear in three casings, UpdateDir, INSTALLDIR and lower case, so the
        ' expected text proves that replacement ignores case.
        File.WriteAllText(dat, "rem 伝送通信ソフトの更新" & vbCrLf & "copy ""[UpdateDir]\NTU01.exe"" ""[INSTALLDIR]\Bin""" & vbCrLf & "echo [updatedir] [installdir]" & vbCrLf, Suite.Sjis)
        ' end.log is written beforehand so the later assertion can show that main deletes it.
        File.WriteAllText(endLog, "STS=1" & vbCrLf)
        ' MainScenario is called by name in a separate host process with an empty argument; the
        ' joined message text comes back.
        Dim message As String = Suite.Host(GetType(NTU01Tests), "MainScenario", "")
        File.Delete(dat)
        ' [INSTALLDIR] is expected with "/" turned into "\", while [UPDATEDIR] is expected to be
        ' Suite.Out exactly as it stands. The two differ whenever Suite.Out contains forward
        ' slashes.
        Dim install As String = Suite.Out.Replace("/", "\")
        Assert.Equal("rem 伝送通信ソフトの更新" & vbCrLf & "copy """ & Suite.Out & "\NTU01.exe"" """ & install & "\Bin""" & vbCrLf & "echo " & Suite.Out & " " & install & vbCrLf,
                     File.ReadAllText(bat, Suite.Sjis))
        Assert.False(File.Exists(endLog))
        File.Delete(bat)
        ' The message lines are joined by vbNewLine, each after the first starting with a space.
        ' Code 53 is the Visual Basic error number for a file that is not found.
        Assert.Equal("バッチ実行処理でエラーが発生しました。" & vbNewLine & " エラー原因を取り除き、再度実行してください。" & vbNewLine & " Code=53" & vbNewLine & " Reason=File not found.", message)
    End Sub

End Class
