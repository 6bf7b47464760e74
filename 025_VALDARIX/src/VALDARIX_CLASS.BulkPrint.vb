Imports Scripting
Imports System.Data

Partial Public Class VALDARIX_CLASS

    ''' <summary>
    ''' 明細書印刷システムメイン処理
    ''' </summary>
    Public Function PrintCsvA(ByVal strCsvFileFullPass As String,
                              ByVal lngPrintMode As Integer,
                              ByVal strPrintName As Object) As Integer


        '印刷モード
        VALDARIX_LOG.g_PrintMode = lngPrintMode

        '処理開始メッセージ
        VALDARIX_LOG.PrintLogStart("明細書印刷処理システム")

        'ファイルを物理削除処理
        If DeleteFile() = False Then
            ' Each step shows and logs its own error before returning False, so only -1 is passed
            ' up here.
            Return -1
        End If

        'ファイルを読み込む処理
        If ReadFile(strCsvFileFullPass) = False Then
            ' ReadFile closes its own file and, where opened, its connection on each failure path,
            ' and it shows and logs its own message, so nothing more is done here.
            Return -1
        End If

        'コードチェック（情報チェック）
        If VALDARIX_COMFUNC.CCA_CodeChange_Information() = False Then
            ' On success ReadFile leaves the database connection open, so each step between it and
            ' CreatCsvFile closes the connection when it fails.
            VALDARIX_DATABASE.CloseDB()
            Return -1
        End If

        'DB検索キー設定
        If VALDARIX_COMFUNC.CCA_SetSearchkey() = False Then
            VALDARIX_DATABASE.CloseDB()
            Return -1
        End If

        '印刷用中間CSVファイルを出力処理
        If CreatCsvFile() = False Then
            ' CreatCsvFile is where the connection opened by ReadFile is closed after the
            ' generators have run.
            Return -1
        End If

        'カプセル化ＸＭＬファイルを作成処理
        If CreatXmlFile() = False Then
            ' CreatXmlFile leaves the capsule file path in strCapXmlFileName, which PrintOrPreview
            ' reads next, so the two must run in this order.
            Return -1
        End If

        '印刷、プレビュー処理
        If PrintOrPreview(lngPrintMode, strPrintName) = False Then
            Return -1
        End If

        '処理終了メッセージ
        VALDARIX_LOG.PrintLogEnd("明細書印刷処理システム")

        ' These resets run only after a successful print. The early returns above leave the shared
        ' state as it is.
        arr_KeyValue = Nothing

        ' The three VALDARIX_COMFUNC caches are emptied so the next call starts with no entries
        ' from this file.
        VALDARIX_COMFUNC.save_SearchKey.Clear()
        VALDARIX_COMFUNC.save_CodeChange.Clear()
        VALDARIX_COMFUNC.save_SameCode.Clear()

        ' Array.Clear keeps each array's length. Every arr_csv slot becomes Nothing until the next
        ' ReadFile assigns it again.
        Array.Clear(arr_csv, 0, arr_csv.Length) '変数クリア
        ' Every arr_ID element goes back to its default, with no report ID, no template name and
        ' zero counts, so the next run's slots start from zero.
        Array.Clear(arr_ID, 0, arr_ID.Length) '変数クリア

        Return 0

    End Function

    ''' <summary>
    ''' ファイルを物理削除処理
    ''' </summary>
    Public Function DeleteFile() As Boolean

        ' Removes the previous run's outputs. CreatCsvFile appends to VALDARIX_C.csv whenever it
        ' exists, and CreatXmlFile copies all of that file into the XML.
        On Error GoTo ERR_DeleteFile

        ' Both outputs are in FileS\Work under the startup folder. CreatCsvFile and CreatXmlFile
        ' write to the same two paths.
        Dim strXmlFile As String = System.Windows.Forms.Application.StartupPath & "\FileS\Work\VALDARIX_X.xml"
        Dim strCsvFile As String = System.Windows.Forms.Application.StartupPath & "\FileS\Work\VALDARIX_C.csv"
        Dim objFso As New Scripting.FileSystemObject

        If objFso.FileExists(strXmlFile) Then
            ' With False, a read-only file is not forced. FileSystemObject then raises an error,
            ' and On Error sends control to ERR_DeleteFile.
            objFso.DeleteFile(strXmlFile, False)
            If Err.Number <> 0 And Not (Err.Number = 53) Then
                Err.Clear()
                GoTo ERR_DeleteFile
            End If
        End If

        If objFso.FileExists(strCsvFile) Then
            objFso.DeleteFile(strCsvFile, False)
            If Err.Number <> 0 And Not (Err.Number = 53) Then
                Err.Clear()
                GoTo ERR_DeleteFile
            End If
        End If

        objFso = Nothing
        Return True

' Reached by any error in the deletes, and returns False through the function name.
ERR_DeleteFile:

        objFso = Nothing
        ' Assigning to the function name sets the return value. The function ends after the log
        ' call without an explicit Return.
        DeleteFile = False
        MsgBox("NEL10E0003:物理削除処理に失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("ファイルを物理削除処理", "NEL10E0003", "物理削除処理に失敗しました。")

    End Function

    ''' <summary>
    ''' ファイルを読み込む処理
    ''' </summary>
    Public Function ReadFile(ByVal strCsvFileName As String) As Boolean

        ' Groups every data record of the CSV by report ID into arr_csv and counts the records per
        ' record kind in arr_ID. Returns False after showing its own message.
        On Error GoTo ERR_ReadFile

        ' Used only for the existence check and released straight after it.
        Dim objFso As New Scripting.FileSystemObject
        Dim strOneLine As String
        Dim FNum_R As Short
        Dim strKeyCode As String
        Dim blnEnd As Boolean
        ' Maps a report ID to its arr_ID slot. The index is kept as a string and converted with
        ' CInt on each lookup.
        Dim dicReportIdx As New Dictionary(Of String, String)
        Dim intIdx As Integer
        Dim arrPCSM01() As String
        Dim arrPCSR01() As String
        Dim arrPCST01() As String
        Dim arrPCST02() As String
        Dim arrPCST03() As String
        Dim arrPCST04() As String
        Dim arrPCST05() As String
        Dim arrPCST06() As String
        Dim arrPCST07() As String
        Dim arrPCST08() As String
        Dim arrPCST09() As String
        Dim arrPCST10() As String
        Dim arrPCST11() As String
        Dim arrPCST12() As String
        Dim arrPCST13() As String
        Dim arrPCST14() As String
        Dim arrPCST15() As String
        Dim arrPCST16() As String
        Dim arrPCST17() As String
        Dim arrPCST18() As String
        Dim arrPCST19() As String
        Dim arrPCST21() As String
        Dim arrPCST22() As String
        Dim arrPCRK01() As String
        Dim arrPCSM02() As String
        Dim arrPCSM03() As String
        Dim arrPCSM04() As String
        Dim arrPCSR02() As String
        Dim arrPCSR03() As String
        Dim arrPCST20() As String
        Dim arrPCST50() As String
        Dim arrPCST51() As String
        Dim arrPCST23() As String
        Dim arrPCST24() As String
        Dim arrPCST25() As String
        Dim arrPCST26() As String
        Dim arrPCST27() As String
        Dim arrPCST28() As String
        Dim arrPCRK02() As String
        Dim arrPCSR04() As String
        Dim arrPCSR05() As String
        Dim arrPCST52() As String
        Dim arrPCST53() As String
        Dim arrPCST29() As String
        ' Maps a search key to its report ID. A repeated key skips the database, so each distinct
        ' key is queried once per call.
        Dim dicKeyReport As New Dictionary(Of String, String)

        ' Slots are filled from 0 on every call. In split mode InitialDataP clears arr_ID between
        ' chunks.
        lngIdCount = 0

        ' An upper bound of -1 gives an empty array, so the first ReDim Preserve to UBound + 1
        ' makes exactly one element, at index 0.
        ReDim arrPCSM01(-1)
        ReDim arrPCSR01(-1)
        ReDim arrPCST01(-1)
        ReDim arrPCST02(-1)
        ReDim arrPCST03(-1)
        ReDim arrPCST04(-1)
        ReDim arrPCST05(-1)
        ReDim arrPCST06(-1)
        ReDim arrPCST07(-1)
        ReDim arrPCST08(-1)
        ReDim arrPCST09(-1)
        ReDim arrPCST10(-1)
        ReDim arrPCST11(-1)
        ReDim arrPCST12(-1)
        ReDim arrPCST13(-1)
        ReDim arrPCST14(-1)
        ReDim arrPCST15(-1)
        ReDim arrPCST16(-1)
        ReDim arrPCST17(-1)
        ReDim arrPCST18(-1)
        ReDim arrPCST19(-1)
        ReDim arrPCST21(-1)
        ReDim arrPCST22(-1)
        ReDim arrPCRK01(-1)
        ReDim arrPCSM02(-1)
        ReDim arrPCSM03(-1)
        ReDim arrPCSM04(-1)
        ReDim arrPCSR02(-1)
        ReDim arrPCSR03(-1)
        ReDim arrPCST20(-1)
        ReDim arrPCST50(-1)
        ReDim arrPCST51(-1)
        ReDim arrPCST23(-1)
        ReDim arrPCST24(-1)
        ReDim arrPCST25(-1)
        ReDim arrPCST26(-1)
        ReDim arrPCST27(-1)
        ReDim arrPCST28(-1)
        ReDim arrPCRK02(-1)
        ReDim arrPCSR04(-1)
        ReDim arrPCSR05(-1)
        ReDim arrPCST52(-1)
        ReDim arrPCST53(-1)
        ReDim arrPCST29(-1)

        '指定ファイルの存在チェック
        If objFso.FileExists(strCsvFileName) = False Then
            ' Checked before the database is opened, so this path has nothing to close.
            MsgBox("NEL10E0001:指定したCSVファイル「" & strCsvFileName & "」が存在しません。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("ファイルを読み込む処理", "NEL10E0001", "指定したCSVファイル「" & strCsvFileName & "」が存在しません。")
            Return False
        End If
        objFso = Nothing

        '拡張子チェック
        If UCase(Right(strCsvFileName, 3)) <> "CSV" Then
            MsgBox("NEL10E0002:指定したファイルはＣＳＶファイルではありません。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("ファイルを読み込む処理", "NEL10E0002", "指定したファイルはＣＳＶファイルではありません。")
            Return False
        End If

        ' FreeFile gives the next unused file number for the locked FileOpen that follows.
        FNum_R = FreeFile()
        ' LockReadWrite keeps other processes off the file while it is read. The handler reports
        ' error 70 as an open failure.
        FileOpen(FNum_R, strCsvFileName, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

        blnEnd = False

        ' These three empty strings and blnDbOpen are handed to OpenDB. None of them is read again
        ' in this function.
        Dim strDbName As String = ""
        Dim strDbUser As String = ""
        Dim strDbPass As String = ""
        Dim strKey As String
        Dim blnFind As Boolean
        Dim strReportId As String
        Dim blnDbOpen As Boolean = False

        'DB接続
        If VALDARIX_DATABASE.OpenDB(strDbName, strDbUser, strDbPass, blnDbOpen) = False Then
            ' The CSV is already open and locked at this point, so it is closed before returning.
            FileClose(FNum_R)
            Return False
        End If

        ' strReportId carries over between lines, but every type "2" line sets it again, from the
        ' cache or from GetDbData, before storing the line.
        strReportId = ""
        Do Until EOF(FNum_R)
            ' LineInput returns one line without its line terminator.
            strOneLine = LineInput(FNum_R)

            ' Field 0 is the record type. Only type "2" lines are grouped, and all other lines are
            ' skipped.
            strKeyCode = VALDARIX_COMFUNC.CCA_Split(strOneLine, 0)

            'レコード種別が"2:内容データ"の場合
            If strKeyCode = "2" Then
                ' Every key field is cleared first, so nothing from the previous line leaks into
                ' this one. Form type and date stay Nothing unless the branches below set them.
                arr_KeyValue.VALDARIX_02_KOKANSIKIBETU = Nothing
                ' Field 2, field 3 and field 4 go into arr_KeyValue, where the key building below
                ' and GetDbData both read them.
                arr_KeyValue.VALDARIX_02_KOKANSIKIBETU = VALDARIX_COMFUNC.CCA_Split(strOneLine, 2)
                arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = Nothing
                arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = VALDARIX_COMFUNC.CCA_Split(strOneLine, 3)
                arr_KeyValue.VALDARIX_02_RECODESYUBETU = Nothing
                arr_KeyValue.VALDARIX_02_RECODESYUBETU = VALDARIX_COMFUNC.CCA_Split(strOneLine, 4)
                arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU = Nothing
                arr_KeyValue.VALDARIX_02_TEKIYOYMD = Nothing

                ' The form type (field 9) is read only for E751 with J611 and for B731 with K611.
                ' The date (field 5) is read only for E751 with J611 and form type 1801.
                Select Case arr_KeyValue.VALDARIX_02_KOKANSIKIBETU
                    Case "E751"
                        If arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "J611" Then
                            ' Only form type 1801 also reads a date, which then becomes part of
                            ' both the key and the query.
                            arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU = VALDARIX_COMFUNC.CCA_GetItem(strOneLine, 9, True)
                            Select Case arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU
                                Case "1801"
                                    arr_KeyValue.VALDARIX_02_TEKIYOYMD = VALDARIX_COMFUNC.CCA_GetItem(strOneLine, 5, True)
                            End Select
                        End If
                    Case "B731"
                        If arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "K611" Then
                            arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU = VALDARIX_COMFUNC.CCA_GetItem(strOneLine, 9, True)
                        End If
                End Select

                '検索キー作成
                If arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU = "1801" Then
                    ' For example, E751 with J611, form type 1801 and date 202404 give the key
                    ' E751J6111801202404.
                    strKey = arr_KeyValue.VALDARIX_02_KOKANSIKIBETU & arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU & arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU & arr_KeyValue.VALDARIX_02_TEKIYOYMD
                Else
                    ' Unset parts add nothing, because Nothing concatenates as an empty string.
                    ' B731 with K311 and no form type gives B731K311.
                    strKey = arr_KeyValue.VALDARIX_02_KOKANSIKIBETU & arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU & arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU
                End If

                ' For E751 with J312 or J321, and for B731 with K311 or K321, record kind "03"
                ' gets its own key. GetDbData adds the same condition, and both must change
                ' together or cached and queried IDs disagree.
                If arr_KeyValue.VALDARIX_02_KOKANSIKIBETU = "E751" And (arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "J312" Or arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "J321") And arr_KeyValue.VALDARIX_02_RECODESYUBETU = "03" Then
                    strKey &= arr_KeyValue.VALDARIX_02_RECODESYUBETU
                End If

                If arr_KeyValue.VALDARIX_02_KOKANSIKIBETU = "B731" And (arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "K311" Or arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "K321") And arr_KeyValue.VALDARIX_02_RECODESYUBETU = "03" Then
                    strKey &= arr_KeyValue.VALDARIX_02_RECODESYUBETU
                End If

                ' blnFind stays False for the first line, because the cache is empty until
                ' lngIdCount reaches 1.
                blnFind = False

                '既に取得済みの帳票IDか
                If lngIdCount >= 1 Then
                    If dicKeyReport.ContainsKey(strKey) Then
                        blnFind = True
                        strReportId = dicKeyReport(strKey)
                        ' dicReportIdx maps a report ID to its arr_ID slot, held as a string.
                        ' Several keys can share one report ID, and they then share one slot and
                        ' its counts.
                        intIdx = CInt(dicReportIdx(strReportId))
                        ' Only kinds "01" to "05" are counted. Lines of any other kind are still
                        ' stored below.
                        Select Case arr_KeyValue.VALDARIX_02_RECODESYUBETU
                            Case "01"
                                arr_ID(intIdx).D1COUNT += 1
                            Case "02"
                                arr_ID(intIdx).D2COUNT += 1
                            Case "03"
                                arr_ID(intIdx).D3COUNT += 1
                            Case "04"
                                arr_ID(intIdx).D4COUNT += 1
                            Case "05"
                                arr_ID(intIdx).D5COUNT += 1
                        End Select
                    End If
                End If

                'DBから帳票IDを取得
                If Not blnFind Then
                    ' GetDbData reads the values just stored in arr_KeyValue, so this call must
                    ' come after this line's key fields are set.
                    strReportId = GetDbData()
                    ' "-1" ends reading. A missing match has already been reported by GetDbData,
                    ' while a failed query returns "-1" without a message of its own.
                    If strReportId = "-1" Then
                        ' Setting ReadFile and calling Exit Function returns False without going
                        ' through the handler, so no second message is shown.
                        ReadFile = False
                        VALDARIX_DATABASE.CloseDB()
                        FileClose(FNum_R)
                        Exit Function
                    End If

                    ' The new key is cached with its report ID, so later lines with the same key
                    ' take the cached branch above.
                    If Not dicKeyReport.ContainsKey(strKey) Then
                        dicKeyReport.Add(strKey, strReportId)
                        ' A report ID that is new to this call gets the next free slot, at index
                        ' lngIdCount.
                        If Not dicReportIdx.ContainsKey(strReportId) Then
                            dicReportIdx.Add(strReportId, CStr(lngIdCount))
                            ' The 25th distinct ID (lngIdCount = 24) grows arr_ID to 0..24, and
                            ' each further ID adds one more slot.
                            If lngIdCount > 23 Then
                                ReDim Preserve arr_ID(UBound(arr_ID) + 1)
                            End If
                            ' New slots start with zero counts, because new array elements are
                            ' zero-filled and InitialDataP clears used slots between chunks.
                            arr_ID(lngIdCount).VALDARIX_02_REPORTID = strReportId
                            ' The line that creates the slot is counted at once, for kinds "01" to
                            ' "05".
                            Select Case arr_KeyValue.VALDARIX_02_RECODESYUBETU
                                Case "01"
                                    arr_ID(lngIdCount).D1COUNT += 1
                                Case "02"
                                    arr_ID(lngIdCount).D2COUNT += 1
                                Case "03"
                                    arr_ID(lngIdCount).D3COUNT += 1
                                Case "04"
                                    arr_ID(lngIdCount).D4COUNT += 1
                                Case "05"
                                    arr_ID(lngIdCount).D5COUNT += 1
                            End Select
                            ' After the loop, lngIdCount is the number of distinct report IDs, and
                            ' it is the bound that CreatCsvFile and CreatXmlFile loop over.
                            lngIdCount += 1
                        Else
                            ' A different key that maps to a report ID already seen adds its line
                            ' to that existing slot.
                            intIdx = CInt(dicReportIdx(strReportId))
                            Select Case arr_KeyValue.VALDARIX_02_RECODESYUBETU
                                Case "01"
                                    arr_ID(intIdx).D1COUNT += 1
                                Case "02"
                                    arr_ID(intIdx).D2COUNT += 1
                                Case "03"
                                    arr_ID(intIdx).D3COUNT += 1
                                Case "04"
                                    arr_ID(intIdx).D4COUNT += 1
                                Case "05"
                                    arr_ID(intIdx).D5COUNT += 1
                            End Select
                        End If
                    End If
                End If

                '帳票ID毎にレコードを格納
                Select Case strReportId
                    Case "PCSM01"
                        ' ReDim Preserve allocates an array one element longer and copies the old
                        ' contents, so each append copies all earlier lines for that ID.
                        ReDim Preserve arrPCSM01(UBound(arrPCSM01) + 1)
                        ' After the grow, UBound is the new last index: 0 for the first line and 1
                        ' for the second.
                        arrPCSM01(UBound(arrPCSM01)) = strOneLine
                    Case "PCSM02"
                        ReDim Preserve arrPCSM02(UBound(arrPCSM02) + 1)
                        arrPCSM02(UBound(arrPCSM02)) = strOneLine
                    Case "PCSM03"
                        ReDim Preserve arrPCSM03(UBound(arrPCSM03) + 1)
                        arrPCSM03(UBound(arrPCSM03)) = strOneLine
                    Case "PCSM04"
                        ReDim Preserve arrPCSM04(UBound(arrPCSM04) + 1)
                        arrPCSM04(UBound(arrPCSM04)) = strOneLine
                    Case "PCSR01"
                        ReDim Preserve arrPCSR01(UBound(arrPCSR01) + 1)
                        arrPCSR01(UBound(arrPCSR01)) = strOneLine
                    Case "PCSR02"
                        ReDim Preserve arrPCSR02(UBound(arrPCSR02) + 1)
                        arrPCSR02(UBound(arrPCSR02)) = strOneLine
                    Case "PCSR03"
                        ReDim Preserve arrPCSR03(UBound(arrPCSR03) + 1)
                        arrPCSR03(UBound(arrPCSR03)) = strOneLine
                    Case "PCST01"
                        ReDim Preserve arrPCST01(UBound(arrPCST01) + 1)
                        arrPCST01(UBound(arrPCST01)) = strOneLine
                    Case "PCST02"
                        ReDim Preserve arrPCST02(UBound(arrPCST02) + 1)
                        arrPCST02(UBound(arrPCST02)) = strOneLine
                    Case "PCST03"
                        ReDim Preserve arrPCST03(UBound(arrPCST03) + 1)
                        arrPCST03(UBound(arrPCST03)) = strOneLine
                    Case "PCST04"
                        ReDim Preserve arrPCST04(UBound(arrPCST04) + 1)
                        arrPCST04(UBound(arrPCST04)) = strOneLine
                    Case "PCST05"
                        ReDim Preserve arrPCST05(UBound(arrPCST05) + 1)
                        arrPCST05(UBound(arrPCST05)) = strOneLine
                    Case "PCST06"
                        ReDim Preserve arrPCST06(UBound(arrPCST06) + 1)
                        arrPCST06(UBound(arrPCST06)) = strOneLine
                    Case "PCST07"
                        ReDim Preserve arrPCST07(UBound(arrPCST07) + 1)
                        arrPCST07(UBound(arrPCST07)) = strOneLine
                    Case "PCST08"
                        ReDim Preserve arrPCST08(UBound(arrPCST08) + 1)
                        arrPCST08(UBound(arrPCST08)) = strOneLine
                    Case "PCST09"
                        ReDim Preserve arrPCST09(UBound(arrPCST09) + 1)
                        arrPCST09(UBound(arrPCST09)) = strOneLine
                    Case "PCST10"
                        ReDim Preserve arrPCST10(UBound(arrPCST10) + 1)
                        arrPCST10(UBound(arrPCST10)) = strOneLine
                    Case "PCST11"
                        ReDim Preserve arrPCST11(UBound(arrPCST11) + 1)
                        arrPCST11(UBound(arrPCST11)) = strOneLine
                    Case "PCST12"
                        ReDim Preserve arrPCST12(UBound(arrPCST12) + 1)
                        arrPCST12(UBound(arrPCST12)) = strOneLine
                    Case "PCST13"
                        ReDim Preserve arrPCST13(UBound(arrPCST13) + 1)
                        arrPCST13(UBound(arrPCST13)) = strOneLine
                    Case "PCST14"
                        ReDim Preserve arrPCST14(UBound(arrPCST14) + 1)
                        arrPCST14(UBound(arrPCST14)) = strOneLine
                    Case "PCST15"
                        ReDim Preserve arrPCST15(UBound(arrPCST15) + 1)
                        arrPCST15(UBound(arrPCST15)) = strOneLine
                    Case "PCST16"
                        ReDim Preserve arrPCST16(UBound(arrPCST16) + 1)
                        arrPCST16(UBound(arrPCST16)) = strOneLine
                    Case "PCST17"
                        ReDim Preserve arrPCST17(UBound(arrPCST17) + 1)
                        arrPCST17(UBound(arrPCST17)) = strOneLine
                    Case "PCST18"
                        ReDim Preserve arrPCST18(UBound(arrPCST18) + 1)
                        arrPCST18(UBound(arrPCST18)) = strOneLine
                    Case "PCST19"
                        ReDim Preserve arrPCST19(UBound(arrPCST19) + 1)
                        arrPCST19(UBound(arrPCST19)) = strOneLine
                    Case "PCST20"
                        ReDim Preserve arrPCST20(UBound(arrPCST20) + 1)
                        arrPCST20(UBound(arrPCST20)) = strOneLine
                    ' IDs are matched as exact strings, so the order of these cases has no effect.
                    Case "PCST50"
                        ReDim Preserve arrPCST50(UBound(arrPCST50) + 1)
                        arrPCST50(UBound(arrPCST50)) = strOneLine
                    Case "PCST51"
                        ReDim Preserve arrPCST51(UBound(arrPCST51) + 1)
                        arrPCST51(UBound(arrPCST51)) = strOneLine
                    Case "PCST21"
                        ReDim Preserve arrPCST21(UBound(arrPCST21) + 1)
                        arrPCST21(UBound(arrPCST21)) = strOneLine
                    Case "PCST22"
                        ReDim Preserve arrPCST22(UBound(arrPCST22) + 1)
                        arrPCST22(UBound(arrPCST22)) = strOneLine
                    Case "PCST23"
                        ReDim Preserve arrPCST23(UBound(arrPCST23) + 1)
                        arrPCST23(UBound(arrPCST23)) = strOneLine
                    Case "PCST24"
                        ReDim Preserve arrPCST24(UBound(arrPCST24) + 1)
                        arrPCST24(UBound(arrPCST24)) = strOneLine
                    Case "PCST25"
                        ReDim Preserve arrPCST25(UBound(arrPCST25) + 1)
                        arrPCST25(UBound(arrPCST25)) = strOneLine
                    Case "PCST26"
                        ReDim Preserve arrPCST26(UBound(arrPCST26) + 1)
                        arrPCST26(UBound(arrPCST26)) = strOneLine
                    Case "PCRK01"
                        ReDim Preserve arrPCRK01(UBound(arrPCRK01) + 1)
                        arrPCRK01(UBound(arrPCRK01)) = strOneLine
                    Case "PCST27"
                        ReDim Preserve arrPCST27(UBound(arrPCST27) + 1)
                        arrPCST27(UBound(arrPCST27)) = strOneLine
                    Case "PCST28"
                        ReDim Preserve arrPCST28(UBound(arrPCST28) + 1)
                        arrPCST28(UBound(arrPCST28)) = strOneLine
                    Case "PCRK02"
                        ReDim Preserve arrPCRK02(UBound(arrPCRK02) + 1)
                        arrPCRK02(UBound(arrPCRK02)) = strOneLine
                    Case "PCSR04"
                        ReDim Preserve arrPCSR04(UBound(arrPCSR04) + 1)
                        arrPCSR04(UBound(arrPCSR04)) = strOneLine
                    Case "PCSR05"
                        ReDim Preserve arrPCSR05(UBound(arrPCSR05) + 1)
                        arrPCSR05(UBound(arrPCSR05)) = strOneLine
                    Case "PCST52"
                        ReDim Preserve arrPCST52(UBound(arrPCST52) + 1)
                        arrPCST52(UBound(arrPCST52)) = strOneLine
                    Case "PCST53"
                        ReDim Preserve arrPCST53(UBound(arrPCST53) + 1)
                        arrPCST53(UBound(arrPCST53)) = strOneLine
                    Case "PCST29"
                        ReDim Preserve arrPCST29(UBound(arrPCST29) + 1)
                        arrPCST29(UBound(arrPCST29)) = strOneLine
                End Select

            End If
        Loop

        ' Each report's lines go to its fixed index, so CreatCsvFile can fetch them by the same
        ' int_PC* value. An ID never seen leaves an empty array there, not Nothing.
        arr_csv(int_PCSM01) = arrPCSM01
        arr_csv(int_PCSR01) = arrPCSR01
        arr_csv(int_PCST01) = arrPCST01
        arr_csv(int_PCST02) = arrPCST02
        arr_csv(int_PCST03) = arrPCST03
        arr_csv(int_PCST04) = arrPCST04
        arr_csv(int_PCST05) = arrPCST05
        arr_csv(int_PCST06) = arrPCST06
        arr_csv(int_PCST07) = arrPCST07
        arr_csv(int_PCST08) = arrPCST08
        arr_csv(int_PCST09) = arrPCST09
        arr_csv(int_PCST10) = arrPCST10
        arr_csv(int_PCST11) = arrPCST11
        arr_csv(int_PCST12) = arrPCST12
        arr_csv(int_PCST13) = arrPCST13
        arr_csv(int_PCST14) = arrPCST14
        arr_csv(int_PCST15) = arrPCST15
        arr_csv(int_PCST16) = arrPCST16
        arr_csv(int_PCST17) = arrPCST17
        arr_csv(int_PCST18) = arrPCST18
        arr_csv(int_PCST19) = arrPCST19
        arr_csv(int_PCST21) = arrPCST21
        arr_csv(int_PCST22) = arrPCST22
        arr_csv(int_PCRK01) = arrPCRK01
        arr_csv(int_PCSM02) = arrPCSM02
        arr_csv(int_PCSM03) = arrPCSM03
        arr_csv(int_PCSM04) = arrPCSM04
        arr_csv(int_PCSR02) = arrPCSR02
        arr_csv(int_PCSR03) = arrPCSR03
        arr_csv(int_PCST20) = arrPCST20
        arr_csv(int_PCST50) = arrPCST50
        arr_csv(int_PCST51) = arrPCST51
        arr_csv(int_PCST23) = arrPCST23
        arr_csv(int_PCST24) = arrPCST24
        arr_csv(int_PCST25) = arrPCST25
        arr_csv(int_PCST26) = arrPCST26
        arr_csv(int_PCST27) = arrPCST27
        arr_csv(int_PCST28) = arrPCST28
        arr_csv(int_PCRK02) = arrPCRK02
        arr_csv(int_PCSR04) = arrPCSR04
        arr_csv(int_PCSR05) = arrPCSR05
        arr_csv(int_PCST52) = arrPCST52
        arr_csv(int_PCST53) = arrPCST53
        arr_csv(int_PCST29) = arrPCST29

        ' Only the CSV is closed here. The connection stays open for the code change and search
        ' key steps in PrintCsvA, and CreatCsvFile closes it later.
        FileClose(FNum_R)

        ' Both dictionaries are rebuilt on every call, so nothing cached here carries over to the
        ' next file.
        dicReportIdx = Nothing
        dicKeyReport = Nothing

        Return True

ERR_ReadFile:

        ' Error 70 comes from the locked FileOpen. Any other error gets the generic message with
        ' its number.
        If Err.Number = 70 Then
            MsgBox("NEL10E0004:CSVファイル「" & strCsvFileName & "」のオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("印刷対象CSVファイルを読み込む処理", "NEL10E0004", "CSVファイル「" & strCsvFileName & "」のオープンに失敗しました。")
        Else
            MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
                   MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("印刷対象CSVファイルを読み込む処理", "NEL10E9999", Err.Description)
        End If

        dicReportIdx = Nothing
        dicKeyReport = Nothing
        VALDARIX_DATABASE.CloseDB()
        FileClose(FNum_R)

        Return False

    End Function

    ''' <summary>
    ''' DBから帳票IDを取得
    ''' </summary>
    Public Function GetDbData() As String

        ' Reads the report ID for arr_KeyValue from non-deleted VALDARIX_02_SETINFO rows. Single
        ' quotes are doubled, so a value containing one stays inside its literal.
        On Error GoTo ERR_GetDbData

        ' Receives the query result, of which only VALDARIX_02_REPORTID is selected.
        Dim dtData As New DataTable
        Dim strSql As String = "SELECT VALDARIX_02_REPORTID FROM VALDARIX_02_SETINFO "
        ' For example, E751 and J611 give WHERE VALDARIX_02_DELFLG = 0 AND
        ' VALDARIX_02_KOKANSIKIBETU = 'E751' AND VALDARIX_02_NYURYOKUSIKIBETU ='J611'.
        strSql = strSql & "WHERE VALDARIX_02_DELFLG = 0 AND VALDARIX_02_KOKANSIKIBETU = '" & Replace(arr_KeyValue.VALDARIX_02_KOKANSIKIBETU, "'", "''") & "' "
        strSql = strSql & "AND VALDARIX_02_NYURYOKUSIKIBETU ='" & Replace(arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU, "'", "''") & "' "

        Dim intRet As Integer
        Dim strData As String

        ' Nothing compares equal to "" in Visual Basic. An unset form type therefore skips this
        ' filter, and rows match on the two identifiers alone.
        If arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU <> "" Then
            ' The form type condition is added first, and the date range is added only for 1801.
            strSql = strSql & "AND VALDARIX_02_YOUSIKISYUBETU =  '" & Replace(arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU, "'", "''") & "'"
            Select Case arr_KeyValue.VALDARIX_02_YOUSIKISYUBETU
                Case "1801"
                    ' The date default is also written back to arr_KeyValue. The cache key in
                    ' ReadFile was built earlier and keeps the empty date.
                    If String.IsNullOrEmpty(arr_KeyValue.VALDARIX_02_TEKIYOYMD) Then
                        arr_KeyValue.VALDARIX_02_TEKIYOYMD = "100000"
                    End If
                    ' This is a string comparison of the first six characters. A row applies when
                    ' its start is not after TEKIYOYMD and its end is not before it or is NULL.
                    ' String order matches numeric order only for digit strings of equal length.
                    strSql &= " AND LEFT(VALDARIX_02_TEKIYOSTRYMD, 6) <= '"
                    ' For date 202404 the clause reads LEFT(VALDARIX_02_TEKIYOSTRYMD, 6) <=
                    ' '202404' AND (LEFT(VALDARIX_02_TEKIYOENDYMD, 6) >= '202404' OR
                    ' VALDARIX_02_TEKIYOENDYMD IS NULL). A row ending 20250331 matches because
                    ' '202503' >= '202404'.
                    strSql = strSql & Replace(arr_KeyValue.VALDARIX_02_TEKIYOYMD, "'", "''") & "'"
                    strSql &= " AND (LEFT(VALDARIX_02_TEKIYOENDYMD, 6) >= '"
                    strSql = strSql & Replace(arr_KeyValue.VALDARIX_02_TEKIYOYMD, "'", "''") & "'"
                    ' The parentheses keep the IS NULL test inside the date condition, so it
                    ' cannot widen the whole WHERE clause.
                    strSql &= " OR VALDARIX_02_TEKIYOENDYMD IS NULL)"
            End Select
        End If

        ' Must stay in step with the key suffix built in ReadFile.
        If arr_KeyValue.VALDARIX_02_KOKANSIKIBETU = "E751" And (arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "J312" Or arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "J321") And arr_KeyValue.VALDARIX_02_RECODESYUBETU = "03" Then
            ' Only kind "03" lines of these identifiers are narrowed to rows of that kind. Other
            ' kinds query without the filter.
            strSql = strSql & " AND VALDARIX_02_RECODESYUBETU = '" & Replace(arr_KeyValue.VALDARIX_02_RECODESYUBETU, "'", "''") & "'"
        End If

        If arr_KeyValue.VALDARIX_02_KOKANSIKIBETU = "B731" And (arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "K311" Or arr_KeyValue.VALDARIX_02_NYURYOKUSIKIBETU = "K321") And arr_KeyValue.VALDARIX_02_RECODESYUBETU = "03" Then
            strSql = strSql & " AND VALDARIX_02_RECODESYUBETU = '" & Replace(arr_KeyValue.VALDARIX_02_RECODESYUBETU, "'", "''") & "'"
        End If

        If VALDARIX_DATABASE.RequestQuery(strSql, dtData) Then
            strData = ""
            ' strData is not read afterwards. The ID itself is taken from dtData below.
            intRet = VALDARIX_DATABASE.GetItemData("VALDARIX_02_REPORTID", strData, dtData)

            ' A result of 0 is reported as no matching data. Above 0, only the first row is used,
            ' even if several rows match.
            If intRet = 0 Then
                ' Assigning the function name and calling Exit Function returns "-1", which
                ' ReadFile treats as the end of reading.
                GetDbData = "-1"
                MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number = NEL10E9999" & vbCrLf & "Err.Description = 条件に合至するデータは存在しません。",
                       MsgBoxStyle.Critical, "明細書印刷システムエラー")
                VALDARIX_LOG.PrintLogEndErr("DB実行処理", "NEL10E9999", "条件に合至するデータは存在しません。")
                Exit Function
            ElseIf intRet > 0 Then
                ' Returned as stored, without Trim.
                Return dtData.Rows(0)("VALDARIX_02_REPORTID").ToString()
            End If
        End If

' Also reached when RequestQuery fails or GetItemData returns below 0. All of these give "-1".
ERR_GetDbData:

        Return "-1"

    End Function

    ''' <summary>
    ''' 印刷用中間CSVファイルを出力処理
    ''' </summary>
    Public Function CreatCsvFile() As Boolean

        ' Declared before On Error so that the handler can pass it to FileClose. It stays 0 unless
        ' the end record file is opened.
        Dim FNum_C As Short

        On Error GoTo ERR_CreatCsvFile

        Dim i As Integer
        Dim strCount As String
        ' Stays empty until the generators have run. The error 70 message shows whatever path it
        ' holds at that moment.
        Dim strCsvFile As String = ""
        Dim objFso As Scripting.FileSystemObject
        Dim strFolder As String

        ' Runs each report's generator once, in the order the IDs were first seen. strCount holds
        ' the D1 to D5 counts, so three "01" lines and twelve "02" lines give "3,12,0,0,0".
        For i = 0 To lngIdCount - 1

            strCount = arr_ID(i).D1COUNT & "," & arr_ID(i).D2COUNT & "," & arr_ID(i).D3COUNT & "," & arr_ID(i).D4COUNT & "," & arr_ID(i).D5COUNT

            ' Trim drops padding around the ID. An ID with no case leaves VALDARIX_02_XMLFILE empty.
            Select Case Trim(arr_ID(i).VALDARIX_02_REPORTID)
                Case "PCSM01"
                    ' Each generator gets only the lines ReadFile stored for its own ID, plus the
                    ' count string. A False return jumps to the handler with no error number.
                    If Not PCSM01.FuncPCSM01(arr_csv(int_PCSM01), strCount) Then GoTo ERR_CreatCsvFile
                    ' strXmlId is read right after each generator call. CreatXmlFile uses it as
                    ' this slot's template file name.
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSM02"
                    If Not PCSM02.FuncPCSM02(arr_csv(int_PCSM02), strCount) Then GoTo ERR_CreatCsvFile
                    ' strXmlId is one shared field, so reading it anywhere but straight after this
                    ' ID's generator would pick up another ID's template.
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSM03"
                    If Not PCSM03.FuncPCSM03(arr_csv(int_PCSM03), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSM04"
                    If Not PCSM04.FuncPCSM04(arr_csv(int_PCSM04), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSR01"
                    If Not PCSR01.FuncPCSR01(arr_csv(int_PCSR01), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSR02"
                    If Not PCSR02.FuncPCSR02(arr_csv(int_PCSR02), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSR03"
                    If Not PCSR03.FuncPCSR03(arr_csv(int_PCSR03), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST01"
                    If Not PCST01.FuncPCST01(arr_csv(int_PCST01), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST02"
                    If Not PCST02.FuncPCST02(arr_csv(int_PCST02), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST03"
                    If Not PCST03.FuncPCST03(arr_csv(int_PCST03), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST04"
                    If Not PCST04.FuncPCST04(arr_csv(int_PCST04), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST05"
                    If Not PCST05.FuncPCST05(arr_csv(int_PCST05), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST06"
                    If Not PCST06.FuncPCST06(arr_csv(int_PCST06), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST07"
                    If Not PCST07.FuncPCST07(arr_csv(int_PCST07), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST08"
                    If Not PCST08.FuncPCST08(arr_csv(int_PCST08), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST09"
                    If Not PCST09.FuncPCST09(arr_csv(int_PCST09), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST10"
                    If Not PCST10.FuncPCST10(arr_csv(int_PCST10), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST11"
                    If Not PCST11.FuncPCST11(arr_csv(int_PCST11), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST12"
                    If Not PCST12.FuncPCST12(arr_csv(int_PCST12), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST13"
                    If Not PCST13.FuncPCST13(arr_csv(int_PCST13), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST14"
                    If Not PCST14.FuncPCST14(arr_csv(int_PCST14), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST15"
                    If Not PCST15.FuncPCST15(arr_csv(int_PCST15), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST16"
                    If Not PCST16.FuncPCST16(arr_csv(int_PCST16), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST17"
                    If Not PCST17.FuncPCST17(arr_csv(int_PCST17), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                ' The case order here does not follow the ID numbers. Each ID matches only one
                ' case, so the order has no effect.
                Case "PCST20"
                    If Not PCST20.FuncPCST20(arr_csv(int_PCST20), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST18"
                    If Not PCST18.FuncPCST18(arr_csv(int_PCST18), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST27"
                    If Not PCST27.FuncPCST27(arr_csv(int_PCST27), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST28"
                    If Not PCST28.FuncPCST28(arr_csv(int_PCST28), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST19"
                    If Not PCST19.FuncPCST19(arr_csv(int_PCST19), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST50"
                    If Not PCST50.FuncPCST50(arr_csv(int_PCST50), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST51"
                    If Not PCST51.FuncPCST51(arr_csv(int_PCST51), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST21"
                    If Not PCST21.FuncPCST21(arr_csv(int_PCST21), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST22"
                    If Not PCST22.FuncPCST22(arr_csv(int_PCST22), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST23"
                    If Not PCST23.FuncPCST23(arr_csv(int_PCST23), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST24"
                    If Not PCST24.FuncPCST24(arr_csv(int_PCST24), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST25"
                    If Not PCST25.FuncPCST25(arr_csv(int_PCST25), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST26"
                    If Not PCST26.FuncPCST26(arr_csv(int_PCST26), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCRK01"
                    If Not PCRK01.FuncPCRK01(arr_csv(int_PCRK01), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCRK02"
                    If Not PCRK02.FuncPCRK02(arr_csv(int_PCRK02), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSR04"
                    If Not PCSR04.FuncPCSR04(arr_csv(int_PCSR04), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCSR05"
                    If Not PCSR05.FuncPCSR05(arr_csv(int_PCSR05), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST52"
                    If Not PCST52.FuncPCST52(arr_csv(int_PCST52), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                Case "PCST53"
                    If Not PCST53.FuncPCST53(arr_csv(int_PCST53), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
                ' Each report ID that ReadFile stores lines for also has a case here, so every
                ' stored group reaches its generator.
                Case "PCST29"
                    If Not PCST29.FuncPCST29(arr_csv(int_PCST29), strCount) Then GoTo ERR_CreatCsvFile
                    arr_ID(i).VALDARIX_02_XMLFILE = VALDARIX_COMFUNC.strXmlId
            End Select

        Next

        objFso = New Scripting.FileSystemObject
        strCsvFile = System.Windows.Forms.Application.StartupPath & "\FileS\Work\VALDARIX_C.csv"
        strFolder = System.Windows.Forms.Application.StartupPath & "\FileS\Work"

        '出力フォルダの存在チェック
        If objFso.FolderExists(strFolder) = False Then
            MsgBox("NEL10E0006：印刷用中間ファイル出力フォルダ「" & System.Windows.Forms.Application.StartupPath & "\FileS\Work」は存在しません。" & vbCrLf,
                   MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("印刷用中間CSVファイルを出力処理", "NEL10E0006", "印刷用中間ファイル出力フォルダ「" & System.Windows.Forms.Application.StartupPath & "\FileS\Work」は存在しません。")
            Return False
        End If

        '終了レコード出力
        If objFso.FileExists(strCsvFile) Then
            FNum_C = FreeFile()
            ' Append mode puts the end record after everything the generators wrote.
            FileOpen(FNum_C, strCsvFile, OpenMode.Append)
            PrintLine(FNum_C, "E")
            FileClose(FNum_C)
        End If

        ' Cleared on both the success and the error path, so no code change entries outlive this
        ' step.
        VALDARIX_COMFUNC.save_CodeChange.Clear()
        objFso = Nothing
        ' Closes the connection opened in ReadFile. In split mode each chunk opens and closes its
        ' own.
        VALDARIX_DATABASE.CloseDB()

        Return True

ERR_CreatCsvFile:

        VALDARIX_COMFUNC.save_CodeChange.Clear()
        VALDARIX_DATABASE.CloseDB()
        FileClose(FNum_C)

        ' The return value is set through the function name. The function then ends after the
        ' optional message.
        CreatCsvFile = False

        ' Only error 70 gets a message. Other errors, and a generator returning False, return
        ' False without a message from this function.
        If Err.Number = 70 Then
            MsgBox("NEL10E0004:CSVファイル「" & strCsvFile & "」のオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("印刷用中間CSVファイルを出力処理", "NEL10E0008", "印刷用中間ファイルのオープンに失敗しました。")
        End If

    End Function

    ''' <summary>
    ''' カプセル化ＸＭＬファイルを作成処理
    ''' </summary>
    Public Function CreatXmlFile() As Boolean

        On Error GoTo ERR_CreatXmlFile

        Dim objFso As New Scripting.FileSystemObject
        Dim strOneLine As String
        Dim FNum_W3 As Short
        Dim FNum_W As Short
        Dim FNum_SW As Short

        Dim strCsvFileName As String
        Dim strTemplateFilePath As String
        Dim strTemplateFile As String = ""

        ' Templates are read from System\PrintCsvXml under the startup folder.
        strTemplateFilePath = System.Windows.Forms.Application.StartupPath & "\\System\PrintCsvXml\"

        ' strCapXmlFileName is a shared field. It holds the folder for this check and then the
        ' capsule file path that PrintOrPreview passes to ReportPrint.
        strCapXmlFileName = System.Windows.Forms.Application.StartupPath & "\FileS\Work"
        If objFso.FolderExists(strCapXmlFileName) = False Then
            MsgBox("NEL10E0010:カプセル化XML出力フォルダ「" & strCapXmlFileName & "」は存在しません。",
                   MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理",
                                   "NEL10E0010",
                                   "カプセル化XML出力フォルダ「" & strCapXmlFileName & "」は存在しません。")
            Return False
        End If

        strCapXmlFileName = System.Windows.Forms.Application.StartupPath & "\FileS\Work\VALDARIX_X.xml"
        FNum_SW = FreeFile()
        ' Output mode truncates any existing VALDARIX_X.xml.
        FileOpen(FNum_SW, strCapXmlFileName, OpenMode.Output, OpenAccess.Default, OpenShare.LockReadWrite)

        Dim flgTempFile As Boolean
        Dim strXmlLine As String
        ' Templates are written in slot order, which is the order in which report IDs were first
        ' seen in the data CSV.
        For i As Integer = 0 To lngIdCount - 1

            ' If a slot has no template name, strTemplateFile is still "" and FileExists fails, so the
            ' run stops with NEL10E0008.
            If Trim(arr_ID(i).VALDARIX_02_XMLFILE) <> "" Then
                ' The slot's template file name is appended to the template folder path as it is.
                strTemplateFile = strTemplateFilePath & arr_ID(i).VALDARIX_02_XMLFILE
            End If

            '処理対象XMLテンプレートのオープン
            If objFso.FileExists(strTemplateFile) = False Then
                FileClose(FNum_SW)

                MsgBox("NEL10E0008:XMLテンプレートのオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
                VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理", "NEL10E0008", "XMLテンプレートのオープンに失敗しました。")
                Return False
            End If

            FNum_W = FreeFile()
            ' An error 70 here, while strTemplateFile is still set, is reported by the handler as
            ' a template open failure.
            FileOpen(FNum_W, strTemplateFile, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

            'XMLテンプレートの読込み
            strTemplateFile = ""
            flgTempFile = False     'ルート要素出力フラグ（初期化）
            Do Until EOF(FNum_W)
                strOneLine = LineInput(FNum_W)

                strXmlLine = "<?xml"

                ' The first template is copied whole. Later templates lose any line starting with
                ' "<?xml", so only one declaration remains.
                If i = 0 Or Trim(Left(strOneLine, 5)) <> strXmlLine Then
                    ' For the second and later templates, a first line starting with <?xml is
                    ' dropped and all their other lines are copied.
                    PrintLine(FNum_SW, strOneLine)
                End If

                ' "<CapsuleXML>" is written after the first template's first line, which therefore
                ' has to be its XML declaration. The result is the declaration, the root start,
                ' all templates, then the root end.
                If i = 0 And flgTempFile = False Then
                    strXmlLine = "<CapsuleXML>"
                    PrintLine(FNum_SW, strXmlLine)      'XML出力
                    flgTempFile = True                  'ルート要素出力フラグ
                End If

            Loop

            ' Closed before the next template is opened, so at most one template handle is open at
            ' a time.
            FileClose(FNum_W)

        Next

        strXmlLine = "</CapsuleXML>"

        ' Closes the root element that was written after the first template's first line.
        PrintLine(FNum_SW, strXmlLine)

        ' The intermediate CSV lines are written after "</CapsuleXML>" in the same file.
        strCsvFileName = System.Windows.Forms.Application.StartupPath & "\FileS\Work\VALDARIX_C.csv"

        FNum_W3 = FreeFile()
        ' strCsvFileName is set just before this open, so an error 70 here names the CSV in the
        ' handler.
        FileOpen(FNum_W3, strCsvFileName, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

        Do Until EOF(FNum_W3)
            strOneLine = LineInput(FNum_W3)
            ' The lines are copied as read, including the E end record that CreatCsvFile appended.
            PrintLine(FNum_SW, strOneLine)      'XML出力
        Loop

        FileClose(FNum_W3)
        FileClose(FNum_SW)

        objFso = Nothing

        Return True

ERR_CreatXmlFile:

        CreatXmlFile = False

        ' An error 70 is reported as a template failure while strTemplateFile is set, and as a CSV
        ' failure once strCsvFileName is set. Otherwise it shows no message, because the unset
        ' strCsvFileName is Nothing, which equals "" here.
        If Err.Number = 70 Then
            If strTemplateFile <> "" Then
                'XMLテンプレートのオープンに失敗しました
                MsgBox("NEL10E0008:XMLテンプレートのオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
                VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理", "NEL10E0008", "XMLテンプレートのオープンに失敗しました｡")
            ElseIf strCsvFileName <> "" Then
                'NEL10E0004：CSVファイル「" & strCsvFileName & "」のオープンに失敗しました。
                MsgBox("NEL10E0004:CSVファイル「" & strCsvFileName & "」のオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
                VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理", "NEL10E0008", "印刷用中間ファイルのオープンに失敗しました。")
            End If
        Else
            'NEL10E0009：カプセル化XMLファイル作成処理に失敗しました。
            MsgBox("NEL10E0009:カプセル化XMLファイル作成処理に失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
            'カプセル化ＸＭＬファイルを作成処理
            VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理", "NEL10E0009", "カプセル化XMLファイル作成処理に失敗しました。")
        End If

        ' All three handles are closed in the handler, whichever step failed.
        FileClose(FNum_W)
        FileClose(FNum_W3)
        FileClose(FNum_SW)

    End Function

    ''' <summary>
    ''' 印刷、プレビュー処理
    ''' </summary>
    Public Function PrintOrPreview(ByVal lngPrintMode As Integer, ByVal strPrintName As String) As Boolean

        Dim lngRet As Integer

        On Error GoTo ERR_PrintOrPreview

        Dim strErrMsg As String = ""

        ' ReportPrint gets the path left in strCapXmlFileName by CreatXmlFile or CreatXmlFileP.
        ' Only a raised error makes this return False.
        VALDARIX_PRINT.ReportPrint(strCapXmlFileName, lngPrintMode, strPrintName, lngRet, strErrMsg)

        Return True

ERR_PrintOrPreview:

        ' Shows and logs the raised error's number and description before returning False.
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("印刷、プレビュー処理", "NEL10E9999", Err.Description)
        Return False

    End Function

End Class
