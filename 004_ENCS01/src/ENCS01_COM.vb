''' <summary>
''' Exposes encryption and decryption to COM clients. Each call is passed to one ENCS01 instance,
''' and the returned ResultCipher is flattened into a comma-joined string of result file, code,
''' error message and work directory, in that order.
''' </summary>
<ComClass(ENCS01_COM.ClassId, ENCS01_COM.InterfaceId, ENCS01_COM.EventsId)> _
Public Class ENCS01_COM

#Region "COM GUID"
    Public Const ClassId As String = "d35b3380-7ed9-4024-abb2-ec1b524a6657"
    Public Const InterfaceId As String = "e22ea9a5-0d29-4a46-927b-80e6011b8eb0"
    Public Const EventsId As String = "345224ce-bffe-4c2b-88c2-421cd872237b"
#End Region

    ''' <summary>
    ''' This field is shared, so every COM-created instance uses this one object.
    ''' </summary>
    Private Shared ENC01 As ENCS01 = New ENCS01

    ''' <summary>
    ''' COM creation needs a public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Function Encryotion( _
                ByVal inFilePath As String, _
                ByVal outDirPath As String, _
                ByVal workDirPath As String, _
                ByVal Transmitter As String, _
                ByVal Recipient As String) As String

        Dim ENCCipher01 As ResultCipher = ENC01.Encryption(inFilePath, outDirPath, workDirPath, Transmitter, Recipient)

        ' A comma inside any field shifts the fields that a client splits out of this string.
        Return String.Format("{0},{1},{2},{3}", ENCCipher01.ResultFile, Convert.ToString(ENCCipher01.ResultCode), ENCCipher01.ErrMessage, ENCCipher01.WorkDirectory)

    End Function

    Public Function Decryption( _
                ByVal InFilePath As String, _
                ByVal outDirPath As String, _
                ByVal workDirPath As String, _
                ByVal Specific As String) As String

        Dim ENCCipher01 As ResultCipher = ENC01.Decryption(InFilePath, outDirPath, workDirPath, Specific)

        Return String.Format("{0},{1},{2},{3}", ENCCipher01.ResultFile, Convert.ToString(ENCCipher01.ResultCode), ENCCipher01.ErrMessage, ENCCipher01.WorkDirectory)

    End Function

End Class
