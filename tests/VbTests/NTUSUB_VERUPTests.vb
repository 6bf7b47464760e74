''' <summary>
''' NTUSUB_VERUP (009): exe の横の SetUp.ini の [EntryAppN] の説明行を、未登録なら N9010_VERSIONTBL に一つのトランザクションで登録する。
''' </summary>
Public Class NTUSUB_VERUPTests

    Private Shared ReadOnly Ini As String = Path.Combine(Suite.Out, "SetUp.ini")
    Private Shared ReadOnly ErrLog As String = Path.Combine(Suite.Out, "Err.log")
    ''' <summary>
    ''' Rows ignores every row of version 4.8.0 and sorts by file name and then sequence, matching
    ''' the order of the expected arrays.
    ''' </summary>
    Private Const Rows As String = "SELECT N9010_EXEDLLNAME, N9010_VERSION, N9010_SEQ, N9010_APPNAME, N9010_RELEASEDATE, N9010_TEXT, N9010_SYSUSERID, N9010_SYSREGDATE FROM N9010_VERSIONTBL WHERE N9010_VERSION <> '4.8.0' ORDER BY 1, 3;"

    ''' <summary>
    ''' The first entry always has TextCount=2 and two text lines. The second entry's TextCount line
    ''' is whatever entry2 holds, and it is followed by a single Text1.
    ''' </summary>
    Private Shared Sub Run(ByVal count As String, ByVal entry2 As String)
        ' Windows の SetUp.ini と同じく Shift_JIS で書く
        File.WriteAllText(Ini, "[Option Information]" & vbCrLf & "UseOdbcDsn=N_DensoDB" & vbCrLf & "[VersionTBL Information]" & vbCrLf & "Count=" & count & vbCrLf &
                          "[EntryApp1]" & vbCrLf & "Name=NAA01.exe" & vbCrLf & "Version=4.9.0" & vbCrLf & "AppName=伝送通信ソフト" & vbCrLf & "ReleaseDate=2019/04/01" & vbCrLf &
                          "TextCount=2" & vbCrLf & "SysUserID=NAA01" & vbCrLf & "Text1=新元号対応" & vbCrLf & "Text2=軽微な修正" & vbCrLf &
                          "[EntryApp2]" & vbCrLf & "Name=NAC41.exe" & vbCrLf & "Version=2.0.0" & vbCrLf & "AppName=帳票印刷" & vbCrLf & "ReleaseDate=2019/05/01" & vbCrLf &
                          entry2 & vbCrLf & "SysUserID=NAA01" & vbCrLf & "Text1=印刷対応" & vbCrLf, Suite.Sjis)
        ' Finally removes SetUp.ini even when the program run throws, so the next test writes a
        ' fresh one.
        Try
            Suite.Run("NTUSUB_VERUP")
        Finally
            File.Delete(Ini)
        End Try
    End Sub

    ''' <summary>
    ''' In the expected rows, each text line becomes one row numbered by its text index. The release
    ''' date is shown as yyyy-MM-dd 00:00:00 and is also stored as the registration date.
    ''' </summary>
    <Fact>
    Public Sub RegistersEachTextLineOnceAndASecondRunInsertsNothing()
        Suite.FreshDb("N_DensoDB")
        Run("2", "TextCount=1")
        Assert.False(File.Exists(ErrLog))
        Dim expected As String() = {"NAA01.exe|4.9.0|1|伝送通信ソフト|2019-04-01 00:00:00|新元号対応|NAA01|2019-04-01 00:00:00",
                                    "NAA01.exe|4.9.0|2|伝送通信ソフト|2019-04-01 00:00:00|軽微な修正|NAA01|2019-04-01 00:00:00",
                                    "NAC41.exe|2.0.0|1|帳票印刷|2019-05-01 00:00:00|印刷対応|NAA01|2019-05-01 00:00:00"}
        Assert.Equal(expected, Suite.Query("N_DensoDB", Rows))
        ' Run again on the same database: the rows must come back unchanged, so nothing is
        ' inserted twice.
        Run("2", "TextCount=1")
        Assert.False(File.Exists(ErrLog))
        Assert.Equal(expected, Suite.Query("N_DensoDB", Rows))
    End Sub

    <Fact>
    Public Sub AFailurePartWayRollsBackAndLeavesErrLog()
        Suite.FreshDb("N_DensoDB")
        ' A non-numeric TextCount in the second entry fails the run. No rows remain, not even
        ' those of the first entry, which shows one transaction covers every entry.
        Run("2", "TextCount=x")
        Assert.StartsWith("異常終了：", File.ReadAllText(ErrLog, Suite.Sjis))
        ' The log is removed so the ErrLog checks in other tests start without it.
        File.Delete(ErrLog)
        Assert.Empty(Suite.Query("N_DensoDB", Rows))
    End Sub

    <Fact>
    Public Sub EntryWithoutTextCountAddsNoLinesAndTheOthersStay()
        Suite.FreshDb("N_DensoDB")
        ' The second entry has an empty line where TextCount would be. It adds no rows and causes
        ' no error, while the first entry's two rows are still written.
        Run("2", "")
        Assert.False(File.Exists(ErrLog))
        Assert.Equal({"NAA01.exe", "NAA01.exe"}, Array.ConvertAll(Suite.Query("N_DensoDB", Rows), Function(r) r.Split("|"c)(0)))
    End Sub

End Class
