' 例: ./run.sh SELTETIA10Example out\FileS\Work\送付ファイル out\FileS\Work\エラーリスト
' ホストプログラムと同じく CheckSendFile を作り、送付ファイルを (ホストと同じくフルパスで。相対パスは現在のフォルダを前に付ける) <app>\ErrChkS.mdb の定義でチェックして
' (<app> はエラーリストのパスの \FileS\Work\ の前、ログは <app>\System\Log)、戻り値とテンプレート名を表示する。
Module SELTETIA10Example

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("usage: SELTETIA10Example CHKFILE ERRLISTFILE")
            Return 2
        End If
        Dim strTemplate As String = ""
        Dim intRet As Integer = New SELTETIA10.CheckSendFile().ExecCheckSendFile(IO.Path.Combine(Environment.CurrentDirectory, args(0)), IO.Path.Combine(Environment.CurrentDirectory, args(1)), strTemplate)
        Console.WriteLine("ExecCheckSendFile: {0} template=[{1}]", intRet, strTemplate)
        Return If(intRet = -1, 1, 0)
    End Function

End Module
