''' <summary>
''' NEL30 (029): B72 請求書。NAC41 と同じく NEL30_CLASS.PrintCsv にデータファイルを渡し、スプールされた印刷用中間CSVを読む。
''' </summary>
Public Class NEL30Tests

    ''' <summary>基本情報レコード "01" (27 項目、25: 日付、26: 審査結果)</summary>
    Private Shared Function Kihon(ByVal jyukyusya As String, ByVal kekka As String) As String
        ' Seventeen "x" characters, each replaced by ",x", become filler fields. Print then
        ' prepends "2" and a sequence number, so the date lands at field 25 and the result at
        ' field 26, 27 fields in all.
        Return "B721,01,202404,1310100001,131016," & jyukyusya & New String("x"c, 17).Replace("x", ",x") & ",20240510," & kekka
    End Function

    ''' <summary>
    ''' Each "01" record opens an H2 line. Each "02" record of kind 1, 2 or 3 becomes D1, D2 or D3,
    ''' and kind 9 yields no line. In D2 and D3 the fields given as 99 come out blank, while D1
    ''' keeps its values.
    ''' </summary>
    <Fact>
    Public Sub B72GivesEachClaimItsHeadAndDetailKinds()
        Dim lines As String() = Nothing
        Assert.Equal(0, NEL20Tests.Print("NEL30", "B72", {Kihon("0000000001", "1"),
                                                          "B721,02,202404,0,0,1,24,3,1000,100000,90000,500,300,200",
                                                          "B721,02,202404,0,0,2,24,2,99,20000,18000,99,99,99",
                                                          "B721,02,202404,0,0,3,99,1,99,5000,4000,99,99,99",
                                                          "B721,02,202404,0,0,9,24,1,99,5000,4000,99,99,99",
                                                          Kihon("0000000002", "2")}, lines))
        Assert.Equal({"H1," & NEL20Tests.Today & ",",
                      "H2,1310100001,202404,131016,0000000001,20240510,正常",
                      "D1,24,生活介護,3,1000,100000,90000,500,300,200",
                      "D2,24,生活介護,2,,20000,18000,,,",
                      "D3,99,サービス種類：99,1,,5000,4000,,,",
                      "H2,1310100001,202404,131016,0000000002,20240510,警告"}, lines)
    End Sub

    <Fact>
    Public Sub StatusCodesBecomeTheirLabels()
        Dim lines As String() = Nothing
        ' Only basic records are sent. H2 field 6 maps 1, 2, 3 and 6 to their labels, and code 9,
        ' which has no label, passes through unchanged.
        Assert.Equal(0, NEL20Tests.Print("NEL30", "B72", {Kihon("1", "1"), Kihon("2", "2"), Kihon("3", "3"), Kihon("6", "6"), Kihon("9", "9")}, lines))
        Assert.Equal({"正常", "警告", "返戻", "警告（重度）", "9"},
                     Array.ConvertAll(Array.FindAll(lines, Function(l) l.StartsWith("H2,")), Function(l) l.Split(","c)(6)))
    End Sub

End Class
