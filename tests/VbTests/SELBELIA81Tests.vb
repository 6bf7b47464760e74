''' <summary>
''' SELBELIA81 (020): N1030_DATASBTTBL に B7G-B7L / E7G-E7L の 10 行 (有る行は同じ値で更新)。
''' </summary>
Public Class SELBELIA81Tests

    <Fact>
    Public Sub WritesItsTenDataKindsAndUpdatesAnExistingOne()
        Suite.FreshDb("N_DensoDB")
        ' A stale E7K row is inserted first.
        Suite.Query("N_DensoDB", "INSERT INTO N1030_DATASBTTBL VALUES ('E7K', '旧', 'x.xls', '1', '1', 9, 'OLD', '2000-01-01 00:00:00', '2000-01-01 00:00:00', '');")
        Suite.Run("SELBELIA81")
        Assert.False(File.Exists(Path.Combine(Suite.Out, "Err.log")))
        ' The pattern '[BE]7[GHJKL]' matches the B and E forms of G, H, J, K and L, ten kinds.
        ' Filtering on user NAA01 means the stale E7K row must also have been rewritten to be
        ' counted.
        Assert.Equal(10, Suite.Query("N_DensoDB", "SELECT * FROM N1030_DATASBTTBL WHERE N1030_DATASBT GLOB '[BE]7[GHJKL]' AND N1030_SYSUSERID = 'NAA01';").Length)
        ' Every column of E7K is replaced, the registration date included.
        Assert.Equal({"E7K|請求時効該当確認リスト情報||0|0|0|NAA01|2016-04-11 00:00:00|2016-04-11 00:00:00|平成28年4月市町村審査資料CSV化対応"},
                     Suite.Query("N_DensoDB", "SELECT * FROM N1030_DATASBTTBL WHERE N1030_DATASBT = 'E7K';"))
    End Sub

    <Fact>
    Public Sub WithoutTheDsnWritesItsLog()
        Dim rc As Integer
        ' This part's message uses half-width "ODBC" and "DSN", unlike the full-width forms in the
        ' other parts.
        Assert.Contains("異常終了：ODBCのDSN情報が取得できません。", SetupBatch.RunWithoutDsn("SELBELIA81", "Err.log", rc, Suite.Sjis))
    End Sub

End Class
