' Checks a conversion request and passes it to RecordConverter.PS_Z_CV_MAIN in mode 1 (input path
' without ".CSV", output with it) or mode 2 (the reverse). The call returns 0 or -1, and the
' details stay in the shared ERR_Msg and ERR_CD, which the read-only properties expose. The class
' carries a ProgId so COM clients can create it.
Imports System
Imports Microsoft.VisualBasic.Strings

<System.Runtime.InteropServices.ProgId("NDLC030_NET.NDLC030")> Public Class CsvFixConverter

    Function CsvFix_Conv(P_Kbun As String,
                         P_Moto As String,
                         P_Saki As String,
                         P_Def As String,
                         P_MaxRec As Integer) As Integer

' Any runtime error, including one raised inside the conversion, jumps to the handler below. The
' handler stores the error number and text and returns -1.
On Error GoTo Err_Renamed

        ERR_Msg = ""
        ERR_CD = 0

        If P_Kbun <> "1" And P_Kbun <> "2" Then
            ERR_Msg = "変換区分が誤っています。"
            Return(-1)
        End If

        If P_Moto = "" Then
            ERR_Msg = "入力ファイルが設定されていません。"
            Return(-1)
        End If

        If P_Saki = "" Then
            ERR_Msg = "出力ファイルが設定されていません。"
            Return(-1)
        End If

        ' The ".CSV" test is a case-insensitive substring match anywhere in the path, not an
        ' extension check. For example, "data.csv.bak" counts as CSV.
        If P_Kbun = "1" Then
            If InStr(1, P_Moto, ".CSV", CompareMethod.Text) <> 0 Then
                ERR_Msg = "入力ファイルにＣＳＶの情報がセットされています。"
                Return(-1)
            End If
            If InStr(1, P_Saki, ".CSV", CompareMethod.Text) = 0 Then
                ERR_Msg = "出力ファイルにＣＳＶの情報がセットされていません。"
                Return(-1)
            End If
        End If

        If P_Kbun = "2" Then
            If InStr(1, P_Moto, ".CSV", CompareMethod.Text) = 0 Then
                ERR_Msg = "入力ファイルにＣＳＶの情報がセットされていません。"
                Return(-1)
            End If
            If InStr(1, P_Saki, ".CSV", CompareMethod.Text) <> 0 Then
                ERR_Msg = "出力ファイルにＣＳＶの情報がセットされています。"
                Return(-1)
            End If
        End If

        If P_Def = "" Then
            ERR_Msg = "ＤＥＦファイルが設定されていません。"
            Return(-1)
        End If

        If P_Kbun = "1" Then
            RecordConverter.PS_Z_CV_MAIN(P_Moto, P_Saki, P_Def, P_MaxRec, 1)
        Else
            RecordConverter.PS_Z_CV_MAIN(P_Moto, P_Saki, P_Def, P_MaxRec, 2)
        End If

        ' Success depends only on ERR_Msg staying empty, because the result of PS_Z_CV_MAIN itself
        ' is not used.
        If ERR_Msg = "" Then
            Return(0)
        Else
            Return(-1)
        End If

Err_Renamed:
        ERR_CD = Err.Number
        ERR_Msg = ErrorToString()
        Return(-1)

    End Function

    ReadOnly Property Conv_Msg As String
        Get
            Return (ERR_Msg)
        End Get
    End Property

    ''' <summary>
    ''' Gives "0" after any call that ended without a runtime error, including validation failures,
    ''' which set only ERR_Msg.
    ''' </summary>
    ReadOnly Property Conv_Code As String
        Get
            Return (CStr(ERR_CD))
        End Get
    End Property

End Class
