Imports System.IO
Imports System.Text

''' <summary>
''' 圧縮ファイル変換ツールのトレースログ: プログラムと同じフォルダの NAA99.log に 1 行ずつ追記する (システムのコードページ)。
''' </summary>
Module NAAP99

    Private Const TRACE_LOGNM As String = "NAA99.log"

    ''' <summary>
    ''' 日時、レベル (INFO / ERROR)、メソッド名、メッセージを 1 行に書く。例外があれば Code と Reason を続ける。
    ''' </summary>
    Public Sub WriteTraceLog(ByVal strLevel As String, ByVal strMethod As String, ByVal strMessage As String, ByVal ex As Exception)
        Dim strLine As String = Format(Now, "yyyy/MM/dd HH:mm:ss") & " [" & strLevel & "] " & strMethod & " " & strMessage
        If ex IsNot Nothing Then
            strLine &= " Code=0x" & ex.HResult.ToString("x") & " Reason=" & ex.Message
        End If
        Using logStream As New StreamWriter(Application.StartupPath & "\" & TRACE_LOGNM, True, Encoding.Default)
            logStream.WriteLine(strLine)
        End Using
    End Sub

End Module
