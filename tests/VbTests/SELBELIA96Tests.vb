''' <summary>
''' SELBELIA96 (013): N9004 / N9011 / N9012 に無い列 (SANWARISTRYMD, SANWARIENDYMD, POSTCODE) を足し、コード行を書き、種別 521 の 25 行を消す。
''' N9011 / N9012 は SELBELIA80 が作る表なので、その後に走らせる。
''' </summary>
Public Class SELBELIA96Tests

    ''' <summary>
    ''' Err.log is the error log this program writes. Run deletes it before each run, so a file left
    ''' by an earlier test cannot be mistaken for a failure of this one.
    ''' </summary>
    Private Shared ReadOnly ErrLog As String = Path.Combine(Suite.Out, "Err.log")

    ''' <summary>
    ''' Runs SELBELIA96 once and requires that no Err.log appears.
    ''' ASecondRunFindsItsColumnsAndAddsNone calls it twice in a row to check repeat runs.
    ''' </summary>
    Private Shared Sub Run()
        File.Delete(ErrLog)
        Suite.Run("SELBELIA96")
        Assert.False(File.Exists(ErrLog))
    End Sub

    <Fact>
    Public Sub AddsItsColumnsWritesItsCodesAndDeletesTheOld521Rows()
        Suite.FreshDb("N_EntryDB")
        Suite.Run("SELBELIA80")
        ' Seeds three kind-521 rows. In the expected list only item 31 ('a') remains, so items 32
        ' and 96 are among the rows the run deletes and item 31 is not.
        Suite.Query("N_EntryDB", "INSERT INTO N9010_CODETBL VALUES ('521', '31', 'a', '31', 0, '', '20000101');INSERT INTO N9010_CODETBL VALUES ('521', '32', 'b', '32', 0, '', '20000101');INSERT INTO N9010_CODETBL VALUES ('521', '96', 'c', '96', 0, '', '20000101');")
        Run()
        For Each table As String In {"N9004_TEISEITBL", "N9011_HIHGSIDOTBL", "N9012_HIHGSTSTBL"}
            ' The first five characters of the table name, for example "N9004", prefix each
            ' expected column name. ORDER BY cid checks that the three columns were appended in
            ' this order.
            Dim p As String = Left(table, 5)
            Assert.Equal({p & "_SANWARISTRYMD", p & "_SANWARIENDYMD", p & "_POSTCODE"}, Suite.Query("N_EntryDB", "SELECT name FROM pragma_table_info('" & table & "') WHERE name LIKE '%SANWARI%' OR name LIKE '%POSTCODE' ORDER BY cid;"))
        Next
        ' Rows dated 20160401 are excluded, which leaves this run's code rows plus the seeded
        ' 521/31. Sorting the items as integers puts 29 and 30 ahead of 31.
        Assert.Equal({"4|29|短期医療院|2A", "4|30|予短期医療院|2B", "4|55|介護医療院|55", "502|27|医療院短期|2A", "502|28|医療院予短|2B", "502|61|医療院明細|61", "521|29|短期医療院|2A", "521|30|予短期医療院|2B", "521|31|a|31"},
                     Suite.Query("N_EntryDB", "SELECT N9010_CODEKBN, N9010_CODEITEM, N9010_CODEITEMNM, N9010_CODEDATA FROM N9010_CODETBL WHERE N9010_CODEUPDYMD <> '20160401' ORDER BY 1, CAST(N9010_CODEITEM AS INTEGER);"))
    End Sub

    <Fact>
    Public Sub ASecondRunFindsItsColumnsAndAddsNone()
        Suite.FreshDb("N_EntryDB")
        Suite.Run("SELBELIA80")
        Run()
        Run()
        ' Ten columns is the original count plus the three added by the first run. A second
        ' addition would have made thirteen.
        Assert.Equal(10, Suite.Query("N_EntryDB", "SELECT name FROM pragma_table_info('N9004_TEISEITBL');").Length)
    End Sub

    <Fact>
    Public Sub WithoutTheDsnWritesItsLog()
        Dim rc As Integer
        Assert.Contains("ＯＤＢＣのＤＳＮ情報が取得できません。", SetupBatch.RunWithoutDsn("SELBELIA96", "Err.log", rc, Suite.Sjis))
    End Sub

End Class
