''' <summary>
''' SELBELIA92 (031): N9010_VERSIONTBL の NAA01.exe 4.8.0 の行のリリース日を 2017/01/10 から 2016/12/09 に替える。
''' </summary>
Public Class SELBELIA92Tests

    ''' <summary>
    ''' The registration date is reduced to 1 when it equals today's local date at midnight, and the
    ''' update date to 1 when it equals the registration date, so the expected row does not change
    ''' from day to day.
    ''' </summary>
    Private Const Sql As String = "SELECT N9010_EXEDLLNAME || '|' || N9010_VERSION || '|' || N9010_SEQ || '|' || N9010_APPNAME || '|' || N9010_RELEASEDATE || '|' || N9010_INTRODATE || '|' || " &
        "N9010_TEXT || '|' || N9010_SYSUSERID || '|' || (N9010_SYSREGDATE = date('now', 'localtime') || ' 00:00:00') || '|' || (N9010_SYSUPDDATE = N9010_SYSREGDATE) FROM N9010_VERSIONTBL;"

    Private Shared ReadOnly Rows As String() = {"NAA01.exe|4.8.0|1|伝送通信ソフト|2016-12-09 00:00:00|2016-11-29 00:00:00|番号制度対応|NAA01|1|1"}

    <Fact>
    Public Sub ReplacesTheRowOf20170110()
        Assert.Equal(Rows, SetupBatch.Run("SELBELIA92", "N_DensoDB", "SELBELIA92.log", Sql))
    End Sub

    <Fact>
    Public Sub SecondRunFindsNoRowToReplace()
        ' "SELECT 1;" changes nothing between the runs, so the second run must find the row
        ' already replaced and leave it as it is.
        Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA92", "N_DensoDB", "SELBELIA92.log", "SELECT 1;", Sql))
    End Sub

    <Fact>
    Public Sub MissingDsnWritesTheLog()
        Dim rc As Integer
        Assert.Contains("ＯＤＢＣのＤＳＮ情報が取得できません。", SetupBatch.RunWithoutDsn("SELBELIA92", "SELBELIA92.log", rc))
    End Sub

End Class
