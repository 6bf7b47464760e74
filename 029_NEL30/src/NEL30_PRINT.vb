' Wraps a native report-printing function that prints a CSV file with an XML layout and shows any
' failure in a message box.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Module NEL30_PRINT

    Declare Ansi Function ReportPrint Lib "ReportPrinter.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal XMLFile As String, <MarshalAs(UnmanagedType.LPStr)> ByVal CSVFile As String, ByVal PrintMode As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal PrintName As String, ByRef ErrCode As Integer, ByVal ErrMassage As System.Text.StringBuilder) As Integer

    Public Sub ReportPrintCSV(ByVal strXMLFile As String, ByVal strCSVFile As String, ByVal intPrintMode As Integer,
                                ByVal strPrinterName As String, ByRef intErrCode As Integer, ByRef strErrMsg As String)

        ' Preallocated buffer that the native function writes its error text into.
        Dim strErrorMessage As New System.Text.StringBuilder(1024)
        Dim retCode As Integer

        retCode = ReportPrint(strXMLFile, strCSVFile, intPrintMode, strPrinterName, intErrCode, strErrorMessage)

        ' Any nonzero return counts as failure. intErrCode reaches the caller through ByRef
        ' whatever retCode is.
        If retCode <> 0 Then
            MsgBox("NEL30E9000:例外。" & vbCrLf & "Err.Number=" & intErrCode & vbCrLf &
                   "Err.Description=" & strErrorMessage.ToString() _
                   , MsgBoxStyle.Critical, "明細書印刷システム")

        End If

        Return

    End Sub

End Module
