''' <summary>
''' テストの起動役: out/FormHost.exe として起動され (Application.StartupPath と My.Application.Info.DirectoryPath が
''' out/ になる、画面のプログラムと同じ形のプロセス)、環境変数 FORMHOST の "型名.メソッド名" を VbTests.dll (FORMHOST_ASM があればそのアセンブリ) から呼び、
''' 戻り値を FORMHOST_OUT のファイルに書く。コマンドライン引数はそのまま画面の Command() に見える。
''' </summary>
Module FormHost

    Sub Main()
        Dim strCall As String = Environment.GetEnvironmentVariable("FORMHOST")
        Dim i As Integer = strCall.LastIndexOf("."c)
        Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(Environment.GetEnvironmentVariable("FORMHOST_ASM"), "VbTests.dll")))
        Dim result As Object = asm.GetType(strCall.Substring(0, i)).GetMethod(strCall.Substring(i + 1)).Invoke(Nothing, Nothing)
        IO.File.WriteAllText(Environment.GetEnvironmentVariable("FORMHOST_OUT"), CStr(result))
    End Sub

End Module
