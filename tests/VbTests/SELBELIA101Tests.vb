''' <summary>
''' SELBELIA101 (028): N1030_DATASBTTBL の 34 種別。InsUpd は全列を、InsUpd2 は名称・更新日・DUMMY だけを書く (有る行は更新)。
''' </summary>
Public Class SELBELIA101Tests

    <Fact>
    Public Sub WritesItsDataKindsThroughBothRoutines()
        Suite.FreshDb("N_DensoDB")
        ' Two stale rows are inserted first, to show how each writing routine treats an existing
        ' row.
        Suite.Query("N_DensoDB", "INSERT INTO N1030_DATASBTTBL VALUES ('E13', '旧', 'x.xls', '1', '1', 9, 'OLD', '2000-01-01 00:00:00', '2000-01-01 00:00:00', '');" &
                                 "INSERT INTO N1030_DATASBTTBL VALUES ('B71', '旧', 'x.xls', '1', '1', 9, 'OLD', '2000-01-01 00:00:00', '2000-01-01 00:00:00', '');")
        Suite.Run("SELBELIA101")
        Assert.False(File.Exists(Path.Combine(Suite.Out, "SELBELIA101.log")))
        ' Every one of the 34 data kinds carries this DUMMY text after the run.
        Assert.Equal(34, Suite.Query("N_DensoDB", "SELECT * FROM N1030_DATASBTTBL WHERE N1030_DUMMY = '障害者総合支援の審査基準の見直し対応';").Length)
        ' B71 keeps its old template, flags, size, user and registration date and gets only a new
        ' name and update date, which is the InsUpd2 path. E13's old row is overwritten in every
        ' column, which is the InsUpd path. E75 is new but has only a name, print use 2 and update
        ' date. B7M is a complete new row.
        Assert.Equal({"B71|一次審査結果票情報|x.xls|1|1|9|OLD|2000-01-01 00:00:00|2018-03-31 00:00:00",
                      "B7M|審査対象明細表||2|0|0|NAA01|2018-03-31 00:00:00|2018-03-31 00:00:00",
                      "E13|受給者異動連絡票情報（モニタリング情報）||0|0|0|NAA01|2018-03-31 00:00:00|2018-03-31 00:00:00",
                      "E75|一次審査済明細書等情報||2|||||2018-03-31 00:00:00"},
                     Suite.Query("N_DensoDB", "SELECT N1030_DATASBT, N1030_DATASBTNM, N1030_EXCELTEMP, N1030_PRINTUSEKBN, N1030_CONVUSEKBN, N1030_RECSIZE, N1030_SYSUSERID, N1030_SYSREGDATE, N1030_SYSUPDDATE " &
                                              "FROM N1030_DATASBTTBL WHERE N1030_DATASBT IN ('B71', 'B7M', 'E13', 'E75') ORDER BY 1;"))
    End Sub

    <Fact>
    Public Sub WithoutTheDsnWritesItsLog()
        Dim rc As Integer
        ' RunWithoutDsn returns the log text; this part writes "ODBC" and "DSN" in full-width
        ' letters.
        Assert.Contains("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。", SetupBatch.RunWithoutDsn("SELBELIA101", "SELBELIA101.log", rc, Suite.Sjis))
    End Sub

End Class
