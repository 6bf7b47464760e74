' Sends a wrapped XML report file to a native print routine and reports its failures. ReportPrint
' passes the file path, print mode and printer name to the exported ReportPrintXcp, with strings
' marshalled as ANSI. It shows a message box with the native error code and error text whenever
' the return value is nonzero.
Option Strict Off
Option Explicit On


Imports System.Text
Module VALDARIX_PRINT

    Public Declare Function ReportPrintXcp Lib "ReportPrinter.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal CapXMLFile As String, ByVal PrintMode As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal PrintName As String,
                                                                    ByRef ErrCode As Integer, ByVal ErrMassage As StringBuilder) As Integer

    Public Sub ReportPrint(ByVal CapXMLFile As String, ByVal PrintMode As Integer, ByVal PrinterName As String, ByRef ErrCode As Integer, ByRef ErrMsg As String)

        Dim WCapXMLFile As String   'カプセル化したXMLファイル
        Dim WPrintMode As Integer   '印刷モード
        Dim WPrintName As String    'プリンター名
        Dim WErrCode As Integer     '印刷エラーコード
        ' A 1024-character buffer that the native routine fills with its error text.
        Dim ErrCodeMsg = New StringBuilder(1024)

        WCapXMLFile = CapXMLFile
        WPrintMode = PrintMode
        WPrintName = PrinterName

        '印刷処理(呼出)
        Dim iReturn As Integer = ReportPrintXcp(WCapXMLFile, WPrintMode, WPrintName, WErrCode, ErrCodeMsg)
        '戻り値が"0"以外の場合は異常
        If iReturn <> 0 Then
            'エラー処理
            MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & WErrCode & vbCrLf & "Err.Description=" & ErrCodeMsg.ToString, MsgBoxStyle.Critical, "明細書印刷システム")
        End If

    End Sub
End Module
