Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' SELTETIA20 (015): CheckSendFile.CheckSendFileStart が &lt;app&gt;\MyNumber\ の個人番号の送付ファイルを、
''' データ種別のレイアウト (1: 5J1/5J2、2: E1F/E2F、3: B1F/B2F) とユーザーＩＤで ErrChkS.mdb の定義によりチェックする。
''' </summary>
Public Class SELTETIA20Tests

    ''' <summary>
    ''' A data record of layout E1F1 whose personal number has the full twelve digits, so it passes.
    ''' Used with E1F control records.
    ''' </summary>
    Private Const Data As String = "2,2,E1F1,H000000001,123456789012,"

    ''' <summary>app\MyNumber\IN.csv をチェックする。戻り値、テンプレート名、エラーリスト (無ければ Nothing)。</summary>
    Private Shared Function Check(ByVal app As String, ByVal userID As String, ByVal dataSbt As String, ByRef template As String, ByRef list As String, ByVal ParamArray lines() As String) As Integer
        ' Reuses SELTETIA10Tests' Shift_JIS writer. The input is placed in MyNumber because a file
        ' in FileS\Work is rejected with -1.
        Dim chk As String = SELTETIA10Tests.WriteFile(app & "\MyNumber\IN.csv", lines)
        Dim err As String = app & "\MyNumber\ERR.csv"
        template = "x"
        ' The user ID and data kind follow template. Both take part in the checks: the user ID
        ' decides which municipality and prefecture numbers a control record may carry.
        Dim rc As Integer = New SELTETIA20.CheckSendFile().CheckSendFileStart(chk, err, template, userID, dataSbt)
        list = If(File.Exists(err), err, Nothing)
        Return rc
    End Function

    Private Shared Function ErrorsOf(ByVal userID As String, ByVal dataSbt As String, ByVal ParamArray lines() As String) As String()
        Dim template As String = "", list As String = ""
        Assert.Equal(9, Check(SELTETIA10Tests.NewApp(), userID, dataSbt, template, list, lines))
        Return SELTETIA10Tests.Errors(list)
    End Function

    ''' <summary>
    ''' One clean file per layout. The 5J1 control record has twelve fields ending in a file
    ''' management number, while E2F and B1F have eleven. Each data record's kind is its layout plus
    ''' "1".
    ''' </summary>
    <Theory>
    <InlineData("A0001123456", "5J1", "1,1,0,1,5J1,00,123456,,00,1,202404,000001", "2,2,5J11,H000000001,123456789012,")>
    <InlineData("C0001123456", "E2F", "1,1,0,1,E2F,123456,,00,1,202404,", "2,2,E2F1,H000000001,123456789012,")>
    <InlineData("B0000000013", "B1F", "1,1,0,1,B1F,000000,,13,1,202404,", "2,2,B1F1,H000000001,123456789012,")>
    Public Sub CleanFileOfEachLayoutReturns0(ByVal userID As String, ByVal dataSbt As String, ByVal ctrl As String, ByVal rec As String)
        Dim app As String = SELTETIA10Tests.NewApp(), template As String = "", list As String = ""
        Assert.Equal(0, Check(app, userID, dataSbt, template, list, ctrl, rec, "3,3"))
        Assert.Equal("", template)
        Assert.Null(list)
        Assert.Contains("対象ファイル：IN.csv （総件数：3、エラー件数：0）", SELTETIA10Tests.LogText(app))
    End Sub

    <Fact>
    Public Sub ErrorsGiveTheListWith26RowsAPageAndMaskedPersonalNumbers()
        ' Twenty-seven data records each carry a five-digit personal number, giving 27 length
        ' errors. The list is M, then H1 and 26 D1 rows for page 1, then H1 and one D1 row for
        ' page 2, then E: 31 lines.
        Dim lines As New List(Of String) From {"1,1,0,27,E1F,123456,,00,1,202404,"}
        For i As Integer = 2 To 28
            lines.Add("2," & i & ",E1F1,H000000001,12345,")
        Next
        lines.Add("3,29")
        Dim app As String = SELTETIA10Tests.NewApp(), template As String = "", list As String = ""
        Assert.Equal(9, Check(app, "A0001123456", "E1F", template, list, lines.ToArray()))
        Assert.Equal("SELTETIA20.XML", template)
        Dim text() As String = File.ReadAllLines(list, Suite.Sjis)
        Assert.StartsWith("""H1"",""E1F:個人番号異動連絡票情報"",""IN.csv"",""令和", text(1))
        Assert.EndsWith(""",1", text(1))
        ' The value column shows ***** for the personal number.
        Assert.StartsWith("""D1"",""2"",""*****"",""個人番号"",""桁数が誤っています。""", text(2))
        ' The digits are also absent from the record copy further along the row, so no part of the
        ' list shows them.
        Assert.DoesNotContain("12345", text(2))
        Assert.EndsWith(""",2", text(28))
        Assert.Equal("""E""", text(30))
        Assert.Equal(31, text.Length)
    End Sub

    <Fact>
    Public Sub PersonalNumberOfAnotherErrorIsBlank()
        ' With a non-digit in the number, the error is an attribute error and the value column is
        ' left empty instead of masked.
        Assert.Equal({"|個人番号|属性が誤っています。"}, ErrorsOf("A0001123456", "E1F", "1,1,0,1,E1F,123456,,00,1,202404,", "2,2,E1F1,H000000001,12345678901X,", "3,3"))
    End Sub

    <Theory>
    <InlineData("A0001123456", "1,1,0,1,E1F,654321,,00,1,202404,", "654321|市町村番号|設定できない値です。")>
    <InlineData("C0001123456", "1,1,0,1,E1F,123456,,13,1,202404,", "13|都道府県番号|設定できない値です。")>
    <InlineData("B0000000013", "1,1,0,1,E1F,000000,,14,1,202404,", "14|都道府県番号|設定できない値です。")>
    <InlineData("B0000000013", "1,1,0,1,E1F,123456,,13,1,202404,", "123456|市町村番号|設定できない値です。")>
    Public Sub ControlRecordRulesByUserID(ByVal userID As String, ByVal ctrl As String, ByVal expected As String)
        ' As these cases show, an A or C ID ending 123456 accepts municipality 123456 but not
        ' 654321. C rejects prefecture 13. B0000000013 accepts only prefecture 13 with
        ' municipality 000000.
        Assert.Equal({expected}, ErrorsOf(userID, "E1F", ctrl, Data, "3,3"))
    End Sub

    <Theory>
    <InlineData("5J1", "1,1,0,1,5J1,00,123456,,00,1,202404", "1|レコード番号|項目数が誤っています。")>
    <InlineData("5J1", "1,1,0,1,5J1,01,123456,,00,1,202404,000001", "01|福祉事務所特定番号|設定できない値です。")>
    <InlineData("5J1", "1,1,0,1,5J1,00,123456,,00,1,202404,", "|ファイル管理番号|必須項目が設定されていません。")>
    <InlineData("B1F", "1,1,0,1,B1F,000000,,13,A,202404,", "A|媒体区分|設定できない値です。")>
    Public Sub ControlRecordRulesByLayout(ByVal dataSbt As String, ByVal ctrl As String, ByVal expected As String)
        ' B1F runs under the B ID, whose accepted control values (000000 and 13) are what its
        ' control records carry.
        Dim id As String = If(dataSbt = "B1F", "B0000000013", "A0001123456")
        ' The data record's kind is the layout plus "1", for example 5J11 or B1F1, so it matches
        ' the control record under test.
        Dim rec As String = "2,2," & dataSbt & "1,H000000001,123456789012,"
        Assert.Contains(expected, ErrorsOf(id, dataSbt, ctrl, rec, "3,3"))
    End Sub

    <Fact>
    Public Sub MissingDatabaseReturnsMinus1AndLogs()
        Dim app As String = SELTETIA10Tests.NewApp(False), template As String = "", list As String = ""
        ' Without ErrChkS.mdb this checker also returns -1 and logs gfncStartBat's error line.
        Assert.Equal(-1, Check(app, "A0001123456", "E1F", template, list, "1,1,0,1,E1F,123456,,00,1,202404,", Data, "3,3"))
        Assert.Contains(vbTab & "E" & vbTab & "gfncStartBat" & vbTab & "異常終了しました。", SELTETIA10Tests.LogText(app))
    End Sub

    <Fact>
    Public Sub FileOutsideMyNumberReturnsMinus1()
        Dim app As String = SELTETIA10Tests.NewApp(), template As String = ""
        Dim chk As String = SELTETIA10Tests.WriteFile(app & "\FileS\Work\IN.csv", "1,1,0,1,E1F,123456,,00,1,202404,", Data, "3,3")
        ' The FileS\Work folder that SELTETIA10 requires is rejected here with -1.
        Assert.Equal(-1, New SELTETIA20.CheckSendFile().CheckSendFileStart(chk, app & "\FileS\Work\ERR.csv", template, "A0001123456", "E1F"))
    End Sub

    ''' <summary>同じインスタンスで 2 回目のチェックもエラーリストを書く</summary>
    <Fact>
    Public Sub SecondCheckOnTheSameInstanceListsItsErrors()
        Dim app As String = SELTETIA10Tests.NewApp(), template As String = ""
        Dim chk As String = SELTETIA10Tests.WriteFile(app & "\MyNumber\IN.csv", "1,1,0,1,E1F,123456,,00,1,202404,", "2,2,E1F1,H000000001,12345,", "3,3")
        Dim err As String = app & "\MyNumber\ERR.csv"
        Dim checker As New SELTETIA20.CheckSendFile()
        Assert.Equal(9, checker.CheckSendFileStart(chk, err, template, "A0001123456", "E1F"))
        Assert.Equal(9, checker.CheckSendFileStart(chk, err, template, "A0001123456", "E1F"))
        ' The second call rewrites the list with the same single error and does not add to the
        ' first call's.
        Assert.Single(SELTETIA10Tests.Errors(err))
    End Sub

End Class
