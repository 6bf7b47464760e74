''' <summary>
''' SELBELIA91 (011): N1030_DATASBTTBL の行 522 (事業所訂正連絡票情報)。
''' </summary>
Public Class SELBELIA91Tests

    ''' <summary>
    ''' In SQLite, || with NULL yields NULL, so the expected line can only be returned when every
    ''' column is non-NULL; the empty template is therefore an empty string.
    ''' </summary>
    Private Const Sql As String = "SELECT N1030_DATASBT || '|' || N1030_DATASBTNM || '|' || N1030_EXCELTEMP || '|' || N1030_PRINTUSEKBN || '|' || N1030_CONVUSEKBN || '|' || N1030_RECSIZE || '|' || " &
        "N1030_SYSUSERID || '|' || N1030_SYSREGDATE || '|' || N1030_SYSUPDDATE || '|' || N1030_DUMMY FROM N1030_DATASBTTBL;"

    ''' <summary>
    ''' Sql has no WHERE, so after the run the table must hold this one row and nothing else.
    ''' </summary>
    Private Shared ReadOnly Rows As String() = {"522|事業所訂正連絡票情報||0|0|0|NAA01|2017-03-27 00:00:00|2017-03-27 00:00:00|事業所訂正連絡票の機能拡充"}

    <Fact>
    Public Sub WritesRow522()
        Assert.Equal(Rows, SetupBatch.Run("SELBELIA91", "N_DensoDB", "SELBELIA91.log", Sql))
    End Sub

    <Fact>
    Public Sub SecondRunUpdatesTheSameRow()
        ' SpoilN1030 changes the table between the two runs, and the second run must write this
        ' same row again.
        Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA91", "N_DensoDB", "SELBELIA91.log", SetupBatch.SpoilN1030, Sql))
    End Sub

    <Fact>
    Public Sub MissingDsnWritesTheLog()
        Dim rc As Integer
        ' IM002 is the ODBC driver manager state for a data source name that cannot be found.
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA91", "SELBELIA91.log", rc))
    End Sub

End Class
