''' <summary>
''' SELBELIA95 (008): N9010_CODETBL に 524-527 のコード行 (有れば更新)、N9006 / N9008 が 39 / 40 列未満なら 8 列を足す。一つのトランザクション。
''' </summary>
Public Class SELBELIA95Tests

    ''' <summary>
    ''' Log path of the SELBELIA95 run under Suite.Out. The tests take its absence after a run as
    ''' success and read its text when a run has failed.
    ''' </summary>
    Private Shared ReadOnly Log As String = Path.Combine(Suite.Out, "SELBELIA95.log")

    Private Shared Function Columns(ByVal table As String) As String()
        Return Suite.Query("N_EntryDB", "SELECT name FROM pragma_table_info('" & table & "');")
    End Function

    <Fact>
    Public Sub WritesItsCodeRowsAndAddsTheEightColumns()
        Suite.FreshDb("N_EntryDB")
        Suite.Run("SELBELIA95")
        Assert.False(File.Exists(Log))
        ' Item 527/1 is left out of this comparison, so only these three rows are checked field by
        ' field. Only 524/1 carries a name in its sixth field; the other two have that field
        ' empty.
        Assert.Equal({"524|1|無し|1|0|運動器機能向上体制区分|20170925", "524|2|有り|2|0||20170925", "527|2|有り|2|0||20170925"},
                     Suite.Query("N_EntryDB", "SELECT * FROM N9010_CODETBL WHERE N9010_CODEKBN IN ('524', '527') AND NOT (N9010_CODEKBN = '527' AND N9010_CODEITEM = '1') ORDER BY 1, 2;"))
        ' Counts every row of kinds 524 through 527, including the rows the previous query
        ' skipped. The string BETWEEN also takes in 525 and 526.
        Assert.Equal(8, Suite.Query("N_EntryDB", "SELECT * FROM N9010_CODETBL WHERE N9010_CODEKBN BETWEEN '524' AND '527';").Length)
        ' A fresh N9006 has 31 columns, as the rollback test shows. Adding eight gives 31 + 8 =
        ' 39.
        Assert.Equal(39, Columns("N9006_SGSARVIDOTBL").Length)
        ' A fresh N9008 gains eight columns, which puts N9008_JIGYOHYOKKSNNM at index 39, its
        ' fortieth column.
        Assert.Equal("N9008_JIGYOHYOKKSNNM", Columns("N9008_SGSARVTSTBL")(39))
    End Sub

    <Fact>
    Public Sub UpdatesAnExistingRowAndAltersOnlyTablesBelowTheirThreshold()
        Suite.FreshDb("N_EntryDB")
        ' Sets up the update path and both threshold cases. Row 525/1 is pre-seeded with old
        ' values. N9006 is widened by eight (31 to 39), so it already meets its threshold. N9008
        ' is widened by seven, so it is still one short of its threshold.
        Suite.Query("N_EntryDB", "INSERT INTO N9010_CODETBL VALUES ('525', '1', '旧', '9', 5, '旧区分', '20000101');" &
                                 "ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X1;ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X2;ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X3;ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X4;" &
                                 "ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X5;ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X6;ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X7;ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_X8;" &
                                 "ALTER TABLE N9008_SGSARVTSTBL ADD N9008_X1;ALTER TABLE N9008_SGSARVTSTBL ADD N9008_X2;ALTER TABLE N9008_SGSARVTSTBL ADD N9008_X3;ALTER TABLE N9008_SGSARVTSTBL ADD N9008_X4;" &
                                 "ALTER TABLE N9008_SGSARVTSTBL ADD N9008_X5;ALTER TABLE N9008_SGSARVTSTBL ADD N9008_X6;ALTER TABLE N9008_SGSARVTSTBL ADD N9008_X7;")
        Suite.Run("SELBELIA95")
        Assert.False(File.Exists(Log))
        ' The pre-seeded 525/1 row comes back with this run's values and date. Only one row
        ' matches, so the existing key was overwritten rather than inserted a second time.
        Assert.Equal({"525|1|無し|1|0|栄養マネジメント（改善）体制区分|20170925"}, Suite.Query("N_EntryDB", "SELECT * FROM N9010_CODETBL WHERE N9010_CODEKBN = '525' AND N9010_CODEITEM = '1';"))
        Assert.Equal(39, Columns("N9006_SGSARVIDOTBL").Length)
        ' N9008 had 39 columns, which is below its threshold of 40, so eight more are added: 39 +
        ' 8 = 47. N9006 stays at 39 because it was not below 39.
        Assert.Equal(47, Columns("N9008_SGSARVTSTBL").Length)
    End Sub

    <Fact>
    Public Sub AFailurePartWayRollsEverythingBackAndLeavesItsLog()
        Suite.FreshDb("N_EntryDB")
        ' With N9008 gone, its part of the run cannot succeed. The assertions that follow show
        ' that the code rows and the N9006 columns from the same run are absent too.
        Suite.Query("N_EntryDB", "DROP TABLE N9008_SGSARVTSTBL;")
        Suite.Run("SELBELIA95")
        Assert.Contains("N9008_SGSARVTSTBL", File.ReadAllText(Log))
        Assert.Empty(Suite.Query("N_EntryDB", "SELECT * FROM N9010_CODETBL WHERE N9010_CODEKBN = '524';"))
        ' 31 is the fresh column count of N9006, so its eight new columns were undone along with
        ' everything else.
        Assert.Equal(31, Columns("N9006_SGSARVIDOTBL").Length)
    End Sub

    <Fact>
    Public Sub WithoutTheDsnWritesItsLog()
        Dim rc As Integer
        ' RunWithoutDsn runs the program with no ODBC DSN available and returns the text of the
        ' named log. The expected message says the DSN information could not be obtained. rc
        ' receives the exit code but is not checked here.
        Assert.Contains("ＯＤＢＣのＤＳＮ情報が取得できません。", SetupBatch.RunWithoutDsn("SELBELIA95", "SELBELIA95.log", rc))
    End Sub

End Class
