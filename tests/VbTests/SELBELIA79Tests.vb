''' <summary>
''' SELBELIA79 (012): N9009_CMFUTANTBL とその索引が無ければ作り、N_Entry.ini の [Function Disp] Disp_1811=1 を書く。
''' </summary>
Public Class SELBELIA79Tests

    Private Shared ReadOnly Ini As String = Path.Combine(Suite.Out, "N_Entry.ini")

    Private Shared Function Run() As String
        ' The test copy of N_Entry.ini is restored before every run, so each run starts from the
        ' same file.
        File.Copy(Path.Combine(Suite.Root, "data", "N_Entry.ini"), Ini, True)
        Suite.Run("SELBELIA79")
        ' Every run must finish without writing Err.log.
        Assert.False(File.Exists(Path.Combine(Suite.Out, "Err.log")))
        Return File.ReadAllText(Ini)
    End Function

    <Fact>
    Public Sub CreatesN9009AndItsIndexThenSetsDisp1811()
        Suite.FreshDb("N_EntryDB")
        Assert.Contains("[Function Disp]" & vbCrLf & "Disp_1811=1" & vbCrLf, Run())
        ' "sql IS NOT NULL" leaves out indexes SQLite creates on its own, so only explicitly
        ' created indexes are listed.
        Assert.Equal({"N9009_TRANSKBN"}, Suite.Query("N_EntryDB", "SELECT name FROM sqlite_master WHERE type = 'index' AND tbl_name = 'N9009_CMFUTANTBL' AND sql IS NOT NULL;"))
        Assert.Contains("N9009_MEDIAKBN", Suite.Query("N_EntryDB", "SELECT sql FROM sqlite_master WHERE name = 'N9009_CMFUTANTBL';")(0))
    End Sub

    <Fact>
    Public Sub WithTheTableThereOnlySetsDisp1811()
        Suite.FreshDb("N_EntryDB")
        Run()
        ' A row is inserted after the first run. Still finding exactly one row after the second
        ' run shows the table was not dropped or recreated.
        Suite.Query("N_EntryDB", "INSERT INTO N9009_CMFUTANTBL VALUES ('1', '2020-01-01 00:00:00', '0001', 'a', 'b', 'c', 'd', 'e', 'f', 'g', 1, 1, '0', NULL, NULL, NULL, 'u', '2020-01-01 00:00:00', '2020-01-01 00:00:00', NULL);")
        Assert.Contains("[Function Disp]" & vbCrLf & "Disp_1811=1" & vbCrLf, Run())
        Assert.Equal({"1"}, Suite.Query("N_EntryDB", "SELECT COUNT(*) FROM N9009_CMFUTANTBL;"))
    End Sub

End Class
