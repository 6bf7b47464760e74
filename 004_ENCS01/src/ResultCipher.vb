' Carries the outcome of one operation: a result file path, an integer result code, an error
' message and a work directory. All four are set once through the constructor and exposed only as
' read-only properties.
Imports System.Runtime.InteropServices.Marshal

Public Class ResultCipher                    '処理結果データ

    Private p_ResultFile As String
    Public ReadOnly Property ResultFile() As String
        Get
            Return p_ResultFile
        End Get
    End Property

    Private p_ResultCode As Integer
    Public ReadOnly Property ResultCode() As Integer
        Get
            Return p_ResultCode
        End Get
    End Property

    Private p_ErrMessage As String
    Public ReadOnly Property ErrMessage() As String
        Get
            Return p_ErrMessage
        End Get
    End Property

    Private p_WorkDirectory As String
    Public ReadOnly Property WorkDirectory() As String
        Get
            Return p_WorkDirectory
        End Get
    End Property

    Public Sub New()
        ' Builds the empty result, with empty strings and code 0.
        Me.New(String.Empty, 0, String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Stores the arguments as given, including Nothing.
    ''' </summary>
    Public Sub New(ByVal rFilePath As String, ByVal rCode As Integer, ByVal eMessage As String, ByVal wDirectory As String)
        p_ResultFile = rFilePath
        p_ResultCode = rCode
        p_ErrMessage = eMessage
        p_WorkDirectory = wDirectory

    End Sub

End Class
