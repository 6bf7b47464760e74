' Applies a one-off set of fixed data changes to three databases through ADODB, with every row key
' and value hard-coded in the module's arrays and SQL text. Main sets the thread culture, exits if
' another copy of the process is running, and clears the error log. It then runs N1030_DB_Insert
' on the ODBC connection held in m_objADOCn1 and commits that connection's transaction. DBOpen
' fills one of three module-level connection fields chosen by a flag, and the third connection
' takes its file location from the first, so m_objADOCn1 must be open before flag 3 is used.
' D0030_DB_Update and VALDARIX_DB_Delete_Update each open their own connection and transaction and
' turn the static arrays into one SQL statement per entry, while their error handlers roll back
' and close the earlier connections too, log through WriteErrLog and end the process.
Imports ADODB
Module SELBELIA81

    ''' <summary>
    ''' Key of a row group to copy in D0030_CHECK: KSKBTNO and RECSBT together with the current
    ''' YUKOSTRYMD; ITEMPOS is absent, so one entry stands for every item position in the group.
    ''' </summary>
    Public Structure lstD0030DataIns
        Public strKSKBTNO As String
        Public strRECSBT As String
        Public intYUKOSTRYMD As Integer

        Public Sub New(ByVal pKSKBTNO As String, _
                        ByVal pRECSBT As String, _
                        ByVal pYUKOSTRYMD As Integer)
            Me.strKSKBTNO = pKSKBTNO
            Me.strRECSBT = pRECSBT
            Me.intYUKOSTRYMD = pYUKOSTRYMD
        End Sub
    End Structure

    ''' <summary>
    ''' Key of a single D0030_CHECK row, adding ITEMPOS to the group key; used to set ZOKUSEICHK,
    ''' and the first array element also decides whether D0030_DB_Update does anything at all.
    ''' </summary>
    Public Structure lstD0030DataUpd
        Public strKSKBTNO As String
        Public strRECSBT As String
        Public intITEMPOS As Integer
        Public intYUKOSTRYMD As Integer

        Public Sub New(ByVal pKSKBTNO As String, _
                        ByVal pRECSBT As String, _
                        ByVal pITEMPOS As Integer, _
                        ByVal pYUKOSTRYMD As Integer)
            Me.strKSKBTNO = pKSKBTNO
            Me.strRECSBT = pRECSBT
            Me.intITEMPOS = pITEMPOS
            Me.intYUKOSTRYMD = pYUKOSTRYMD
        End Sub
    End Structure

    ''' <summary>
    ''' Same single-row key as lstD0030DataUpd plus the comma-separated code list that is written
    ''' into CDCHK as one text value.
    ''' </summary>
    Public Structure lstD0030DataUpd2
        Public strKSKBTNO As String
        Public strRECSBT As String
        Public intITEMPOS As Integer
        Public intYUKOSTRYMD As Integer
        Public strCDCHK As String

        Public Sub New(ByVal pKSKBTNO As String, _
                        ByVal pRECSBT As String, _
                        ByVal pITEMPOS As Integer, _
                        ByVal pYUKOSTRYMD As Integer, _
                        ByVal pCDCHK As String)
            Me.strKSKBTNO = pKSKBTNO
            Me.strRECSBT = pRECSBT
            Me.intITEMPOS = pITEMPOS
            Me.intYUKOSTRYMD = pYUKOSTRYMD
            Me.strCDCHK = pCDCHK
        End Sub
    End Structure

    ''' <summary>
    ''' Code number and code value pair that together select the VALDARIX_01_CODECHANGE rows whose
    ''' TEKIYOENDYMD is set.
    ''' </summary>
    Public Structure lstNEL10DataUpd
        Public strCODENO As String
        Public strCODEVAL As String

        Public Sub New(ByVal pCODENO As String, _
                        ByVal pCODEVAL As String)
            Me.strCODENO = pCODENO
            Me.strCODEVAL = pCODEVAL
        End Sub
    End Structure


    'DB接続用オブジェクト
    Private m_objADOCn1 As Object = Nothing
    ''' <summary>
    ''' All three fields are late-bound Object values holding ADODB connections: 1 is the N_DensoDB
    ''' ODBC source, 2 the PrintCsv ODBC source, 3 a Jet file located from connection 1; each stays
    ''' Nothing until DBOpen is called with its flag.
    ''' </summary>
    Private m_objADOCn2 As Object = Nothing
    Private m_objADOCn3 As Object = Nothing
    ''' <summary>
    ''' Kept in the executable's folder; Main deletes it at start, so after a run it holds only what
    ''' this run wrote.
    ''' </summary>
    Private LOGPATH As String = My.Application.Info.DirectoryPath & "\Err.log"              'Ｅｒｒ.log編集

    'D0030_CHECKデータ作成用変数
    Private dataListIns() As lstD0030DataIns = { _
        New lstD0030DataIns("A1A1", "00", CInt("20090701")), _
        New lstD0030DataIns("A1B1", "00", CInt("20150401")), _
        New lstD0030DataIns("A2A1", "00", CInt("20090701")), _
        New lstD0030DataIns("A2B1", "00", CInt("20150401")), _
        New lstD0030DataIns("B111", "00", CInt("20141001")), _
        New lstD0030DataIns("B1A1", "00", CInt("20120401")), _
        New lstD0030DataIns("B1B1", "00", CInt("20150401")), _
        New lstD0030DataIns("B211", "00", CInt("20141001")), _
        New lstD0030DataIns("B2A1", "00", CInt("20120401")), _
        New lstD0030DataIns("B2B1", "00", CInt("20150401")), _
        New lstD0030DataIns("B511", "00", CInt("20141001")), _
        New lstD0030DataIns("B821", "00", CInt("20120401")), _
        New lstD0030DataIns("BA11", "00", CInt("20120401")), _
        New lstD0030DataIns("C1A1", "00", CInt("19000101")), _
        New lstD0030DataIns("C1B1", "00", CInt("19000101")), _
        New lstD0030DataIns("C2A1", "00", CInt("19000101")), _
        New lstD0030DataIns("C2B1", "00", CInt("19000101")), _
        New lstD0030DataIns("D111", "01", CInt("20150401")), _
        New lstD0030DataIns("D111", "02", CInt("20120401")), _
        New lstD0030DataIns("D111", "03", CInt("20120401")), _
        New lstD0030DataIns("D111", "04", CInt("20130401")), _
        New lstD0030DataIns("D111", "05", CInt("20120401")), _
        New lstD0030DataIns("E111", "00", CInt("20130401")), _
        New lstD0030DataIns("E211", "00", CInt("20130401")), _
        New lstD0030DataIns("E511", "00", CInt("20130401")), _
        New lstD0030DataIns("E821", "00", CInt("20120401")), _
        New lstD0030DataIns("EA11", "00", CInt("20120401")), _
        New lstD0030DataIns("FK11", "1", CInt("19000101")), _
        New lstD0030DataIns("FK11", "2", CInt("19000101")), _
        New lstD0030DataIns("G111", "01", CInt("20150401")), _
        New lstD0030DataIns("G111", "02", CInt("20140401")), _
        New lstD0030DataIns("G111", "03", CInt("19000101")), _
        New lstD0030DataIns("G111", "04", CInt("20140401")), _
        New lstD0030DataIns("G111", "05", CInt("19000101")) _
    }
    ''' <summary>
    ''' 45 single-row keys; several groups list two ITEMPOS values, and some entries carry a start
    ''' value other than the one D0030_DB_Update writes into the new copies, so those UPDATEs only
    ''' reach rows already holding that value, and a key that matches no row changes nothing without
    ''' raising an error.
    ''' </summary>
    Private dataListUpd() As lstD0030DataUpd = { _
        New lstD0030DataUpd("A1A1", "00", CInt("5"), CInt("20160401")), _
        New lstD0030DataUpd("A1B1", "00", CInt("5"), CInt("20160401")), _
        New lstD0030DataUpd("A1B1", "00", CInt("5"), CInt("20180401")), _
        New lstD0030DataUpd("A2A1", "00", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("A2B1", "00", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("A2B1", "00", CInt("7"), CInt("20180401")), _
        New lstD0030DataUpd("B111", "00", CInt("28"), CInt("20160401")), _
        New lstD0030DataUpd("B111", "00", CInt("32"), CInt("20160401")), _
        New lstD0030DataUpd("B1A1", "00", CInt("5"), CInt("20160401")), _
        New lstD0030DataUpd("B1B1", "00", CInt("5"), CInt("20160401")), _
        New lstD0030DataUpd("B211", "00", CInt("30"), CInt("20160401")), _
        New lstD0030DataUpd("B211", "00", CInt("34"), CInt("20160401")), _
        New lstD0030DataUpd("B2A1", "00", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("B2B1", "00", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("B511", "00", CInt("31"), CInt("20160401")), _
        New lstD0030DataUpd("B511", "00", CInt("35"), CInt("20160401")), _
        New lstD0030DataUpd("B821", "00", CInt("9"), CInt("20160401")), _
        New lstD0030DataUpd("BA11", "00", CInt("3"), CInt("20160401")), _
        New lstD0030DataUpd("C1A1", "00", CInt("5"), CInt("20160401")), _
        New lstD0030DataUpd("C1B1", "00", CInt("5"), CInt("20160401")), _
        New lstD0030DataUpd("C2A1", "00", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("C2B1", "00", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("D111", "01", CInt("9"), CInt("20160401")), _
        New lstD0030DataUpd("D111", "01", CInt("19"), CInt("20160401")), _
        New lstD0030DataUpd("D111", "02", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("D111", "03", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("D111", "04", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("D111", "05", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("E111", "00", CInt("28"), CInt("20160401")), _
        New lstD0030DataUpd("E111", "00", CInt("32"), CInt("20160401")), _
        New lstD0030DataUpd("E211", "00", CInt("30"), CInt("20160401")), _
        New lstD0030DataUpd("E211", "00", CInt("34"), CInt("20160401")), _
        New lstD0030DataUpd("E511", "00", CInt("31"), CInt("20160401")), _
        New lstD0030DataUpd("E511", "00", CInt("35"), CInt("20160401")), _
        New lstD0030DataUpd("E821", "00", CInt("9"), CInt("20160401")), _
        New lstD0030DataUpd("EA11", "00", CInt("3"), CInt("20160401")), _
        New lstD0030DataUpd("FK11", "2", CInt("3"), CInt("20160401")), _
        New lstD0030DataUpd("G111", "01", CInt("9"), CInt("20160401")), _
        New lstD0030DataUpd("G111", "01", CInt("19"), CInt("20160401")), _
        New lstD0030DataUpd("G111", "01", CInt("9"), CInt("20180401")), _
        New lstD0030DataUpd("G111", "01", CInt("19"), CInt("20180401")), _
        New lstD0030DataUpd("G111", "02", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("G111", "03", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("G111", "04", CInt("7"), CInt("20160401")), _
        New lstD0030DataUpd("G111", "05", CInt("7"), CInt("20160401")) _
    }
    ''' <summary>
    ''' Six rows whose CDCHK receives one of two code lists; the start value matches the copies made
    ''' earlier in D0030_DB_Update, so these rows exist only once the copy loop has run.
    ''' </summary>
    Private dataListUpd2() As lstD0030DataUpd2 = { _
        New lstD0030DataUpd2("A1B1", "00", CInt("21"), CInt("20160401"), "01,02,03,04,05,06,20,21,22,23,24,25,26,27,28"), _
        New lstD0030DataUpd2("A2B1", "00", CInt("23"), CInt("20160401"), "01,02,03,04,05,06,20,21,22,23,24,25,26,27,28"), _
        New lstD0030DataUpd2("B1B1", "00", CInt("19"), CInt("20160401"), "11,12,13,14,15,16,17,23"), _
        New lstD0030DataUpd2("B2B1", "00", CInt("21"), CInt("20160401"), "11,12,13,14,15,16,17,23"), _
        New lstD0030DataUpd2("D111", "01", CInt("14"), CInt("20160401"), "11,12,13,14,15,16,17,23"), _
        New lstD0030DataUpd2("G111", "01", CInt("14"), CInt("20160401"), "01,02,03,04,05,06,20,21,22,23,24,25,26,27,28") _
    }

    ''' <summary>
    ''' Fourteen code pairs, seven under NEL10C12 and seven under NEL10C46; each pair drives one
    ''' UPDATE in VALDARIX_DB_Delete_Update, and a pair with no stored row changes nothing.
    ''' </summary>
    Private dataNEL10Upd() As lstNEL10DataUpd = { _
        New lstNEL10DataUpd("NEL10C12", "29"), _
        New lstNEL10DataUpd("NEL10C12", "30"), _
        New lstNEL10DataUpd("NEL10C12", "31"), _
        New lstNEL10DataUpd("NEL10C12", "32"), _
        New lstNEL10DataUpd("NEL10C12", "33"), _
        New lstNEL10DataUpd("NEL10C12", "34"), _
        New lstNEL10DataUpd("NEL10C12", "35"), _
        New lstNEL10DataUpd("NEL10C46", "18"), _
        New lstNEL10DataUpd("NEL10C46", "19"), _
        New lstNEL10DataUpd("NEL10C46", "20"), _
        New lstNEL10DataUpd("NEL10C46", "21"), _
        New lstNEL10DataUpd("NEL10C46", "22"), _
        New lstNEL10DataUpd("NEL10C46", "24"), _
        New lstNEL10DataUpd("NEL10C46", "25") _
    }

    ''' <summary>
    ''' Runs culture setup, the single-instance check, the log reset, then the N1030 update and its
    ''' commit on m_objADOCn1, in that order.
    ''' </summary>
    Sub Main()

        Dim ci As System.Globalization.CultureInfo = Nothing

        Try

            ' Japanese culture settings with the Gregorian calendar set explicitly, so date
            ' formatting on this thread always uses that calendar.
            ci = New System.Globalization.CultureInfo("ja-JP", False)
            ci.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
            System.Threading.Thread.CurrentThread.CurrentCulture = ci

            '起動するプロセス数をカウント 
            If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
                End
            End If

            '-- ログに記録　--
            If Dir(LOGPATH) <> "" Then
                ' Kill runs only when Dir finds the file, because Kill raises an error for a
                ' missing path; the check above ends the process without logging when more than
                ' one process has this name, e.g. two running copies give 2 - 1 = 1 > 0.
                Kill(LOGPATH)               'ログファイルの削除
            End If

            ' Opens m_objADOCn1 and begins its transaction; on its own failure it rolls back,
            ' closes and ends the process, so the commit below is reached only after every
            ' statement in it ran.
            N1030_DB_Insert()

            'DB更新コミット
            m_objADOCn1.CommitTrans()
            m_objADOCn1.Close()

        Catch ex As Exception
            ' Reached for failures of the culture setup, log deletion, commit or close;
            ' N1030_DB_Insert handles its own exceptions, and this message replaces anything
            ' already in the log.
            Call WriteErrLog("異常終了：" & ex.Message)
        End Try

    End Sub

    '-- ログ出力 --
    Private Sub WriteErrLog(ByVal pStrMsg As String)

        ' The number comes from FreeFile so it does not clash with a handle already open through
        ' the VB file functions.
        Dim intFileNumber As Integer = 0       '出力ファイル番号

        Try
            intFileNumber = FreeFile()
            ' OpenMode.Output truncates an existing file, so each call leaves only its own
            ' message; any error is swallowed, so a failed write returns quietly and the caller
            ' carries on to its own End.
            FileOpen(intFileNumber, LOGPATH, OpenMode.Output)
            PrintLine(intFileNumber, pStrMsg)
            FileClose(intFileNumber)

        Catch
            '失敗しても無視する
        End Try


    End Sub

    '*************************************************************************************
    '　機能：DB接続処理
    '*************************************************************************************
    Private Sub DBOpen(ByVal strUseOdbcDsn As String, ByVal intFlg As Integer)

        ' Holds the Jet file path, built only in the flag 3 branch.
        Dim wDBName As String = String.Empty

        Try
            ' Flags 1 and 2 treat the argument as an ODBC connection string; every other flag
            ' treats it as a file name.
            If intFlg = 1 Then
                m_objADOCn1 = New ADODB.Connection
                m_objADOCn1.Open(strUseOdbcDsn)
            ElseIf intFlg = 2 Then
                m_objADOCn2 = New ADODB.Connection
                m_objADOCn2.Open(strUseOdbcDsn)
            Else
                ' Removes every occurrence of N_DensoDB from connection 1's default database and
                ' appends the file name, so a folder followed by N_DensoDB becomes that folder
                ' followed by ErrChkS.mdb; with m_objADOCn1 not open this line throws and falls
                ' into the Catch below.
                wDBName = m_objADOCn1.DefaultDatabase.Replace("N_DensoDB", "") & strUseOdbcDsn
                m_objADOCn3 = New ADODB.Connection
                ' Opens the derived file through the Jet 4.0 OLE DB provider rather than through
                ' ODBC.
                m_objADOCn3.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & wDBName)
            End If

        Catch
            ' On failure the connections from the lower flags are rolled back and closed before
            ' the process ends, so flag 2 expects connection 1, and flag 3 expects connections 1
            ' and 2, to be open with a transaction begun; a failed flag 1 open has nothing to
            ' undo.
            If intFlg = 2 Then
                '１：トランザクション終了
                m_objADOCn1.RollbackTrans()

                'DB切断・終了
                m_objADOCn1.Close()
            ElseIf intFlg = 3 Then
                '１：トランザクション終了
                m_objADOCn1.RollbackTrans()
                '１：トランザクション終了
                m_objADOCn2.RollbackTrans()

                'DB切断・終了
                m_objADOCn1.Close()
                m_objADOCn2.Close()
            End If
            ' The same message is logged whatever the cause, including an error while building the
            ' Jet path, and End then stops the process at once.
            Call WriteErrLog("異常終了：" & "ODBCのDSN情報が取得できません。")

            'キャンセル

            End
        End Try

    End Sub

    '-- N1030_DB_Insert--
    '   N1030_DATASBTTBLを更新
    '-------------------------------------------------------------------------------
    Private Sub N1030_DB_Insert()

        Dim objRecordSet As ADODB.Recordset
        Dim strSQL As String = String.Empty
        Dim lngLoop As Integer
        ' The ten data type codes; arrayCodeName is matched by index, so element i of each array
        ' describes the same row and the two arrays must keep equal length and order, e.g. B7G and
        ' E7G both take the first name.
        Dim arrayCode() As String = {"B7G", "B7H", "B7J", "B7K", "B7L", _
                                        "E7G", "E7H", "E7J", "E7K", "E7L"}
        Dim arrayCodeName() As String = {"エラー一覧表情報", "警告一覧表情報", "支給量オーバーチェックリスト情報", _
                                        "請求時効該当確認リスト情報", "時効却下リスト情報", _
                                        "エラー一覧表情報", "警告一覧表情報", "支給量オーバーチェックリスト情報", _
                                        "請求時効該当確認リスト情報", "時効却下リスト情報"}
        ' Filled with the codes that already exist so each code below can be routed to an UPDATE
        ' or an INSERT.
        Dim arrayReCode() As String = Nothing

        Try
            'ODBC接続
            DBOpen("DSN=N_DensoDB", 1)
            'トランザクション開始
            m_objADOCn1.BeginTrans()

            objRecordSet = New ADODB.Recordset

            '更新データチェック

            strSQL = ""
            strSQL = strSQL & "SELECT * FROM N1030_DATASBTTBL "
            strSQL = strSQL & "WHERE "
            ' The IN list is built by joining the codes, e.g. {"B7G","B7H"} gives N1030_DATASBT in
            ' ('B7G','B7H').
            strSQL = strSQL & "N1030_DATASBT in ('" & String.Join("','", arrayCode) & "')"
            ' A static cursor is used so RecordCount reports the actual row count, which sizes the
            ' array below.
            objRecordSet.Open(strSQL, m_objADOCn1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' With no matching rows this becomes ReDim (0 To -1), an empty array, so Contains is
            ' False for every code and all ten rows are inserted.
            ReDim arrayReCode(0 To objRecordSet.RecordCount - 1)
            For lngLoop = 0 To objRecordSet.RecordCount - 1
                ' The EOF test stops reads past the last row if fewer rows come back than were
                ' counted, leaving the remaining slots Nothing.
                If objRecordSet.EOF = False Then
                    arrayReCode(lngLoop) = objRecordSet.Fields("N1030_DATASBT").Value
                    objRecordSet.MoveNext()
                End If
            Next
            objRecordSet.Close()
            objRecordSet = Nothing

            For lngLoop = 0 To arrayCode.Length - 1
                strSQL = ""
                ' An existing code gets the same column values an insert would write, so running
                ' the program again leaves the same ten rows; e.g. if only B7G and E7G exist,
                ' those two are updated and the other eight inserted.
                If arrayReCode.Contains(arrayCode(lngLoop)) = True Then
                    strSQL = strSQL & "UPDATE N1030_DATASBTTBL SET "
                    strSQL = strSQL & "N1030_DATASBTNM     = '" & arrayCodeName(lngLoop) & "',"
                    strSQL = strSQL & "N1030_EXCELTEMP     = '', "
                    strSQL = strSQL & "N1030_PRINTUSEKBN   = '0', "
                    strSQL = strSQL & "N1030_CONVUSEKBN    = '0', "
                    strSQL = strSQL & "N1030_RECSIZE       = 0, "
                    strSQL = strSQL & "N1030_SYSUSERID     = 'NAA01', "
                    ' Registration and update stamps are fixed literals rather than the current
                    ' time, so every run writes identical values.
                    strSQL = strSQL & "N1030_SYSREGDATE    = #2016/04/11 00:00:00#, "
                    strSQL = strSQL & "N1030_SYSUPDDATE    = #2016/04/11 00:00:00#, "
                    strSQL = strSQL & "N1030_DUMMY         = '平成28年4月市町村審査資料CSV化対応' "
                    strSQL = strSQL & "WHERE N1030_DATASBT ='" & arrayCode(lngLoop) & "'"
                Else
                    strSQL = strSQL & "INSERT INTO N1030_DATASBTTBL ( "
                    strSQL = strSQL & "N1030_DATASBT, "
                    strSQL = strSQL & "N1030_DATASBTNM, "
                    strSQL = strSQL & "N1030_EXCELTEMP, "
                    strSQL = strSQL & "N1030_PRINTUSEKBN, "
                    strSQL = strSQL & "N1030_CONVUSEKBN, "
                    strSQL = strSQL & "N1030_RECSIZE, "
                    strSQL = strSQL & "N1030_SYSUSERID, "
                    strSQL = strSQL & "N1030_SYSREGDATE, "
                    strSQL = strSQL & "N1030_SYSUPDDATE, "
                    strSQL = strSQL & "N1030_DUMMY"
                    strSQL = strSQL & ") VALUES ("
                    strSQL = strSQL & "'" & arrayCode(lngLoop) & "', "
                    strSQL = strSQL & "'" & arrayCodeName(lngLoop) & "', "
                    strSQL = strSQL & "'', "
                    strSQL = strSQL & "'0', "
                    strSQL = strSQL & "'0', "
                    strSQL = strSQL & "0, "
                    strSQL = strSQL & "'NAA01', "
                    strSQL = strSQL & "#2016/04/11 00:00:00#, "
                    strSQL = strSQL & "#2016/04/11 00:00:00#, "
                    strSQL = strSQL & "'平成28年4月市町村審査資料CSV化対応'"
                    strSQL = strSQL & ")"
                End If
                ' Each statement runs inside the transaction begun above, so nothing is kept until
                ' Main commits m_objADOCn1.
                m_objADOCn1.Execute(strSQL)
            Next lngLoop

        Catch ex As Exception
            '１：トランザクション終了
            m_objADOCn1.RollbackTrans()

            'DB切断・終了
            m_objADOCn1.Close()

            ' The rollback above undoes every statement of the loop, so the table keeps its state
            ' from before the run; End then stops the process, so Main's commit is never reached.
            Call WriteErrLog("異常終了：" & ex.Message)

            End
        End Try

    End Sub

    '-- VALDARIX_DB_Delete_Update--
    '   VALDARIX_01_CODECHANGEを更新・削除
    '-------------------------------------------------------------------------------
    Private Sub VALDARIX_DB_Delete_Update()

        Dim strSQL As String = String.Empty
        Dim lngLoop As Integer
        ' Eight code values deleted through one IN list; the text is placed into the SQL exactly
        ' as written.
        Dim strTel18Data As String = "'551216','551219', '551217', '551220', '551222', '551225', '551223', '551226'"
        Try
            'ODBC接続
            DBOpen("DSN=PrintCsv", 2)
            'トランザクション開始
            m_objADOCn2.BeginTrans()

            '18
            '削除　VALDARIX_01_CODECHANGE
            strSQL = ""
            ' Only rows under NEL10C43 with a null CODENOS are removed; rows holding the same
            ' values under a non-null CODENOS remain.
            strSQL = strSQL & "DELETE FROM VALDARIX_01_CODECHANGE "
            strSQL = strSQL & "WHERE VALDARIX_01_CODENO = 'NEL10C43' AND "
            strSQL = strSQL & "VALDARIX_01_CODENOS IS NULL AND "
            strSQL = strSQL & "VALDARIX_01_CODEVAL IN (" & strTel18Data & ")"
            m_objADOCn2.Execute(strSQL)

            strSQL = ""
            ' Rewrites one stored value under NEL10C27 to another; rows under other code numbers
            ' holding the same value are left alone.
            strSQL = strSQL & "UPDATE VALDARIX_01_CODECHANGE SET "
            strSQL = strSQL & "VALDARIX_01_CODEVAL = '720922' "
            strSQL = strSQL & "WHERE VALDARIX_01_CODENO = 'NEL10C27' AND "
            strSQL = strSQL & "VALDARIX_01_CODEVAL = '710923'"
            m_objADOCn2.Execute(strSQL)

            ' One UPDATE per dataNEL10Upd entry, fourteen in all, each setting the end value on
            ' rows that match both CODENO and CODEVAL.
            For lngLoop = 0 To dataNEL10Upd.Count - 1

                strSQL = ""
                strSQL = strSQL & "UPDATE VALDARIX_01_CODECHANGE SET "
                strSQL = strSQL & "VALDARIX_01_TEKIYOENDYMD = '20160331' "
                strSQL = strSQL & "WHERE VALDARIX_01_CODENO = '" & dataNEL10Upd(lngLoop).strCODENO & "' AND "
                strSQL = strSQL & "VALDARIX_01_CODEVAL = '" & dataNEL10Upd(lngLoop).strCODEVAL & "' "
                m_objADOCn2.Execute(strSQL)
            Next

        Catch ex As Exception
            '１：トランザクション終了
            m_objADOCn1.RollbackTrans()
            '１：トランザクション終了
            m_objADOCn2.RollbackTrans()

            'DB切断・終了
            m_objADOCn1.Close()
            m_objADOCn2.Close()

            ' Both connections have been rolled back and closed by this point, so this routine
            ' needs m_objADOCn1 open with a transaction begun beforehand; the message is logged
            ' and End stops the process.
            Call WriteErrLog("異常終了：" & ex.Message)

            End
        End Try

    End Sub


    '-- D0030_DB_Update--
    '   D0030_CHECKを更新
    '-------------------------------------------------------------------------------
    Private Sub D0030_DB_Update()

        Dim objRecordSet As ADODB.Recordset
        Dim strSQL As String = String.Empty
        Dim lngLoop As Integer

        Try
            'DB接続
            DBOpen("ErrChkS.mdb", 3)
            'トランザクション開始
            m_objADOCn3.BeginTrans()


            '更新データチェック
            objRecordSet = New ADODB.Recordset

            strSQL = ""
            strSQL = strSQL & "SELECT * From D0030_CHECK "
            ' Looks for the first dataListUpd row with its start value; if that row exists the
            ' routine returns before any insert or update, so a second run does not copy the
            ' groups again.
            strSQL = strSQL & "WHERE KSKBTNO = '" & dataListUpd(0).strKSKBTNO & "' AND "
            strSQL = strSQL & "RECSBT = '" & dataListUpd(0).strRECSBT & "' AND "
            strSQL = strSQL & "ITEMPOS = " & dataListUpd(0).intITEMPOS & " AND "
            strSQL = strSQL & "YUKOSTRYMD = " & dataListUpd(0).intYUKOSTRYMD
            objRecordSet.Open(strSQL, m_objADOCn3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If objRecordSet.EOF = False Then
                Exit Sub
            End If

            ' For each of the 34 dataListIns groups, the copy runs first and the closing UPDATE
            ' second.
            For lngLoop = 0 To dataListIns.Count - 1

                '追加データ作成
                strSQL = ""
                strSQL = strSQL & "INSERT INTO D0030_CHECK "
                strSQL = strSQL & "("
                strSQL = strSQL & "KSKBTNO, "
                strSQL = strSQL & "RECSBT, "
                strSQL = strSQL & "ITEMPOS, "
                strSQL = strSQL & "YUKOSTRYMD, "
                strSQL = strSQL & "YUKOENDYMD, "
                strSQL = strSQL & "ITEMNM,"
                strSQL = strSQL & "ZERONULLFLG, "
                strSQL = strSQL & "ZERONULLREIGAI, "
                strSQL = strSQL & "HISSUCHK, "
                strSQL = strSQL & "CASECHKPOS, "
                strSQL = strSQL & "CASECHKCD, "
                strSQL = strSQL & "CASECHKCDREIGAI, "
                strSQL = strSQL & "HISSUCHK2,"
                strSQL = strSQL & "CASECHK2POS,"
                strSQL = strSQL & "CASECHK2CD, "
                strSQL = strSQL & "CASECHK2FUGO, "
                strSQL = strSQL & "KETACHKMIN, "
                strSQL = strSQL & "KETACHKMAX, "
                strSQL = strSQL & "ZOKUSEICHK, "
                strSQL = strSQL & "MINUSFLG, "
                strSQL = strSQL & "HANICHKMIN, "
                strSQL = strSQL & "HANICHKMAX, "
                strSQL = strSQL & "HANICHKREIGAI, "
                strSQL = strSQL & "CDCHK, "
                strSQL = strSQL & "DATECHK, "
                strSQL = strSQL & "COMPARECHK, "
                strSQL = strSQL & "KETSVCCDCHK, "
                strSQL = strSQL & "RFTNGAKUCHK, "
                strSQL = strSQL & "YOBI1, "
                strSQL = strSQL & "YOBI2, "
                strSQL = strSQL & "YOBI3, "
                strSQL = strSQL & "YOBI4, "
                strSQL = strSQL & "YOBI5, "
                strSQL = strSQL & "USERID, "
                strSQL = strSQL & "REGDATE, "
                strSQL = strSQL & "UPDDATE"
                strSQL = strSQL & ") "
                strSQL = strSQL & "SELECT "
                strSQL = strSQL & "KSKBTNO, "
                strSQL = strSQL & "RECSBT, "
                strSQL = strSQL & "ITEMPOS, "
                ' New copies get the fixed new start value in place of the old one, so they fail
                ' this entry's YUKOSTRYMD condition and the UPDATE that follows does not touch
                ' them.
                strSQL = strSQL & "20160401, "     '追加
                ' YUKOENDYMD is copied from the old row before the next statement overwrites it,
                ' so the new row inherits the old end value; running the two statements in the
                ' other order would give the copies the closing value instead.
                strSQL = strSQL & "YUKOENDYMD, "
                strSQL = strSQL & "ITEMNM, "
                strSQL = strSQL & "ZERONULLFLG, "
                strSQL = strSQL & "ZERONULLREIGAI, "
                strSQL = strSQL & "HISSUCHK, "
                strSQL = strSQL & "CASECHKPOS, "
                strSQL = strSQL & "CASECHKCD, "
                strSQL = strSQL & "CASECHKCDREIGAI, "
                strSQL = strSQL & "HISSUCHK2, "
                strSQL = strSQL & "CASECHK2POS, "
                strSQL = strSQL & "CASECHK2CD, "
                strSQL = strSQL & "CASECHK2FUGO, "
                strSQL = strSQL & "KETACHKMIN, "
                strSQL = strSQL & "KETACHKMAX, "
                strSQL = strSQL & "ZOKUSEICHK, "
                strSQL = strSQL & "MINUSFLG, "
                strSQL = strSQL & "HANICHKMIN, "
                strSQL = strSQL & "HANICHKMAX, "
                strSQL = strSQL & "HANICHKREIGAI, "
                strSQL = strSQL & "CDCHK, "
                strSQL = strSQL & "DATECHK, "
                strSQL = strSQL & "COMPARECHK, "
                strSQL = strSQL & "KETSVCCDCHK, "
                strSQL = strSQL & "RFTNGAKUCHK, "
                strSQL = strSQL & "YOBI1, "
                strSQL = strSQL & "YOBI2, "
                strSQL = strSQL & "YOBI3, "
                strSQL = strSQL & "YOBI4, "
                strSQL = strSQL & "YOBI5, "
                strSQL = strSQL & "USERID, "
                ' REGDATE and UPDDATE of each copy take a fixed timestamp instead of the source
                ' row's values, while USERID is carried over.
                strSQL = strSQL & "#2016/03/31 00:00:00#, "            '追加
                strSQL = strSQL & "#2016/03/31 00:00:00# "             '追加
                strSQL = strSQL & "FROM D0030_CHECK "
                ' Matches on group key and old start value without ITEMPOS, so one statement
                ' copies every item position in the group, e.g. the D111/01 entry copies all D111
                ' rows with RECSBT 01 and that start value; RECSBT is compared as text, so the
                ' FK11 entries match only rows stored as '1' or '2'.
                strSQL = strSQL & "WHERE KSKBTNO = '" & dataListIns(lngLoop).strKSKBTNO & "' AND "
                strSQL = strSQL & "RECSBT = '" & dataListIns(lngLoop).strRECSBT & "' AND "
                strSQL = strSQL & "YUKOSTRYMD = " & dataListIns(lngLoop).intYUKOSTRYMD
                m_objADOCn3.Execute(strSQL)


                strSQL = ""
                strSQL = strSQL & "UPDATE D0030_CHECK SET "
                ' Closes the old rows by setting their end value; the condition on the old start
                ' value keeps the copies just inserted unchanged.
                strSQL = strSQL & "YUKOENDYMD = 20160331, "
                strSQL = strSQL & "UPDDATE = #2016/03/31 00:00:00# "
                strSQL = strSQL & "WHERE KSKBTNO = '" & dataListIns(lngLoop).strKSKBTNO & "' AND "
                strSQL = strSQL & "RECSBT = '" & dataListIns(lngLoop).strRECSBT & "' AND "
                strSQL = strSQL & "YUKOSTRYMD =" & dataListIns(lngLoop).intYUKOSTRYMD
                m_objADOCn3.Execute(strSQL)

            Next


            ' Runs after every copy exists, so entries keyed on the new start value find the
            ' copied rows; 45 statements, each setting ZOKUSEICHK and UPDDATE on one key.
            For lngLoop = 0 To dataListUpd.Count - 1

                '更新データ作成
                strSQL = ""
                strSQL = strSQL & "UPDATE D0030_CHECK SET "
                strSQL = strSQL & "ZOKUSEICHK = 'KES', "
                strSQL = strSQL & "UPDDATE =#2016/03/31 00:00:00# "
                strSQL = strSQL & "WHERE KSKBTNO = '" & dataListUpd(lngLoop).strKSKBTNO & "' AND "
                strSQL = strSQL & "RECSBT = '" & dataListUpd(lngLoop).strRECSBT & "' AND "
                strSQL = strSQL & "ITEMPOS =" & dataListUpd(lngLoop).intITEMPOS & "AND "
                strSQL = strSQL & "YUKOSTRYMD = " & dataListUpd(lngLoop).intYUKOSTRYMD
                m_objADOCn3.Execute(strSQL)
            Next

            ' Writes each list into CDCHK as a single text value, e.g. the B1B1 entry stores
            ' 11,12,13,14,15,16,17,23 in its ITEMPOS 19 row.
            For lngLoop = 0 To dataListUpd2.Count - 1

                '更新データ作成
                strSQL = ""
                strSQL = strSQL & "UPDATE D0030_CHECK SET "
                strSQL = strSQL & "CDCHK = '" & dataListUpd2(lngLoop).strCDCHK & "',"
                strSQL = strSQL & "UPDDATE =#2016/03/31 00:00:00# "
                strSQL = strSQL & "WHERE KSKBTNO = '" & dataListUpd2(lngLoop).strKSKBTNO & "' AND "
                strSQL = strSQL & "RECSBT = '" & dataListUpd2(lngLoop).strRECSBT & "' AND "
                strSQL = strSQL & "ITEMPOS =" & dataListUpd2(lngLoop).intITEMPOS & " AND "
                strSQL = strSQL & "YUKOSTRYMD = " & dataListUpd2(lngLoop).intYUKOSTRYMD
                m_objADOCn3.Execute(strSQL)
            Next

        Catch ex As Exception
            '１：トランザクション終了
            m_objADOCn1.RollbackTrans()
            '１：トランザクション終了
            m_objADOCn2.RollbackTrans()
            '１：トランザクション終了
            m_objADOCn3.RollbackTrans()

            'DB切断・終了
            m_objADOCn1.Close()
            m_objADOCn2.Close()
            m_objADOCn3.Close()

            ' All three connections are rolled back and closed before logging, so this routine
            ' needs connections 1 and 2 opened with transactions begun; End then stops the process
            ' without any commit.
            Call WriteErrLog("異常終了：" & ex.Message)

            End
        End Try

    End Sub


End Module
