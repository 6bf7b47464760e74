' 例: ./run.sh ENCS01Example 元ファイル 暗号ファイルのフォルダ 復号ファイルのフォルダ 送信元 送信先
' ホストプログラムと同じく ENCS01_COM を作り、元ファイルを送信元・送信先の鍵 (out/ENCS01.ini) で暗号化し、
' できたファイルを送信元 (Specific) の鍵で復号して、それぞれの戻り値 (ファイル,コード,メッセージ,作業フォルダ) を表示する。
Module ENCS01Example

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 5 Then
            Console.WriteLine("usage: ENCS01Example FILE ENCDIR DECDIR TRANSMITTER RECIPIENT")
            Return 2
        End If
        Dim com As New ENCS01.ENCS01_COM
        Dim strEnc As String = com.Encryotion(args(0), args(1), args(1), args(3), args(4))
        Console.WriteLine("Encryotion: {0}", strEnc)
        Dim strDec As String = com.Decryption(strEnc.Split(","c)(0), args(2), args(2), args(3))
        Console.WriteLine("Decryption: {0}", strDec)
        Return If(strDec.Split(","c)(1) = "0", 0, 1)
    End Function

End Module
