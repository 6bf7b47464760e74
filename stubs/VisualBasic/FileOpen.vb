' Microsoft.VisualBasic の FileOpen のスタンドイン (Mono 用)。FileOpen を呼ぶ VB の各プロジェクトに組み込む。
' Mono の Microsoft.VisualBasic は Input / Output / Append のファイルをロケールに関係なく UTF-8 で読み書きする。
' Windows と同じくシステムのコードページ (Encoding.Default: LANG=ja_JP.SJIS では Shift_JIS) で読み書きするように、
' ランタイムの FileOpen で開いたチャネル (ランタイム内部の VB6File) のリーダー/ライターを差し替える。
' Binary / Random はそのまま。LineInput、Input、PrintLine、EOF、FileClose などはランタイムのもの。
Imports System.Reflection

Module FileOpenStandIn

    Public Sub FileOpen(ByVal FileNumber As Integer, ByVal FileName As String, ByVal Mode As OpenMode,
                        Optional ByVal Access As OpenAccess = OpenAccess.Default,
                        Optional ByVal Share As OpenShare = OpenShare.Default,
                        Optional ByVal RecordLength As Integer = -1)

        Microsoft.VisualBasic.FileSystem.FileOpen(FileNumber, FileName, Mode, Access, Share, RecordLength)
        ' Binary and Random channels keep the runtime's own handling; only the three text modes
        ' are changed below, after the runtime has opened the channel with all the given
        ' arguments.
        If Mode <> OpenMode.Input And Mode <> OpenMode.Output And Mode <> OpenMode.Append Then Exit Sub

        Const F As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim objProject As Object = GetType(Microsoft.VisualBasic.CompilerServices.ProjectData).GetMethod("GetProjectData", F).Invoke(Nothing, Nothing)
        Dim objAssembly As Object = objProject.GetType().GetMethod("GetAssemblyData", F).Invoke(objProject, New Object() {Assembly.GetExecutingAssembly()})
        Dim objFile As Object = objAssembly.GetType().GetMethod("GetChannelObj", F).Invoke(objAssembly, New Object() {FileNumber})
        Dim typFile As Type = objFile.GetType()
        Dim stmFile As System.IO.FileStream = typFile.GetField("m_file", F).GetValue(objFile)

        typFile.GetField("m_Encoding", F).SetValue(objFile, System.Text.Encoding.Default)
        If Mode = OpenMode.Input Then
            ' Passing False turns off byte-order-mark detection, so even a file with a UTF-8 mark
            ' is read in the system code page.
            typFile.GetField("m_sr", F).SetValue(objFile, New System.IO.StreamReader(stmFile, System.Text.Encoding.Default, False, 128))
        Else
            Dim objWriter As New System.IO.StreamWriter(stmFile, System.Text.Encoding.Default)
            ' AutoFlush sends each write straight to the FileStream, so this replacement writer
            ' never holds buffered text when the channel is closed; CRLF matches Windows line
            ' ends.
            objWriter.AutoFlush = True
            objWriter.NewLine = vbCrLf
            typFile.GetField("m_sw", F).SetValue(objFile, objWriter)
        End If

    End Sub

End Module
