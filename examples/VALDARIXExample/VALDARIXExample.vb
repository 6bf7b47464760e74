' 例: ./run.sh VALDARIXExample インタフェースCSV 印刷モード(0 印刷、1 プレビュー) [プリンタ名]
' NAC41 と同じ呼び出しで明細書を印刷し、戻り値と FileS/Work の中間ファイル、スプールの場所を表示する。
Module VALDARIXExample

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: VALDARIXExample CSV PRINTMODE [PRINTER]")
            Return 2
        End If
        Dim nac01 As New VALDARIX.VALDARIX_CLASS
        ' CInt throws for a non-numeric print mode before PrintCsv is called; without a third
        ' argument the printer name is an empty string.
        Dim intRet As Integer = nac01.PrintCsv(args(0), CInt(args(1)), If(args.Length > 2, args(2), ""))
        Console.WriteLine("PrintCsv: " & intRet)
        ' These paths are only printed, not checked, and are based on the executable's folder
        ' rather than the current directory.
        Console.WriteLine("CSV: " & System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FileS/Work/VALDARIX_C.csv"))
        Console.WriteLine("XML: " & System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FileS/Work/VALDARIX_X.xml"))
        Console.WriteLine("Spool: " & System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Spool"))
        Return If(intRet = 0, 0, 1)
    End Function

End Module
