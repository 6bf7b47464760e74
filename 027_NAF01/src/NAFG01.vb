' Lets the user pick a send-contact settings file, then rewrites the message-type table from the
' rows in the list view. Load opens the shared ADO connection g_objADOCn and lays out the list
' columns. Closing the form closes that connection, so every database call in between depends on
' Load having run first. The file button accepts only names ending in ini and passes them to
' IniFileRead. The run button turns each row's code into a message type with DenbnSbtGet and
' writes the row through DensoTblUpdate, all inside one transaction. A timer keeps the status
' bar's date and time current.
Option Strict Off
Option Explicit On
Friend Class NAFG01
    Inherits System.Windows.Forms.Form

    Private Sub cmdIniFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdIniFile.Click

        ' Any runtime error jumps to ErrorHandler, which shows the error number and text and
        ' re-enables the form instead of ending the program.
        On Error GoTo ErrorHandler
        Dim strErrMsg As String
        Dim wkFileType As String
        Dim wkFileTitle As String
        Dim wkCommonDialogOpen_FileName As String

        '画面の固定
        '   画面の操作禁止
        Me.Enabled = False

        '通常処理

        '******************************************************************************
        'CommonDialogOpen
        '******************************************************************************
        With dlgCommonDialogOpen
            ' Clearing the name first means a cancelled dialog leaves FileName empty, which the
            ' length check below uses to detect the cancel.
            .FileName = Nothing
            .Title = "開く"
            .InitialDirectory = "C:\"
            ' The read-only box is shown already ticked, but nothing here reads its state.
            .ShowReadOnly = True
            .ReadOnlyChecked = True
            .CheckFileExists = True
            .CheckPathExists = True
            .Filter = "すべてのﾌｧｲﾙ (*.*)|*.*"
            .ShowDialog()
            ' A cancel leaves FileName empty, so Len is 0 and the form is re-enabled before
            ' leaving.
            If Len(.FileName) = 0 Then
                '戻る時は画面を戻す
                Me.Enabled = True
                Exit Sub
            End If
            ' In VB a string compares equal to Nothing when it is empty, so the check below also
            ' exits when the trimmed name is blank.
            wkCommonDialogOpen_FileName = Trim(.FileName)
        End With

        '   ディレクトリの場合は処理を抜ける
        If wkCommonDialogOpen_FileName = Nothing Then

            '   *******************************************************************
            '   *　画面を戻す
            '   *******************************************************************
            Me.Enabled = True

            Exit Sub
        End If

        '画面を戻す
        Me.Enabled = True

        '通常処理
        txtIniFile.Text = wkCommonDialogOpen_FileName

        'ファイルから連絡情報設定ファイルのパスを抜き出す
        wkFileTitle = Mid(wkCommonDialogOpen_FileName, InStrRev(wkCommonDialogOpen_FileName, "\") + 1)

        '連絡情報設定ファイルかどうか確認する
        wkFileType = LCase(Strings.Right(wkFileTitle, 3))
        If wkFileType = "ini" Then
            strErrMsg = ""
            ' IniFileRead reports its reason through strErrMsg. On failure the path stays in the
            ' text box, unlike the non-ini branch, which clears it.
            If Not IniFileRead(wkCommonDialogOpen_FileName, strErrMsg) Then
                MsgBox(strErrMsg, MsgBoxStyle.Critical, Me.Text)
                Exit Sub
            End If
        Else
            MsgBox("送信連絡情報設定ファイルではありません。" & vbNewLine & "送信連絡情報設定ファイルを指定してください。", MsgBoxStyle.Critical, Me.Text)
            txtIniFile.Text = ""
            Exit Sub
        End If

        Exit Sub

ErrorHandler:
        Dim strMsg As String
        strMsg = "NAAG10(cmdIniFile_Click)でエラーが発生しました。" & vbNewLine & vbNewLine & _
            " Code=" & Err.Number & vbNewLine & _
            " Reason=" & Err.Description

        MsgBox(strMsg, MsgBoxStyle.Critical, Me.Text)

        '   *************************************************************************
        '   *メインフォームに戻る
        '   *************************************************************************

        '   画面の操作許可
        Me.Enabled = True

    End Sub

    Private Sub NAFG01_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler

        Dim objListView As ListView

        '二重起動している場合は、処理を終了する
        If Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length - 1 > 0 Then
            MsgBox("二重に処理が起動されました。" & vbNewLine & vbNewLine & "処理を終了します。", MsgBoxStyle.Critical, Me.Text)
            End
        End If

        '通常処理

        'フォームの中央表示
        Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) \ 2
        Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) \ 2

        'ステータスバーへの表示
        '   処理日付の表示
        _sbStatusBar_Panel2.Text = DateTime.Now.ToString("yyyy/MM/dd")
        '   処理時間の表示
        _sbStatusBar_Panel3.Text = DateTime.Now.ToString("HH:mm")

        'データベースオープン
        g_objADOCn = New ADODB.Connection
        ' The connection is held in a global so cmdGoRun_Click and FormClosed can use it. A
        ' failure here goes to ErrorHandler, which ends the program.
        g_objADOCn.Open("DSN=N_DensoDB")
        ' The cursor location is set to client-side right after the connection is opened.
        g_objADOCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        'リストビューコントロールの設定
        objListView = lstListView

        '   リストの初期情報を設定　（全てｸﾘｱ後に設定)
        objListView.Columns.Clear()
        ' 1列目
        objListView.Columns.Add("", "", 0)
        ' 2列目
        objListView.Columns.Add("", "独自情報", 160)
        '  3列目
        objListView.Columns.Add("", "独自情報名", 200)
        '  4列目
        objListView.Columns.Add("ﾊﾟﾗﾒｰﾀ有無区分", 128, HorizontalAlignment.Center)
        '  5列目
        objListView.Columns.Add("添付ﾌｧｲﾙｻｲｽﾞ上限値", 160, HorizontalAlignment.Center)
        '  6列目
        objListView.Columns.Add("添付ﾌｧｲﾙ数上限値", 144, HorizontalAlignment.Center)
        '  7列目
        objListView.Columns.Add("応答情報有無区分", 144, HorizontalAlignment.Center)

        Exit Sub

ErrorHandler:
        ' Load errors are fatal: after the message the whole program ends.
        MsgBox("NAFG01(Form_Load)でエラーが発生しました。" & vbNewLine & vbNewLine & _
                " Code=" & Err.Number & vbNewLine & _
                " Reason=" & Err.Description, MsgBoxStyle.Critical, Me.Text)

        End
    End Sub


    Private Sub cmdExitEnd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExitEnd.Click
        '画面を閉じる
        Me.Close()
    End Sub

    Private Sub NAFG01_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        'データベースクローズ
        g_objADOCn.Close()
        g_objADOCn = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the A to H message-type records with the rows in the list. The delete runs first,
    ''' then each row is inserted in list order, and all of it is committed together at the end.
    ''' </summary>
    Private Sub cmdGoRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGoRun.Click

        Dim strMsg As String
        Dim intRow As Integer
        Dim udtPrmDl6003dens As N1020DENBSBTTBL
        Dim strDenbnsbt_st As String
        Dim strDenbnsbt_K_st As String
        Dim intUpFlg As Short
        Dim objRecordset As New ADODB.Recordset
        Dim strSQL As String
        Dim blnInTrans As Boolean

        ' The error handler rolls back only while blnInTrans is True, so an error after the commit
        ' does not try a second rollback.
        On Error GoTo ErrorHandler

        'データの存在確認
        If txtIniFile.Text = "" Then
            strMsg = "送信連絡情報設定ファイルが指定されていません 。" & vbNewLine & _
                     "送信連絡情報設定ファイルを指定して下さい。"
            MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        ElseIf lstListView.Items.Count = 0 Then
            MsgBox("送信連絡情報のデータがありません。", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If

        '画面の操作禁止
        Me.Enabled = False

        'カーソルを砂時計にする
        Cursor.Current = Cursors.WaitCursor

        '通常処理

        'N1020_DENBSBTTBLの削除処理************************************************************

        '   トランザクション開始
        g_objADOCn.BeginTrans()
        ' This is set right after BeginTrans and cleared after every commit or rollback, so it
        ' always tracks whether a transaction is open.
        blnInTrans = True

        ' All rows whose type code starts with A to H are deleted in the same transaction as the
        ' inserts, before any row is inserted, so a row that is skipped stays deleted.
        strSQL = "DELETE FROM N1020_DENBSBTTBL" & _
                                 " WHERE (N1020_DENBNSBT LIKE 'A%') OR " & _
                                       "(N1020_DENBNSBT LIKE 'B%') OR " & _
                                       "(N1020_DENBNSBT LIKE 'C%') OR " & _
                                       "(N1020_DENBNSBT LIKE 'D%') OR " & _
                                       "(N1020_DENBNSBT LIKE 'E%') OR " & _
                                       "(N1020_DENBNSBT LIKE 'F%') OR " & _
                                       "(N1020_DENBNSBT LIKE 'G%') OR " & _
                                       "(N1020_DENBNSBT LIKE 'H%');"
        objRecordset = g_objADOCn.Execute(strSQL)

        'N1020_DENBSBTTBLの挿入処理************************************************************
        '   データの更新・挿入

        For intRow = 0 To lstListView.Items.Count - 1
            ' 独自情報ｺｰﾄﾞを電文種別へ変換
            strDenbnsbt_st = ""
            strDenbnsbt_K_st = ""
            intUpFlg = 0
            DenbnSbtGet(strDenbnsbt_st, strDenbnsbt_K_st, intUpFlg, _
                            lstListView.Items.Item(intRow).SubItems(1).Text)
            ' A row is written only when DenbnSbtGet returns both a type string and a non-zero
            ' code. Otherwise the loop stops at that row and the whole update is rolled back.
            If strDenbnsbt_st <> "" And intUpFlg <> 0 Then

                ' All columns are filled from list columns 1 to 6 or from fixed values. Text
                ' columns get " " and both timestamps get Now.
                udtPrmDl6003dens.strTblDenbnsbt = strDenbnsbt_st

                udtPrmDl6003dens.strTblDenbnnm = lstListView.Items.Item(intRow).SubItems(2).Text

                udtPrmDl6003dens.strTblSubject = "Transmit " & lstListView.Items.Item(intRow).SubItems(1).Text
                udtPrmDl6003dens.strTblSndrcvkbn = 1
                udtPrmDl6003dens.strTblParameterkbn = lstListView.Items.Item(intRow).SubItems(3).Text
                udtPrmDl6003dens.strTblMailmakesbt = 2 '"0" => DatastreamV5.x から V6.x で廃止に
                udtPrmDl6003dens.strTblReturnkbn = lstListView.Items.Item(intRow).SubItems(6).Text
                ' CInt raises an error on non-numeric text. That goes to ErrorHandler, which rolls
                ' back everything, including the delete, and ends the program.
                udtPrmDl6003dens.lngTblFiletempsuu = CInt(lstListView.Items.Item(intRow).SubItems(5).Text)
                ' ｵｰﾊﾞｰﾌﾛｰ回避模索　00/02/29
                If Val(lstListView.Items.Item(intRow).SubItems(4).Text) * 1000 > 2147483647 Then
                    strMsg = "「" & lstListView.Items.Item(intRow).SubItems(2).Text & _
                             "」の添付ﾌｧｲﾙｻｲｽﾞ上限値には" & vbNewLine & vbNewLine & _
                             "2,147,483,647ﾊﾞｲﾄ以上の値は設定できません。" & vbNewLine & vbNewLine & _
                             "送信連絡情報設定ファイルを再度確認してください。" & vbNewLine & vbNewLine & _
                             "「" & lstListView.Items.Item(intRow).SubItems(2).Text & _
                             "」の更新処理は行いません。"
                    MsgBox(strMsg, MsgBoxStyle.Critical, Me.Text)
                Else
                    udtPrmDl6003dens.lngTblTempfilesize = Val(lstListView.Items.Item(intRow).SubItems(4).Text) * 1000
                    udtPrmDl6003dens.strTblYobi1 = " "
                    udtPrmDl6003dens.strTblYobi2 = " "
                    udtPrmDl6003dens.strTblYobi3 = " "
                    udtPrmDl6003dens.strTblYobi4 = " "
                    udtPrmDl6003dens.strTblYobi5 = " "
                    udtPrmDl6003dens.strTblSysuserid = "NAA01"
                    udtPrmDl6003dens.dteTblSysregdate = Now
                    udtPrmDl6003dens.dteTblSysupddate = Now
                    udtPrmDl6003dens.strTblDummy = " "

                    '   Denstbutb更新
                    If Not DensoTblUpdate(udtPrmDl6003dens, intUpFlg, strDenbnsbt_K_st) Then
                        MsgBox("電文種別情報の更新に失敗しました。", MsgBoxStyle.Critical, Me.Text)
                        ' The rollback comes before End, so the delete and any rows already
                        ' inserted are undone before the program terminates.
                        g_objADOCn.RollbackTrans()
                        blnInTrans = False
                        End
                    End If
                End If
            Else
                MsgBox("電文種別ｺｰﾄﾞの取得に失敗しました。", MsgBoxStyle.Critical, Me.Text)
                g_objADOCn.RollbackTrans()
                blnInTrans = False

                '画面の操作許可
                Me.Enabled = True

                'カーソルを元に戻す
                Cursor.Current = Cursors.Default

                ' Unlike an update failure, this path keeps the program running: the form and
                ' cursor are restored and the user can try again.
                Exit Sub
            End If
        Next

        '   コミット
        g_objADOCn.CommitTrans()
        blnInTrans = False

        '   後処理
        '画面の操作許可
        Me.Enabled = True

        'カーソルを元に戻す
        Cursor.Current = Cursors.Default

        ' 処理終了メッセージ表示
        MsgBox("送信連絡情報設定処理は正常に完了しました。" & vbNewLine, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)

        Exit Sub

ErrorHandler:
        ' A transaction still open here is rolled back, so the DELETE and any inserts are undone.
        If blnInTrans Then
            blnInTrans = False
            g_objADOCn.RollbackTrans()
        End If
        '   **********************************************************************
        '   * メインフォームに戻る
        '   **********************************************************************
        '   画面の操作許可
        Me.Enabled = True

        'カーソルを元に戻す
        Cursor.Current = Cursors.Default

        MsgBox("NAFG01(cmdGoRun_Click)でエラーが発生しました。" & vbNewLine & vbNewLine & _
                " Code=" & Err.Number & vbNewLine & _
                " Reason=" & Err.Description, MsgBoxStyle.Critical, Me.Text)

        End
    End Sub

    ''' <summary>
    ''' Each panel is rewritten only when its text has changed. With formats "yyyy/MM/dd" and
    ''' "HH:mm", the time changes at most once a minute and the date once a day. For example, at
    ''' midnight, 23:59 becomes 00:00 and both panels update.
    ''' </summary>
    Private Sub RefressTimeStatus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        '処理日付の表示
        If _sbStatusBar_Panel2.Text <> DateTime.Now.ToString("yyyy/MM/dd") Then
            _sbStatusBar_Panel2.Text = DateTime.Now.ToString("yyyy/MM/dd")
        End If
        '処理時間の表示
        If _sbStatusBar_Panel3.Text <> DateTime.Now.ToString("HH:mm") Then
            _sbStatusBar_Panel3.Text = DateTime.Now.ToString("HH:mm")
        End If
    End Sub
End Class
