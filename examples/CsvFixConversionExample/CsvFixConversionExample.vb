' 例: ./run.sh CsvFixConversionExample 1 固定長ファイル 出力.csv 定義フォルダ\ [最大レコード長]
'     ./run.sh CsvFixConversionExample 2 入力.csv 固定長ファイル 定義フォルダ\ [最大レコード長]
' ホストプログラムと同じく CsvFixConverter を作って CsvFix_Conv を呼び (1: 固定長→ＣＳＶ、2: ＣＳＶ→固定長)、
' 戻り値と Conv_Msg、Conv_Code を表示する。定義フォルダは区切りで終える (rechd.def、recdt.def、reced.def、<識別子><種別>.def)。
Module CsvFixConversionExample

    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: CsvFixConversionExample 1|2 INFILE OUTFILE DEFFOLDER [MAXREC]")
            Return 2
        End If
        Dim objConv As Object = CreateObject("NDLC030_NET.NDLC030")
        Dim intRet As Integer = objConv.CsvFix_Conv(args(0), args(1), args(2), args(3), If(args.Length > 4, CInt(args(4)), 0))
        Console.WriteLine("CsvFix_Conv: {0} Conv_Msg=[{1}] Conv_Code=[{2}]", intRet, objConv.Conv_Msg, objConv.Conv_Code)
        Return If(intRet = 0, 0, 1)
    End Function

End Module
