''' <summary>
''' SELBELIA94 (019): N_DensoEx.ini の [NPA01 Information] DownloadUse1 を無いときだけ書き、N1020_DENBSBTTBL に 3 行。
''' </summary>
Public Class SELBELIA94Tests

    Private Shared ReadOnly Ini As String = Path.Combine(Suite.Out, "N_DensoEx.ini")

    ''' <summary>
    ''' Each call resets the database, writes the given ini text, runs the part, requires that no
    ''' log is written, and returns the resulting ini text.
    ''' </summary>
    Private Shared Function Run(ByVal iniText As String) As String
        Suite.FreshDb("N_DensoDB")
        File.WriteAllText(Ini, iniText)
        Suite.Run("SELBELIA94")
        Assert.False(File.Exists(Path.Combine(Suite.Out, "SELBELIA94.log")))
        Return File.ReadAllText(Ini)
    End Function

    <Fact>
    Public Sub WritesDownloadUse1AndItsN1020Rows()
        ' Starting from the test data's N_DensoEx.ini, the result must be exactly this section
        ' with DownloadUse1=1 and nothing else.
        Assert.Equal("[NPA01 Information]" & vbCrLf & "DownloadUse1=1" & vbCrLf, Run(File.ReadAllText(Path.Combine(Suite.Root, "data", "N_DensoEx.ini"))))
        ' Exactly three rows are checked, with codes 26, 66 and 86, ordered by code.
        Assert.Equal({"26|Transmit DataSend|1|0|0|1|1|0|NAA01", "66|Transmit Contact|2|0|0|0|0|0|NAA01", "86|Transmit Contact|2|0|0|0|0|0|NAA01"},
                     Suite.Query("N_DensoDB", "SELECT N1020_DENBNSBT, N1020_SUBJECT, N1020_SNDRCVKBN, N1020_PARAMETERKBN, N1020_MAILMAKESBT, N1020_RETURNKBN, N1020_FILETEMPSUU, N1020_TEMPFILESIZE, N1020_SYSUSERID " &
                                                 "FROM N1020_DENBSBTTBL WHERE N1020_DENBNSBT IN ('26', '66', '86') ORDER BY N1020_DENBNSBT;"))
    End Sub

    <Fact>
    Public Sub LeavesAnExistingDownloadUse1AsItIs()
        ' An existing DownloadUse1=0 must survive, and the file text must come back identical.
        Dim text As String = "[NPA01 Information]" & vbCrLf & "DownloadUse1=0" & vbCrLf
        Assert.Equal(text, Run(text))
    End Sub

End Class
