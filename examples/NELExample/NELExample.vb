''' <summary>
''' NEL20 / NEL30 / NEL40 の呼び出し例: NAC41 と同じく PrintCsv にデータファイル、印刷モード（0:印刷 1:プレビュー）、
''' プリンタ名を渡し、戻り値（0:正常 -1:異常）を表示する。
''' ./run.sh NELExample NEL20|NEL30|NEL40 CSVファイル [印刷モード] [プリンタ名]
''' </summary>
Module NELExample

    Function Main(ByVal args() As String) As Integer
        Dim intPrintMode As Integer = If(args.Length > 2, CInt(args(2)), 0)
        Dim strPrinterName As String = If(args.Length > 3, args(3), "")
        Dim intRet As Integer = -1

        Select Case args(0)
            Case "NEL20"
                intRet = New NEL20.NEL20_CLASS().PrintCsv(args(1), intPrintMode, strPrinterName)
            Case "NEL30"
                intRet = New NEL30.NEL30_CLASS().PrintCsv(args(1), intPrintMode, strPrinterName)
            Case "NEL40"
                intRet = New NEL40.NEL40_CLASS().PrintCsv(args(1), intPrintMode, strPrinterName)
        End Select
        Console.WriteLine(args(0) & ".PrintCsv = " & intRet)
        Return If(intRet = 0, 0, 1)
    End Function

End Module
