' Finds a folder from the ODBC data source N_ValderiaDB. It opens an ADO connection, removes the
' DSN name from the connection's DefaultDatabase, and returns that path's directory if the
' directory exists, otherwise an empty string. The Finally closes the connection on every return.
Imports ADODB

Module ENCS01M01

    Private m_objADOCn As ADODB.Connection

    Public Function GetADODBPath() As String
        Dim strConnect As String = String.Empty
        Dim strCdName As String = String.Empty

        strConnect = "DSN=N_ValderiaDB"

        m_objADOCn = New ADODB.Connection
        m_objADOCn.Open(strConnect, "", "", -1)
        Try
        strCdName = m_objADOCn.DefaultDatabase.Replace("N_ValderiaDB", "")

        If strCdName <> String.Empty Then
            If System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(strCdName)) Then
                Return System.IO.Path.GetDirectoryName(strCdName)
            End If
        End If

        Return String.Empty
        Finally
            m_objADOCn.Close()
        End Try
    End Function

End Module
