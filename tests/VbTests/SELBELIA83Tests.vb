''' <summary>
''' SELBELIA83 (030): N2030_PRTDATASBTTBL が無ければ、表・27 行・ビュー Q_N0010_DENSOTBLPRT を一つのトランザクションで作る。
''' </summary>
Public Class SELBELIA83Tests

    Private Shared ReadOnly ErrLog As String = Path.Combine(Suite.Out, "Err.log")

    <Fact>
    Public Sub CreatesThePrintTableItsRowsAndTheView()
        Suite.FreshDb("N_DensoDB")
        Suite.Run("SELBELIA83")
        Assert.False(File.Exists(ErrLog))
        ' MIN E01 and MAX EPB show that all 27 inserted kinds begin with "E".
        Assert.Equal({"27|E01|EPB"}, Suite.Query("N_DensoDB", "SELECT COUNT(*), MIN(N2030_DATASBT), MAX(N2030_DATASBT) FROM N2030_PRTDATASBTTBL;"))
        ' ビューは帳票種別マスタに有る種別ではその名称を、無い種別では N1030 の名称を返す
        Suite.Query("N_DensoDB", "INSERT INTO N1030_DATASBTTBL (N1030_DATASBT, N1030_DATASBTNM) VALUES ('E01', 'データ種別E01');INSERT INTO N1030_DATASBTTBL (N1030_DATASBT, N1030_DATASBTNM) VALUES ('B7G', 'データ種別B7G');" &
                                 "INSERT INTO N1090_ANSERTBL VALUES ('1', '正常');" &
                                 "INSERT INTO N0010_DENSOTBL (N0010_OWNNO, N0010_KAKUNO, N0010_SEIRNO, N0010_ANSERKBN, N0010_DATASBT) VALUES ('1', '1', '1', '1', 'E01');" &
                                 "INSERT INTO N0010_DENSOTBL (N0010_OWNNO, N0010_KAKUNO, N0010_SEIRNO, N0010_ANSERKBN, N0010_DATASBT) VALUES ('1', '1', '2', '9', 'B7G');")
        ' Row 1 has kind E01, which the print table holds, so the view shows the print table's
        ' name. Row 2 has answer code 9, which has no N1090 row, so its answer text is blank but
        ' the row is still returned. Its kind B7G is not in the print table, so the N1030 name is
        ' used.
        Assert.Equal({"1|正常|E01|未登録エラーリスト（受給者異動連絡票）", "2||B7G|データ種別B7G"},
                     Suite.Query("N_DensoDB", "SELECT N0010_SEIRNO, N1090_ANSERINF, N0010_DATASBT, N1030_DATASBTNM FROM Q_N0010_DENSOTBLPRT ORDER BY 1;"))
    End Sub

    <Fact>
    Public Sub WithThePrintTableThereChangesNothing()
        Suite.FreshDb("N_DensoDB")
        ' The print table already exists with one stale row. The run must leave that row as it is
        ' and must not create the view.
        Suite.Query("N_DensoDB", "CREATE TABLE N2030_PRTDATASBTTBL (N2030_DATASBT VARCHAR(3), N2030_DATASBTNM VARCHAR(60));INSERT INTO N2030_PRTDATASBTTBL VALUES ('E01', '旧');")
        Suite.Run("SELBELIA83")
        Assert.False(File.Exists(ErrLog))
        Assert.Equal({"E01|旧"}, Suite.Query("N_DensoDB", "SELECT * FROM N2030_PRTDATASBTTBL;"))
        Assert.Empty(Suite.Query("N_DensoDB", "SELECT name FROM sqlite_master WHERE name = 'Q_N0010_DENSOTBLPRT';"))
    End Sub

    <Fact>
    Public Sub AFailingViewRollsBackTheTableAndLeavesTheLog()
        Suite.FreshDb("N_DensoDB")
        ' A view with the same name already exists, so creating it fails. The table being absent
        ' afterwards shows it was created inside the same rolled-back transaction.
        Suite.Query("N_DensoDB", "CREATE VIEW Q_N0010_DENSOTBLPRT AS SELECT 1;")
        Suite.Run("SELBELIA83")
        Assert.True(File.Exists(ErrLog))
        Assert.Empty(Suite.Query("N_DensoDB", "SELECT name FROM sqlite_master WHERE name = 'N2030_PRTDATASBTTBL';"))
    End Sub

    <Fact>
    Public Sub WithoutTheDsnWritesItsLog()
        Dim rc As Integer
        Assert.Contains("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。", SetupBatch.RunWithoutDsn("SELBELIA83", "Err.log", rc, Suite.Sjis))
    End Sub

End Class
