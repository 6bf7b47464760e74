' Converts every .lzh archive found below System\MailData in the program's startup folder into a
' .zip beside it, newest file first. Each archive is extracted with the unlha32 DLL into a work
' folder named after it, zipped with Ionic.Zip using Shift_JIS entry names, and then the work
' folder and the .lzh are deleted. Archives under S_Mail whose third path segment is Files are
' only renamed to _lzh. NAA99_Convert runs on the UI thread from the Start button; the pause
' button only sets g_StopClick, which the loop reads after Application.DoEvents, saving its
' position in FileListIndex so the next Start resumes there without scanning again. Per-file
' failures are logged and counted, and a summary is shown once the list is finished.
Imports System.IO
Imports System.Runtime.InteropServices

Imports Ionic.Zip

Public Class NAAG99
    ''' <summary>
    ''' Every handler sets these three fields when it starts. StopBtn_Click can run inside
    ''' NAA99_Convert's DoEvents, so later log lines from the loop carry the name of whichever
    ''' handler set them last.
    ''' </summary>
    Private cls As String
    Private mth As String
    Private methodName As String

    Private AppPath As String = Application.StartupPath
    ''' <summary>
    ''' Becomes True after the first scan, so a resumed run keeps the same FileList and its order.
    ''' </summary>
    Private GetFileList As Boolean = False
    ''' <summary>
    ''' Set by StopBtn_Click and read once per loop iteration. StartBtn_Click clears it, and so does
    ''' the pause exit of NAA99_Convert.
    ''' </summary>
    Private g_StopClick As Boolean = False
    Private FileList As IO.FileInfo()
    ''' <summary>
    ''' Index of the first file not yet handled when the user paused. It is 0 before any pause.
    ''' </summary>
    Private FileListIndex As Integer = 0

    ''' <summary>
    ''' Kept as a field rather than a local so the outer catch in NAA99_Convert can log the archive
    ''' being handled.
    ''' </summary>
    Private strLzhFile As String = ""

    ''' <summary>
    ''' Last result from Unlha. ReturnCode and ErrString both read it.
    ''' </summary>
    Private mlngReturnCode As Integer = 0

    ''' <summary>
    ''' These counters are never reset, so the final summary covers all resumed passes together.
    ''' </summary>
    Private intProcessCount As Integer = 0
    Private intErrorCount As Integer = 0
    Private blnErrFlg As Boolean = False


#Region "unlha32関数宣言"
    ' 解凍する
    <DllImport("unlha32", EntryPoint:="Unlha")>
    Private Shared Function Unlha(ByVal hwnd As Integer, ByVal szCmdLine As String, ByVal szOutput As String, ByVal dwSize As Integer) As Integer
    End Function

    ' カーソルをセットする
    <DllImport("unlha32", EntryPoint:="UnlhaSetCursorMode")>
    Private Shared Function UnlhaSetCursorMode(ByVal CursorMode As Integer) As Integer
    End Function

#End Region

#Region "user32関数宣言"
    Declare Sub DisableProcessWindowsGhosting Lib "user32" ()
#End Region


    ' エラーコード取得
    Private ReadOnly Property ErrString() As String
        Get
            ' Maps the last Unlha result to a message. Zero gives an empty string. An unlisted
            ' code falls to Case Else and is shown in hex, so &H8021 yields the unknown-error text
            ' followed by "&H8021".
            Select Case ReturnCode
                Case &H8005 'ディスクのヴォリュームに空きがない
                    ErrString = "展開する為のﾃﾞｨｽｸの空きが足りません。"
                Case &H8006 'リードオンリーのファイル
                    ErrString = "展開先のﾌｧｲﾙはﾘｰﾄﾞｵﾝﾘｰです。"
                Case &H8007 'ユーザーによって展開が拒否された
                    ErrString = "ﾕｰｻﾞｰによって展開をｽｷｯﾌﾟされました。"
                Case &H8008 '検知されたファイルタイプがサポートされていない
                    ErrString = "格納ﾌｧｲﾙの種類がMS-DOSで扱える形式(BINARY 及び TEXT)以外です。"
                Case &H8009 '圧縮モードが合わない
                    ErrString = "UnLHA32.DLLで扱えない格納ﾓｰﾄﾞで格納されています。"
                Case &H800A '圧縮ファイルにパスワードが設定されている
                    ErrString = "格納ﾌｧｲﾙにﾊﾟｽﾜｰﾄﾞがかかっています。"
                Case &H800B '圧縮ファイルのバージョンが合わない
                    ErrString = "格納ﾌｧｲﾙがUnLHA32.DLLが対応していないﾊﾞｰｼﾞｮﾝの形式です。"
                Case &H800C '圧縮ファイルでCRCエラーが発生した
                    ErrString = "格納ﾌｧｲﾙのﾁｪｯｸｻﾑが合っていません。"
                Case &H800D '展開先ファイルオープンできない
                    ErrString = "展開時にﾌｧｲﾙを開けませんでした。"
                Case &H800E 'より新しいファイルが既に存在する
                    ErrString = "より新しいﾌｧｲﾙが展開先に存在しています。"
                Case &H800F '前提となるファイルが存在しない
                    ErrString = "ﾌｧｲﾙは解凍先に存在していません。"
                Case &H8010 '既にファイルが存在する
                    ErrString = "ﾌｧｲﾙが展開先に既に存在しています。"
                Case &H8011 '書庫中のファイルの数が限界を超えている
                    ErrString = "格納ﾌｧｲﾙ数が限界を超えている。処理は正常に行われているが、限界を超えた部分については情報は得られない。"
                Case &H8012 'ディレクトリが作成できない
                    ErrString = "ﾃﾞｨﾚｸﾄﾘが作成できません。"
                Case &H8013 '書き込みエラー
                    ErrString = "展開中に書き込みｴﾗｰが生じました。"
                Case &H8014 '内部エラー
                    ErrString = "Lzhﾌｧｲﾙのﾊﾌﾏﾝｺｰﾄﾞが壊れています。"
                Case &H8015 '内部エラー
                    ErrString = "Lzhﾌｧｲﾙのｺﾒﾝﾄﾍｯﾀﾞが壊れています。"
                Case &H8016 '内部エラー
                    ErrString = "Lzhﾌｧｲﾙのﾍｯﾀﾞのﾁｪｯｸｻﾑが合っていません。"
                Case &H8017 '内部エラー
                    ErrString = "Lzhﾌｧｲﾙのﾍｯﾀﾞが壊れています。"
                Case &H8018 'ファイルが開かない
                    ErrString = "Lzhﾌｧｲﾙを開く事が出来ません。"
                Case &H8019 'ファイル名が与えられていない
                    ErrString = "Lzhﾌｧｲﾙ名の指定がされていません。"
                Case &H801A 'ファイル読み込みエラー
                    ErrString = "Lzhﾌｧｲﾙの読み込み時に読み込みｴﾗｰが出ました。"
                Case &H801B '書庫ファイルではない
                    ErrString = "指定されたﾌｧｲﾙはLzhﾌｧｲﾙではありません。"
                Case &H801C 'コマンドライン異常、不正または必須パラメータが足りない
                    ErrString = "ｺﾏﾝﾄﾞ指定が間違っています。"
                Case &H801D 'ローカルメモリのメモリ不足で処理が中断された
                    ErrString = "作業用のためのﾋｰﾌﾟﾒﾓﾘが不足しています。"
                Case &H801E 'グローバルメモリの割り当てに失敗した
                    ErrString = "ｸﾞﾛｰﾊﾞﾙﾒﾓﾘが不足しています。"
                Case &H801F '既に別のタスクからDLLが呼ばれている
                    ErrString = "既に別のﾌﾟﾛｾｽからUnLHA32.DLLが呼ばれています。"
                Case &H8020 'キャンセルされた
                    ErrString = "ﾕｰｻﾞｰによって解凍を中断されました。"
                Case &H8025 '作業ファイルのオープンに失敗した
                    ErrString = "作業ﾌｧｲﾙがｵｰﾌﾟﾝできません。"
                Case &H8029 '書庫ファイルのオープンに失敗した場合
                    ErrString = "指定された書庫ﾌｧｲﾙがみつかりません。"
                Case 0 '成功
                    ErrString = ""
                Case Else
                    ErrString = "未知のｴﾗｰです。&H" & Hex(mlngReturnCode)
            End Select
        End Get
    End Property

    Private ReadOnly Property ReturnCode() As Integer
        Get
            ReturnCode = mlngReturnCode
        End Get
    End Property

#Region "メインフォーム表示時"
    ''' <summary>
    ''' Sets up the idle screen, with the counters and progress bar hidden until a scan has run, and
    ''' then refuses to run as a second instance.
    ''' </summary>
    Private Sub NAAG99_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            cls = Me.GetType().Name
            mth = System.Reflection.MethodBase.GetCurrentMethod().Name
            methodName = cls & "." & mth
            Call WriteTraceLog("INFO", methodName, "圧縮ファイル変換ツールを開始します。", Nothing)

            '----------------------
            ' Form項目設定
            '----------------------
            LabelStatus1.Text = "送受信ファイルをLzh形式からZip形式に変換します。"
            LabelStatus2.Text = "「開始」ボタンをクリックしてください。"
            StartBtn.Enabled = True
            StopBtn.Enabled = False
            CloseBtn.Enabled = True
            AllFileCount.Visible = False
            AllFileCount_LABEL.Visible = False
            AllFileCount_LABEl2.Visible = False
            ProcessCount.Visible = False
            ProcessCount_LABEL.Visible = False
            ProcessCount_LABEL2.Visible = False
            ProgressShinchoku.Visible = False
            ' A fixed border stops the user resizing the form.
            Me.FormBorderStyle = FormBorderStyle.FixedSingle

            ' 開始ボタンにフォーカスを移す
            StartBtn.Select()

            '----------------------
            ' 二重起動チェック
            '----------------------
            If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Then
                ' GetProcessesByName includes this process itself, so a count above 1 means
                ' another process with the same name is already running.
                MessageBox.Show("圧縮ファイル変換ツールは既に起動されています。" & vbCrLf & "二重起動はできません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Call WriteTraceLog("INFO", methodName, "圧縮ファイル変換ツールは既に起動されています。二重起動はできません。", Nothing)
                Me.Close()
            End If

        Catch ex As Exception
            MessageBox.Show("圧縮ファイル変換ツールでエラーが発生しました。" & vbCrLf & vbCrLf & " Code=0x" & ex.HResult.ToString("x") & vbCrLf & " Reason=" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Call WriteTraceLog("ERROR", methodName, "初期処理に失敗しました。", ex)
            ' An unexpected error during setup disposes the form, which ends the tool.
            Me.Dispose()
        End Try

    End Sub

#End Region

#Region "圧縮ファイル変換処理"

    ''' <summary>
    ''' Runs the whole conversion synchronously. It returns when the list is finished, when the user
    ''' pauses, or when the MailData folder is missing.
    ''' </summary>
    Private Sub NAA99_Convert()

        Dim directoryWork As IO.DirectoryInfo

        Dim LastWriteTimeArray As DateTime()
        Dim strLzhPath As String
        Dim strExtractDir As String
        Dim strZipFilePath As String
        Dim strLzhFilePath As String
        Dim strCommandLine As String
        Dim strOutput As String

        Dim FileSpritData() As String
        Dim FileSpritDataMax As Integer = 8

        Try

            ' While Unlha or Zip saving blocks between DoEvents calls the window stops answering
            ' messages; disabling ghosting keeps Windows from replacing it with a frozen
            ' placeholder.
            Call DisableProcessWindowsGhosting()

            cls = Me.GetType().Name
            mth = System.Reflection.MethodBase.GetCurrentMethod().Name
            methodName = cls & "." & mth

            '----------------------
            ' 対象ディレクトリの設定
            '----------------------
            If GetFileList = False Then
                ' The search runs only on the first call; a resume skips this block.
                LabelStatus1.Text = "Lzh形式のファイルを検索しています。"
                LabelStatus2.Text = "検索後、変換処理を行います。"

                ' The DirectoryInfo constructor does not touch the disk, so creating it before the
                ' existence check is harmless. A missing folder shows an error, closes the form
                ' and returns.
                directoryWork = New IO.DirectoryInfo(AppPath & "\System\MailData")
                If IO.Directory.Exists(AppPath & "\System\MailData") = False Then
                    MessageBox.Show("伝送通信ソフトの送受信フォルダがありません。" & vbCrLf & vbCrLf & " フォルダ：" & AppPath & "\System\MailData", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Call WriteTraceLog("INFO", methodName, "伝送通信ソフトの送受信フォルダがありません。（フォルダ：%s）".Replace("%s", AppPath & "\System\MailData"), Nothing)
                    Me.Close()
                    Exit Sub
                End If

                ' The search is recursive, so archives in every subfolder of MailData are
                ' included.
                FileList = directoryWork.GetFiles("*.lzh", IO.SearchOption.AllDirectories)
                ' The bound given is the upper index, so the array length equals FileList.Length.
                ' Zero files gives an empty array.
                LastWriteTimeArray = New DateTime(FileList.Length - 1) {}
                For i As Integer = 0 To FileList.Length - 1
                    LastWriteTimeArray(i) = FileList(i).LastWriteTime
                Next
                ' Sorts FileList using the dates as keys, ascending. For times 1, 3, 2 the order
                ' becomes 1, 2, 3, and the Reverse below turns it into 3, 2, 1.
                Array.Sort(LastWriteTimeArray, FileList)

                ' リストを逆順：ファイルの更新日時（降順）にする
                Array.Reverse(FileList)

                AllFileCount.Visible = True
                AllFileCount_LABEL.Visible = True
                AllFileCount_LABEl2.Visible = True
                ProcessCount.Visible = True
                ProcessCount_LABEL.Visible = True
                ProcessCount_LABEL2.Visible = True
                ProgressShinchoku.Visible = True

                ' For example 1234 is shown as "1,234" and 0 as "0".
                AllFileCount.Text = Format(FileList.Length, "###,##0")
                ProcessCount.Text = 0

            End If

            GetFileList = True

            LabelStatus1.Text = "送受信ファイルをLzh形式からZip形式に変換しています。"
            LabelStatus2.Text = "一時停止する場合は「一時停止」ボタンをクリックしてください。"
            ProgressShinchoku.Minimum = 0
            ' With Maximum equal to the file count and Value set to ARRAYKEY + 1, handling the
            ' last file fills the bar. With zero files the loop body never runs and the success
            ' summary follows.
            ProgressShinchoku.Maximum = FileList.Length
            ProgressShinchoku.Value = 0

            ' Starts at FileListIndex, so a resumed run picks up at the file that was skipped when
            ' the pause was seen.
            For ARRAYKEY As Integer = FileListIndex To FileList.Length - 1

                ProgressShinchoku.Value = ARRAYKEY + 1
                ' Lets a pending Stop click run before the flag is tested. A pause therefore takes
                ' effect only between files, never in the middle of one.
                Application.DoEvents()

                ' 一時停止ボタンが押下されたとき
                If g_StopClick = True Then
                    LabelStatus1.Text = "一時停止しています。"
                    LabelStatus2.Text = "再開する場合は「再開」ボタンをクリックしてください。"
                    ' The current file has not been touched yet, so it is saved as the resume
                    ' point.
                    FileListIndex = ARRAYKEY
                    Exit For
                End If

                strLzhFile = FileList(ARRAYKEY).FullName
                ' Only the last extension changes: "a.b.lzh" becomes "a.b.zip".
                strZipFilePath = Path.ChangeExtension(strLzhFile, ".zip")
                Try
                    ' A zip left by an earlier run is removed so it can be rebuilt. This happens
                    ' only while the source .lzh still exists.
                    If System.IO.File.Exists(strZipFilePath) And System.IO.File.Exists(strLzhFile) Then
                        System.IO.File.Delete(strZipFilePath)
                    End If
                Catch ex As Exception
                    Call WriteTraceLog("ERROR", methodName, "Zipファイルの削除に失敗しました。%s".Replace("%s", strLzhFile), ex)
                    intErrorCount += 1
                    blnErrFlg = True
                    Continue For
                End Try

                ' The work folder sits beside the archive and is named after it with spaces
                ' removed, so "...\my file.lzh" uses "...\myfile".
                strLzhPath = FileList(ARRAYKEY).DirectoryName & "\" & IO.Path.GetFileNameWithoutExtension(FileList(ARRAYKEY).Name).Replace(" ", "")
                Try
                    ' Removes a work folder left behind, for example by an earlier failed
                    ' extraction, together with everything inside it.
                    If System.IO.Directory.Exists(strLzhPath) And System.IO.File.Exists(strLzhFile) Then
                        System.IO.Directory.Delete(strLzhPath, True)
                    End If
                Catch ex As Exception
                    Call WriteTraceLog("ERROR", methodName, "解凍用作業フォルダの削除に失敗しました。%s".Replace("%s", strLzhFile), ex)
                    intErrorCount += 1
                    blnErrFlg = True
                    Continue For
                End Try

                ' ファイルパスを分解する
                ReDim FileSpritData(FileSpritDataMax - 1)
                ' Split returns a new array, so its length is the number of path segments, not
                ' FileSpritDataMax. Indices count from MailData, wherever the program is installed
                ' and with either separator: "S_Mail\x\Files\y.lzh" gives 0 = "S_Mail" and 2 =
                ' "Files".
                FileSpritData = strLzhFile.Substring(Len(AppPath & "\System\MailData\")).Split("\"c, "/"c)
                ' S_Mailの暗号化ファイルは拡張子をlzhから_lzhに変更する
                If FileSpritData.Length > 2 AndAlso FileSpritData(0) = "S_Mail" AndAlso FileSpritData(2) = "Files" Then
                    ' In this branch the archive is not extracted. It is renamed in place and
                    ' counted as processed; ChangeExtension adds the dot, so "a.lzh" becomes
                    ' "a._lzh". If the target name already exists, File.Move throws and the file
                    ' is counted as a failure.
                    Try

                        Dim strCencFilePath As String = Path.ChangeExtension(strLzhFile, "_lzh")
                        File.Move(strLzhFile, strCencFilePath)

                        intProcessCount += 1
                        ProcessCount.Text = Format(intProcessCount, "###,##0")

                        Continue For

                    Catch ex As Exception
                        Call WriteTraceLog("ERROR", methodName, "暗号化ファイル名のリネームに失敗しました。%s".Replace("%s", strLzhFile), ex)
                        intErrorCount += 1
                        blnErrFlg = True
                        Continue For
                    End Try

                End If

                Try
                    ' The folder is created here, after the S_Mail rename branch, so renamed files
                    ' never get a work folder.
                    System.IO.Directory.CreateDirectory(strLzhPath)
                Catch ex As Exception
                    Call WriteTraceLog("ERROR", methodName, "解凍用作業フォルダの作成に失敗しました。%s".Replace("%s", strLzhFile), ex)
                    blnErrFlg = True
                    intErrorCount += 1
                    Continue For
                End Try

                ' 解凍
                strOutput = New String(vbNullChar, 20800)
                ' Both paths are quoted so that spaces survive unlha32's command-line parsing. The
                ' extraction folder is passed with a trailing backslash inside its quotes.
                strLzhFilePath = """" & strLzhFile & """"
                strExtractDir = """" & strLzhPath & "\" & """"

                ' The "e" command and its switches are passed as one string, followed by the
                ' archive and then the destination folder.
                strCommandLine = "e -+ " & " -a1 -d1 -f0 -m1 -jp1 -gm1 -n1 -c1 -jse2 " & strLzhFilePath & " " & strExtractDir

                Call UnlhaSetCursorMode(0)
                mlngReturnCode = 0
                ' Unlha writes its text output into the 20800-character buffer, whose size is
                ' passed through Len. Only the return code is examined.
                mlngReturnCode = Unlha(Me.Handle.ToInt32, strCommandLine, strOutput, Len(strOutput))

                ' Any nonzero code is logged in hex with its mapped text; &H800C, for instance,
                ' logs "800C:" and then the checksum message. The work folder stays until a later
                ' run reaches this file again.
                If ReturnCode <> 0 Then
                    Call WriteTraceLog("ERROR", methodName, "Lzhファイルの解凍に失敗しました。%s".Replace("%s", Hex(mlngReturnCode)) & ":" & ErrString & "'" & strLzhFile & "'", Nothing)
                    intErrorCount += 1
                    blnErrFlg = True
                    Continue For
                End If

                ' Zip圧縮
                Try

                    ' Shift_JIS keeps Japanese file names readable in the zip, and a threshold of
                    ' -1 turns off Ionic.Zip's parallel deflation. AddDirectory with "" places the
                    ' folder's contents at the archive root.
                    Using zip As New Ionic.Zip.ZipFile(System.Text.Encoding.GetEncoding("shift_jis"))
                        zip.ParallelDeflateThreshold = -1
                        zip.AddDirectory(strLzhPath, "")
                        zip.Save(strZipFilePath)
                    End Using
                Catch ex As Exception
                    Call WriteTraceLog("ERROR", methodName, "Zipファイルの圧縮に失敗しました。%s".Replace("%s", strLzhFile), ex)
                    intErrorCount += 1
                    blnErrFlg = True
                    Continue For
                End Try

                ' パスの削除
                Try
                    ' The deletions come only after the zip is saved, and the .lzh goes last, so a
                    ' failure at any earlier step leaves the original archive in place.
                    System.IO.Directory.Delete(strLzhPath, True)
                Catch ex As Exception
                    Call WriteTraceLog("ERROR", methodName, "解凍用作業フォルダの削除に失敗しました。%s".Replace("%s", strLzhFile), ex)
                    intErrorCount += 1
                    blnErrFlg = True
                    Continue For
                End Try

                ' ファイルの削除
                Try
                    System.IO.File.Delete(strLzhFile)
                Catch ex As Exception
                    Call WriteTraceLog("ERROR", methodName, "Lzhファイルの削除に失敗しました。%s".Replace("%s", strLzhFile), ex)
                    intErrorCount += 1
                    blnErrFlg = True
                    Continue For
                End Try

                ' A file counts as processed only after every step above has succeeded.
                intProcessCount += 1
                ProcessCount.Text = Format(intProcessCount, "###,##0")

            Next

            ' 一時停止ボタンが押下されたとき
            If g_StopClick = True Then
                ' The flag is cleared and the method returns without a summary. The form stays
                ' open, with Start relabelled for resuming.
                g_StopClick = False
                Exit Sub
            End If

            ' エラーが発生していた場合、処理を終了させる
            If blnErrFlg Then
                ' blnErrFlg stays set once any file in any pass fails, and intErrorCount totals
                ' failures across all passes.
                LabelStatus1.Text = "Lzh形式からZip形式への変換処理が失敗しました。"
                LabelStatus2.Text = ""

                Me.Update()
                MessageBox.Show("Lzh形式からZip形式への変換処理が" & intErrorCount & "件失敗しました。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Replace turns the integer count into text, so 3 failures log "3件".
                Call WriteTraceLog("INFO", methodName, "Lzh形式からZip形式への変換処理が%s件失敗しました。".Replace("%s", intErrorCount), Nothing)

            Else
                LabelStatus1.Text = "Lzh形式からZip形式への変換処理が正常終了しました。"
                LabelStatus2.Text = ""

                Me.Update()
                MessageBox.Show("Lzh形式からZip形式への変換処理が正常終了しました。", "正常終了", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Call WriteTraceLog("INFO", methodName, "Lzh形式からZip形式への変換処理が正常終了しました。", Nothing)
            End If

            ' The form is disposed after the summary in both outcomes, which ends the tool.
            Me.Dispose()

        Catch ex As Exception
            ' This catch handles exceptions not caught per file, such as a failed scan. The
            ' HResult is shown in lowercase hex.
            MessageBox.Show("圧縮ファイル変換ツールでエラーが発生しました。" & vbCrLf & vbCrLf & " Code=0x" & ex.HResult.ToString("x") & vbCrLf & " Reason=" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Call WriteTraceLog("ERROR", methodName, "圧縮ファイル変換処理に失敗しました。%s".Replace("%s", strLzhFile), ex)
            Me.Dispose()
        End Try

    End Sub

#End Region

#Region "「開始」ボタン押下時の処理"
    ''' <summary>
    ''' Start and Close are locked while the conversion runs. NAA99_Convert blocks here until it
    ''' finishes or sees a pause.
    ''' </summary>
    Private Sub StartBtn_Click(sender As Object, e As EventArgs) Handles StartBtn.Click

        Try
            cls = Me.GetType().Name
            mth = System.Reflection.MethodBase.GetCurrentMethod().Name
            methodName = cls & "." & mth
            Call WriteTraceLog("INFO", methodName, "開始ボタンが押下されました。", Nothing)

            ' 押下処理
            StartBtn.Enabled = False
            StopBtn.Enabled = True
            CloseBtn.Enabled = False
            g_StopClick = False

            ' 一時停止ボタンにフォーカスを移す
            StopBtn.Select()

            Call NAA99_Convert()

        Catch ex As Exception
            MessageBox.Show("圧縮ファイル変換ツールでエラーが発生しました。" & vbCrLf & vbCrLf & " Code=0x" & ex.HResult.ToString("x") & vbCrLf & " Reason=" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Call WriteTraceLog("ERROR", methodName, "開始ボタンの処理に失敗しました。", ex)
            Me.Dispose()
        End Try

    End Sub
#End Region

#Region "「一時停止」ボタン押下時の処理"
    ''' <summary>
    ''' This runs only through NAA99_Convert's DoEvents while the loop is active. It relabels Start
    ''' as resume, and the flag it sets stops the loop before the next file.
    ''' </summary>
    Private Sub StopBtn_Click(sender As Object, e As EventArgs) Handles StopBtn.Click

        Try
            cls = Me.GetType().Name
            mth = System.Reflection.MethodBase.GetCurrentMethod().Name
            methodName = cls & "." & mth
            Call WriteTraceLog("INFO", methodName, "一時停止ボタンが押下されました。", Nothing)

            '----------------------
            ' Form項目設定
            '----------------------
            StartBtn.Text = "再開"
            StartBtn.Enabled = True
            StopBtn.Enabled = False
            CloseBtn.Enabled = True

            g_StopClick = True

            ' 開始ボタンにフォーカスを移す
            StartBtn.Select()

        Catch ex As Exception
            MessageBox.Show("圧縮ファイル変換ツールでエラーが発生しました。" & vbCrLf & vbCrLf & " Code=0x" & ex.HResult.ToString("x") & vbCrLf & " Reason=" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Call WriteTraceLog("ERROR", methodName, "一時停止ボタンの処理に失敗しました。", ex)
            Me.Dispose()
        End Try

    End Sub
#End Region

#Region "「閉じる」ボタン押下時の処理"
    ''' <summary>
    ''' The Finally block disposes the form whether or not logging the click succeeds.
    ''' </summary>
    Private Sub CloseBtn_Click(sender As Object, e As EventArgs) Handles CloseBtn.Click

        Try
            cls = Me.GetType().Name
            mth = System.Reflection.MethodBase.GetCurrentMethod().Name
            methodName = cls & "." & mth
            Call WriteTraceLog("INFO", methodName, "閉じるボタンが押下されました。", Nothing)

        Catch ex As Exception
            MessageBox.Show("圧縮ファイル変換ツールでエラーが発生しました。" & vbCrLf & vbCrLf & " Code=0x" & ex.HResult.ToString("x") & vbCrLf & " Reason=" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Call WriteTraceLog("ERROR", methodName, "閉じるボタンの処理に失敗しました。", ex)
            Me.Dispose()
        Finally
            Me.Dispose()
        End Try

    End Sub
#End Region

End Class
