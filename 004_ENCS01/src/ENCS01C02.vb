' Wraps the Windows profile (INI) functions in KERNEL32 to read one key, read a whole section into
' a DataTable, and write one key. Each public method first checks that the file exists. If it does
' not, the read methods return an empty string or Nothing, and the write method returns without
' writing, so an empty key result does not by itself show whether the file or the key was missing.
' Reads pass a null-filled String as the API buffer, enlarge it until the data fits, and then trim
' the trailing nulls. Any exception is rethrown after a ResultCipher with code 2 is built.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Data

Public Class ENCS01C02

    <DllImport("KERNEL32.DLL")> _
    Public Shared Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' CharSet.Auto together with VBByRefStr lets the API write straight into the passed String, so
    ''' the caller must fill that String to nSize characters before the call.
    ''' </summary>
    <DllImport("KERNEL32.DLL", CharSet:=CharSet.Auto)> _
    Public Shared Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' Fills the buffer with each key=value line of the section, each ended by a null character,
    ''' with one more null after the last line.
    ''' </summary>
    <DllImport("KERNEL32.DLL", CharSet:=CharSet.Auto)> _
    Public Shared Function GetPrivateProfileSection(ByVal lpAppName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnBuffer As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function


    'Iniファイルからセクションとキーを指定して値を取得する
    Public Function IniRead_Key(ByVal IniFilePath As String, ByVal IniSection As String, ByVal IniKeyWord As String) As String

        Dim nResult As Integer = 0
        Dim nSize As Integer = 0
        Dim strReturn As String = ""

        Try

            nSize = 0

            If (System.IO.File.Exists(IniFilePath) = False) Then
                Dim EncCipher As ResultCipher = New ResultCipher(String.Empty, 2, "指定されたIniファイル" & _
                                            "[" & IniFilePath & "]が見つかりませんでした。", String.Empty)

                Return String.Empty
            End If

            ' The buffer grows by 4092 characters (4092, 8184, 12276 and so on) while the returned
            ' length equals nSize minus 1.
            Do
                nSize += 4092
                strReturn = New String(Chr(0), nSize)
                ' When the value does not fit, the API returns nSize minus 1, which keeps the loop
                ' going. A missing key yields the empty default, so the method returns an empty
                ' string.
                nResult = GetPrivateProfileString(IniSection, IniKeyWord, "", strReturn, nSize, IniFilePath)
            Loop Until nSize <> nResult + 1

            strReturn = strReturn.TrimEnd(Chr(0))

            Return strReturn

        Catch ex As System.Exception

            Dim EncCipher As ResultCipher = New ResultCipher(String.Empty, 2, "指定されたIniファイル" & _
                                        "[" & IniFilePath & "]の参照でエラーが発生しました。", String.Empty)

            Throw ex

        End Try

    End Function

    'Iniファイルからセクションの全キーと値を取得する
    Function IniRead_Section(ByVal IniFilePath As String, ByVal IniSection As String) As DataTable

        Dim nResult As Integer = 0
        Dim nSize As Integer = 0
        Dim strReturn As String = ""

        Try

            nSize = 0

            If (System.IO.File.Exists(IniFilePath) = False) Then

                Dim EncCipher As ResultCipher = New ResultCipher(String.Empty, 2, "指定されたIniファイル" & _
                                            "[" & IniFilePath & "]が見つかりませんでした。", String.Empty)

                Return Nothing
            End If

            ' This is the same growth loop, but a truncated section is reported as nSize minus 2.
            ' For example, 5000 characters of section data in a 4092 buffer returns 4090, so the
            ' next pass uses 8184.
            Do
                nSize += 4092
                strReturn = New String(Chr(0), nSize)
                nResult = GetPrivateProfileSection(IniSection, strReturn, nSize, IniFilePath)
            Loop Until nSize <> nResult + 2

            '読み込み文字列
            strReturn = strReturn.TrimEnd(Chr(0))
            '読み込みストリーム
            Dim ReadStream As String() = strReturn.Split(Chr(0))
            strReturn = Nothing

            Dim ReadRecode As DataRow
            Dim ReadKey As String()

            'データテーブルの作成
            Dim Iniinfo As DataTable = New DataTable

            '列の作成
            Iniinfo.Columns.Add("KEY", Type.GetType("System.String"))
            Iniinfo.Columns.Add("VALUE", Type.GetType("System.String"))

            ' After the trim and the split on nulls, each element is one key=value line as the API
            ' returned it.
            For Each GetLine As String In ReadStream

                '行の作成
                ReadRecode = Iniinfo.NewRow
                ' An empty section or a line without "=" is skipped; "a=b=c" stores
                ' KEY "a" and VALUE "b=c".
                ReadKey = GetLine.Split(New Char() {"="c}, 2)
                If ReadKey.Length < 2 Then Continue For
                ReadRecode("KEY") = ReadKey(0)
                ReadRecode("VALUE") = ReadKey(1)

                'Recodeの追加
                Iniinfo.Rows.Add(ReadRecode)

            Next

            Return Iniinfo

        Catch ex As System.Exception

            Dim EncCipher As ResultCipher = New ResultCipher(String.Empty, 2, "指定されたIniファイル" & _
                                        "[" & IniFilePath & "]の参照でエラーが発生しました。", String.Empty)

            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Writes only into a file that already exists. A missing file ends the call after a
    ''' ResultCipher is built.
    ''' </summary>
    Public Sub IniWrite_Key(ByVal IniFilePath As String, ByVal IniSection As String, ByVal IniKeyWord As String, ByVal WriteString As String)

        Dim nReturn As Integer = 0

        Try

            If (System.IO.File.Exists(IniFilePath) = False) Then

                Dim EncCipher As ResultCipher = New ResultCipher(String.Empty, 2, "指定されたIniファイル" & _
                                            "[" & IniFilePath & "]が見つかりませんでした。", String.Empty)

                Exit Sub
            End If

            ' The API adds the section or the key if either is not yet in the file, and replaces
            ' an existing value.
            nReturn = WritePrivateProfileString(IniSection, IniKeyWord, WriteString, IniFilePath)

        Catch ex As System.Exception

            Dim EncCipher As ResultCipher = New ResultCipher(String.Empty, 2, "指定されたIniファイル" & _
                                        "[" & IniFilePath & "]の参照でエラーが発生しました。", String.Empty)

            Throw ex

        End Try

    End Sub

End Class
