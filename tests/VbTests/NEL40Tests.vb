''' <summary>
''' NEL40 (021): E72/E73 請求書。NAC41 と同じく NEL40_CLASS.PrintCsv にデータファイルを渡し、スプールされた印刷用中間CSVを読む。
''' </summary>
Public Class NEL40Tests

    ''' <summary>
    ''' E72 and E73 get the same records and differ only in the H1 title, trailing space included.
    ''' Result code 3 prints as 返戻. Only kind-3 detail records produce D1 lines, the kind-1 record
    ''' produces none, and item code 01 prints with a blank name.
    ''' </summary>
    <Theory>
    <InlineData("E72", "一次審査済介護給付費・訓練等給付費等請求書情報 ")>
    <InlineData("E73", "一次審査済特例介護給付費・特例訓練等給付費請求書情報 ")>
    Public Sub ClaimsGiveTheirTitleHeadsAndKindThreeDetails(ByVal dataSbt As String, ByVal title As String)
        Dim lines As String() = Nothing
        ' The basic record follows the same 17-filler layout as NEL30Tests.Kihon, so the date and
        ' result sit at the same fields.
        Assert.Equal(0, NEL20Tests.Print("NEL40", dataSbt, {dataSbt & "1,01,202404,1310100001,131016,0000000001" & New String("x"c, 17).Replace("x", ",x") & ",20240510,3",
                                                            dataSbt & "1,02,202404,0,0,3,24,3,,100000,90000",
                                                            dataSbt & "1,02,202404,0,0,3,01,1,,5000,4000",
                                                            dataSbt & "1,02,202404,0,0,1,24,1,,5000,4000"}, lines))
        Assert.Equal({"H1," & title & "," & NEL20Tests.Today & ",",
                      "H2,1310100001,202404,131016,0000000001,20240510,返戻",
                      "D1,24,生活介護,3,100000,90000",
                      "D1,01,,1,5000,4000"}, lines)
    End Sub

End Class
