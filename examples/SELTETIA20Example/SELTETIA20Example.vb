' 例: ./run.sh SELTETIA20Example out\MyNumber\送付ファイル out\MyNumber\エラーリスト ユーザーＩＤ データ種別
' ホストプログラムと同じく CheckSendFile を作り、個人番号の送付ファイルを (ホストと同じくフルパスで。相対パスは現在のフォルダを前に付ける) <app>\ErrChkS.mdb の定義でチェックして
' (<app> はエラーリストのパスの \MyNumber\ の前、ログは <app>\System\Log)、戻り値とテンプレート名を表示する。
Module SELTETIA20Example

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 4 Then
            Console.WriteLine("usage: SELTETIA20Example CHKFILE ERRLISTFILE USERID DATASBT")
            Return 2
        End If
        Dim strTemplate As String = ""
        Dim intRet As Integer = New SELTETIA20.CheckSendFile().CheckSendFileStart(IO.Path.Combine(Environment.CurrentDirectory, args(0)), IO.Path.Combine(Environment.CurrentDirectory, args(1)), strTemplate, args(2), args(3))
        Console.WriteLine("CheckSendFileStart: {0} template=[{1}]", intRet, strTemplate)
        Return If(intRet = -1, 1, 0)
    End Function

End Module
