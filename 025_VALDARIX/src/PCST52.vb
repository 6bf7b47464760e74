''' <summary>
''' Turns converted input lines into page-laid-out CSV lines for one report and passes them on to be
''' stored and written out. FuncPCST52 is the entry point. It keeps only lines matching fixed file,
''' report and output-kind codes, and files each kept line into a 01 (group header) or 02 (detail)
''' working array. On each new 01 line it flushes the previous group through Change and
''' PCST52_F_D02. All state lives in module fields shared by these routines: the three arrays, BG/NW
''' index pairs, the current page header, and the key values ChangePage compares.
''' </summary>
Module PCST52

    '入力年月
    Private g_strNyuRyoku As String
    '作分
    Private g_strSabu As String
    '旨
    Private g_strSi As String
    '枝
    Private g_strSiye As String
    '条
    Private g_strSyou As String
    '複数ページ間（行政財産用途廃止調書と行政財産使用状況報告書）の年度月のチェック用
    Private g_strNenGatu As String
    'ヘダー情報
    Private g_strHead As String
    'XML名
    Private g_strXmlNm As String
    'ページ数
    Private g_lngPageCount As Integer
    'INPUT[D1] WORKINGSTORAGE配列
    Private g_strInputCsv() As String
    'D1_WORKINGSTORAGE配列
    Private g_strCsvD1() As String
    'D2_WORKINGSTORAGE配列
    Private g_strCsvD2() As String
    '行番号の変更
    Private g_lngInpuNW As Integer
    ''' <summary>
    ''' For each array, BG is where the current group starts and NW is the next free slot; rows from
    ''' BG to NW-1 are the group not yet laid out.
    ''' </summary>
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    'ＴＨの添字
    Private lngTHCount As Integer
    '固定値
    Const E751 As String = "E751"
    Const J611 As String = "J611"
    Const C2201 As String = "2201"
    'PCST52名
    Private g_strPCST52Nm As String
    '**********************************************************************
    '*   処 理 名    ： 用途廃止_使用状況データセット
    '*   メソッド名  ： Public Function FuncPCST52(arr() As String, _
    '*                       strArrMax As String) As Boolean
    '*  説    明     ：
    '*                  第１引数：（I)変換後データ
    '*                  第２引数：（I)WorkingStorageの配列の最大添字
    '*   戻 り 値    ： True :   正常             False:   エラー
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Public Function FuncPCST52(arr() As String, strArrMax As String) As Boolean

        ' Errors raised here or in any routine called from here jump to ErrionHandle, which clears
        ' the arrays and returns False.
        On Error GoTo ErrionHandle
        Dim strTargetStr As String
        Dim strFileID As String
        Dim arrD As String()
        Dim strXML_ID As String
        '帳票名のチェック用、処理状態の判断
        Dim strCHOHYOMEI As String
        Dim strTEKIYO As String
        Dim strOcurrs As String
        Dim strPCST52_F_D01 As String


        'INPUTのWORKINGSTORAGEの初期化
        Inizialinfo()
        'INPUTのWORKINGSTORAGEの作成
        arrD = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(arrD(0)))
        ReDim g_strCsvD2(Val(arrD(1)))
        ' The output starts at twice the combined size, and every writer grows an array by one
        ' slot when full; for "10,20" D1 gets 11 slots, D2 21 and the output 61.
        ReDim g_strInputCsv((Val(arrD(0)) + Val(arrD(1))) * 2)

        '入力年月、作分、旨、枝、条及びヘダー情報の初期化
        lngTHCount = 1
        strXML_ID = "XML_ID=" & Chr(34) & "PCST52" & Chr(34) & " XML_File="
        For I = 0 To UBound(arr)
            strTargetStr = arr(I)
            ' Only lines whose first non-blank character is 2 are considered; the next three
            ' checks narrow them to this report.
            If Left(LTrim(strTargetStr), 1) <> "2" Then
                Continue For
            End If
            'ファイルＩＤ
            strFileID = CCA_Split(strTargetStr, 2)
            If strFileID <> E751 Then
                Continue For
            End If
            '帳票ＩＤ
            strCHOHYOMEI = CCA_Split(strTargetStr, 3)
            If strCHOHYOMEI <> J611 Then
                Continue For
            End If
            'XML出力判定区分
            strTEKIYO = CCA_GetItem(strTargetStr, 9, True)
            If strTEKIYO <> C2201 Then
                Continue For
            End If

            'D1,D2のWORKINGSTORAGEのデータをコピー
            strPCST52_F_D01 = CCA_Split(strTargetStr, 4)
            ' A 01 line closes the previous group only if that group stored rows; on the first 01
            ' every index is still 0, so nothing is flushed.
            If (g_lngD1NW > g_lngD1BG Or _
                g_lngD2NW > g_lngD2BG) And _
                strPCST52_F_D01 = "01" Then
                Call Change()
            End If
            If strPCST52_F_D01 = "01" Then
                strOcurrs = CCA_Split(strTargetStr, 5)
                ' Fetched on every 01 line, so each group's pages carry the header of the 01 line
                ' that opened it, and the report and XML names are refreshed as a side effect.
                g_strHead = GetHeadInfo(strFileID, strCHOHYOMEI, strOcurrs)
                ' The XML_ID line is written once, at slot 0 of the whole output; PCST52_F_D02
                ' restarts page numbering when it meets this line.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strXML_ID & Chr(34) & g_strXmlNm & Chr(34)
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                'ヘダー情報が入っていない場合
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Return False
                End If
            End If
            ' The stored text is the line as rewritten by CCA_ChangeLineFirst for its record kind.
            Call InSertDataToArr(strPCST52_F_D01, CCA_ChangeLineFirst(strPCST52_F_D01, strTargetStr))
        Next I

        ' The last group has no following 01 line to trigger its flush, so it is laid out here.
        If g_lngD1NW > g_lngD1BG Or _
            g_lngD2NW > g_lngD2BG Then
            Call Change()
        End If

        'frmINIファイル中に書込まれた一時保管先パスに一時保管する
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST52") = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        'CSVファイルへ書込み
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        ' g_lngPageCount is the page total summed over all groups by PCST52_F_D02.
        PrintLogPage("PCST52", g_strPCST52Nm, g_lngPageCount)

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        Return True

ErrionHandle:

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        '6.ログファイル
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False

    End Function

    '**********************************************************************
    '*   処 理 名    ： VALDARIX_02_REPORTNAME、VALDARIX_02_XMLFILEと帳票、ページ数の詳細データをワークに配列する
    '*   メソッド名  ： Private Sub Change()
    '*  説    明     ：
    '*   戻 り 値    ： 
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Private Sub Change()

        'D2_F_Detail＿詳細データをワークに配列する
        Call PCST52_F_D02()
        'D1,D2の行の番号が変更する
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW
        'D4の項目情報
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        '添字のダメプラス
        lngTHCount = lngTHCount + 1

    End Sub

    '**********************************************************************
    '*   処 理 名    ： DB_から取得したデータを編集する
    '*   メソッド名  ： Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String, strTEKIYO As String) As String
    '*  説    明     ：
    '*   戻 り 値    ： ヘダー情報のCSV
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, _
                                          strNYURYOKUSIKIBETU As String, _
                                          strTEKIYO As String) As String

        Dim stResult As String
        Dim strBUN(4) As String
        Dim strBUN_CSV As String
        Dim strPageInfo As String

        'Head目を作成
        strBUN(0) = CCA_GetWaNendo(Year(Now))
        strBUN(1) = Month(Now)
        strBUN(2) = "月"
        strBUN(3) = Day(Now)
        strBUN(4) = "日作成"
        stResult = strBUN(0) & strBUN(1) & strBUN(2) & strBUN(3) & strBUN(4)
        strBUN_CSV = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        'ページデータを取得する
        strPageInfo = GetPageInfo(strBUN_CSV, strKOKANSIKIBETU, _
                                strNYURYOKUSIKIBETU, strTEKIYO, "01", C2201)
        'ヘダー情報が入っていない場合
        If IsNothing(strPageInfo) Or strPageInfo = "" Then
            Return Nothing
        End If

        ' Field 1 of the page info becomes the XML file name and field 0 the report name, both
        ' passed through the same CSV text edit.
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 1))
        g_strPCST52Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 0))

        'CSV
        GetHeadInfo = "H1," & Chr(34) & g_strPCST52Nm & Chr(34) & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(stResult) & Chr(34)

    End Function

    '**********************************************************************
    '*   処 理 名    ： INPUTのINPUTの作成
    '*   メソッド名  ： Private Sub InSertDataToArr(strPCST52_F_D01 As String, strText As String)
    '*  説    明     ：D1,D2のWORKINGSTORAGEのデータ
    '*                  第１引数：（I)
    '*   戻 り 値    ： 
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Private Sub InSertDataToArr(strPCST52_F_D01 As String, _
                                strText As String)

        ' Each kind appends at its NW slot and advances NW; any other kind is dropped without
        ' notice.
        Select Case strPCST52_F_D01
            Case "01"
                '容量チェック
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1

            Case "02"
                '容量チェック
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
        End Select


    End Sub

    '**********************************************************************
    '*   処 理 名    ： D1,D2の処理
    '*   メソッド名  ： Private Sub PCST52_F_D02()
    '*  説    明     ：
    '*   戻 り 値    ： 
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Private Sub PCST52_F_D02()

        '02行を計算する
        '(詳細データ)
        Dim lngLoopD1 As Integer                '02行目のLoop
        Dim lngLoopD2 As Integer                '02行目のLoop
        Dim lngD1Count As Integer               '02行目の数(すでに出力した)
        Dim lngD2Count As Integer               '02行目の数(すでに出力した)
        Dim lngLoopT1 As Integer                '01行は何番目だが
        Dim lngPageLine As Integer
        Dim lngPageNo As Integer

        lngD1Count = 0
        lngD2Count = 0
        lngLoopT1 = 0

        While True

            '行数をチェックする
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            '印刷ページのTHを作成する
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngLoopT1 = lngLoopT1 + 1

            ' Every page repeats all 01 rows of the group.
            For lngLoopD1 = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngLoopD1)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            '変更前のページと変国後ページがまったく一緒かをチェックする
            For lngLoopD2 = g_lngD2BG + lngD2Count To g_lngD2NW - 1
                'ページの詳細情報
                If Not ChangePage(g_strCsvD2(lngLoopD2)) And lngPageLine < 31 Then
                    '行数をチェックする
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngLoopD2)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2Count = lngD2Count + 1
                    lngPageLine = lngPageLine + 1
                Else
                    If ChangePage(g_strCsvD2(lngLoopD2)) And lngPageLine = 0 Then
                        '行数をチェックする
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngLoopD2)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngD2Count = lngD2Count + 1
                        lngPageLine = lngPageLine + 1
                    Else
                        ' A key change or a full page ends this page; the row that ended it goes
                        ' first on the next page, since its key is now stored and lngPageLine is
                        ' back to 0.
                        lngPageLine = 0
                        Exit For
                    End If
                End If
            Next

            ' The loop stops once every 02 row of the group is placed, so no T1 follows the last
            ' page; a group with no 02 rows yields one page.
            If lngD2Count = g_lngD2NW - g_lngD2BG Then
                Exit While
            End If
            '行数をチェックする
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1

        End While

        For lngLoopD1 = g_lngD1BG To g_lngD1NW - 1
            '行数をチェックする
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' The closing copy of each 01 row has its first D1 removed and T1 put in front.
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngLoopD1), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1

        Next

        'ページ数を求める
        lngPageNo = 1
        ' Scanning from g_lngInpuBG covers only this group's lines, so each H1 gets this group's
        ' page total lngLoopT1 and a number counting from 1.
        For lngLoopD1 = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngLoopD1), 6) = "XML_ID" Then
                lngPageNo = 1
            End If
            If Left(g_strInputCsv(lngLoopD1), 2) = "H1" Then
                g_strInputCsv(lngLoopD1) = g_strInputCsv(lngLoopD1) & "," & lngLoopT1 & "," & lngPageNo
                lngPageNo = lngPageNo + 1
            End If
        Next

        g_lngPageCount = g_lngPageCount + lngLoopT1

    End Sub

    '**********************************************************************
    '*   処 理 名    ： ページの変更
    '*   メソッド名  ： Private Function ChangePage(strText As String) As Boolean
    '*  説    明     ：
    '*                  第１引数：（I)
    '*   戻 り 値    ： ページが変わった場合True,ほかはFalse
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Private Function ChangePage(strText As String) As Boolean

        Dim strNyuRyoku As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiyei As String
        Dim strSyou As String
        Dim strNenGatu As String

        ' Fields 2 and 4 to 8 of a detail row form the key; a change in any of them starts a new
        ' page.
        strNyuRyoku = CCA_Split(strText, 2)
        strSabu = CCA_Split(strText, 4)
        strSi = CCA_Split(strText, 5)
        strSiyei = CCA_Split(strText, 6)
        strSyou = CCA_Split(strText, 7)
        strNenGatu = CCA_Split(strText, 8)
        'D1.の入力年月、作分、旨、枝、条、年月のワークの退避
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiyei
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        End If
        '現在の入力年月、作分、旨、枝、条
        If strNyuRyoku <> g_strNyuRyoku Or _
            strSabu <> g_strSabu Or _
            strSi <> g_strSi Or _
            strSiyei <> g_strSiye Or _
            strSyou <> g_strSyou Or _
            strNenGatu <> g_strNenGatu Then
            ' Storing the new key means a second call with the same row returns False.
            ChangePage = True
            '現在の入力年月、作分、旨、枝、条のワークの退避
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiyei
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        Else
            ChangePage = False
        End If

    End Function

    '**********************************************************************
    '*   処 理 名    ： INSIZALINFO
    '*   メソッド名  ： Private Sub Inizialinfo()
    '*  説    明     ：
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Private Sub Inizialinfo()

        'INPUTの行番号
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        'D1の行番号
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        'ページ数
        g_lngPageCount = 0

    End Sub

    '**********************************************************************
    '*   処 理 名    ： インスタンス解放
    '*   メソッド名  ： Public Sub PCST52InizialinfoP()
    '*  説    明     ：
    '********************************** 履 歴 *****************************
    '*  日　付：2008/1/29　　　         内　容 : 新規作成
    '**********************************************************************
    Public Sub PCST52InizialinfoP()

        '入力年月、作分、旨、枝、条及びヘダー情報の初期化
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        'INPUTのWORKINGSTORAGEの初期化
        g_strInputCsv = Nothing
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        'INPUTの行番号
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        'D1の行番号
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        'ＴＨの添字
        lngTHCount = 0
        'PCST52名
        g_strPCST52Nm = ""

    End Sub

End Module
