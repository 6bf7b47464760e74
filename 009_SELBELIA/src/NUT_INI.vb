''' <summary>
''' Declares the Win32 calls, shared globals and path constants used by the setup code, plus two
''' string helpers that show a critical message box and end the process on error.
''' GetPrivateProfileString reads SetUp.ini into a caller's StringBuilder, and NullTrim cuts that
''' buffer at its null terminator. The g_ fields carry the current INI entry's values between
''' modules.
''' </summary>
Module NUT_INI

    ''' <summary>
    ''' ANSI entry point. The value is written into the StringBuilder up to nSize characters, and
    ''' lpDefault is returned when the section or key is missing.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" _
                    Alias "GetPrivateProfileStringA" _
                    (ByVal lpApplicationName As String, _
                    ByVal lpKeyName As String, _
                    ByVal lpDefault As String, _
                    ByVal lpReturnedString As System.Text.StringBuilder, _
                    ByVal nSize As Integer, _
                    ByVal lpFileName As String) As Integer
    '--------------------------------------------------------------------------------
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Win32 access right needed to read a process's exit code. STILL_ACTIVE is the code reported
    ''' while the process is still running.
    ''' </summary>
    Private Const PROCESS_QUERY_INFORMATION As Integer = 1024
    Private Const STILL_ACTIVE As Integer = 259
    '-----------------------------------------------------------------------------
    Public g_strMsg As String
    Public g_strFrmTitol As String
    ''' <summary>
    ''' Values of the INI entry being processed. They are kept as strings, converted implicitly
    ''' where used, and overwritten for each EntryApp section and text line.
    ''' </summary>
    Public g_Cnt As String
    Public g_Name As String
    Public g_Ver As String
    Public g_AppName As String
    Public g_RleDate As String
    Public g_TxtCnt As String
    Public g_Txt As String
    Public g_SysUserID As String
    Public g_objADOCn As Object
    Public g_strAppPath As String
    Public g_strDsnPath As String
    Public g_strObjADOCn As String

    ''' <summary>
    ''' File names carry a leading backslash so they can be appended directly to the application
    ''' folder path.
    ''' </summary>
    Public Const NUT01_CNSINI As String = "\SetUp.ini"
    Public Const NUT01_USECOMMENT As String = "UseComment"
    Public Const NUT01_CNSDAT As String = "\UpDate.Dat"
    Public Const NUT01_CNSBAT As String = "\UpDate.Bat"
    Public Const NUT01_CNSENDLOG As String = "\end.log"
    Public Const NUT01_CNSMSGLOG As String = "\msg.log"
    Public Const NUT01_CNSREADME As String = "\ReadMe.txt"
    Public Const NUT01_CNSUPDATEDIR As String = "[UPDATEDIR]"
    Public Const NUT01_CNSINSTALLDIR As String = "[INSTALLDIR]"
    Public Const NUT01_CNSOK As String = "STS=1"
    Public Const NUT01_CNSNO As String = "STS=0"
    '-----------------------------------------------------------------------------
    Public Function NullTrim(ByVal strBuff As String) As String
        ' Cuts at the first Chr(0), as the NTUSUB_VERUP copy does. On an error, however, this copy
        ' shows a critical message box titled with g_strFrmTitol and ends the process.
        Dim offset As Integer

        On Error GoTo NullTrimErr

        offset = InStr(strBuff, Chr(0))

        If offset = 0 Then
            NullTrim = strBuff
        Else
            NullTrim = Left(strBuff, offset - 1)
        End If

        Exit Function
        '-- Err
NullTrimErr:
        MsgBox("NUT01(NullTrim)でエラーが発生しました。" & vbCrLf & vbCrLf _
               & " Code=" & Err.Number & vbCrLf _
               & " Reason=" & Err.Description, MsgBoxStyle.Critical, g_strFrmTitol)
        End

    End Function
    '-----------------------------------------------------------------------------
    Public Function DsnGet(ByVal strBuff As String) As String     '-- DBQ = 末尾のバックスラッシュを削除
        ' Returns the folder of the DBQ path without its trailing backslash. Example:
        ' "DSN=X;DBQ=C:\Data\db.mdb;DriverId=25" is cut to "C:\Data\db.mdb;", the loop finds the
        ' last backslash at position 8, and Mid keeps the first 7 characters, "C:\Data".
        Dim intLenBuff As Short
        Dim intinsp As Short
        Dim intpos As Short

        On Error GoTo DsnGetErr

        intLenBuff = Len(strBuff)                       '---文字列長
        intinsp = InStr(1, strBuff, "DBQ=", CompareMethod.Binary)              '---"DBQ="の位置
        strBuff = Mid(strBuff, intinsp + 4, intLenBuff - intinsp + 1)           '---"DBQ="の削除
        intinsp = InStr(1, strBuff, ";", CompareMethod.Binary)                 '---後方の";"の位置
        ' Keeps the text up to and including the first ';' after DBQ=, if there is one. Without
        ' any '\', the final Mid gets a negative length and the handler ends the process.
        If intinsp > 0 Then strBuff = Mid(strBuff, 1, intinsp)

        intpos = 0

        ' Each pass moves intpos to the next backslash, so the loop ends on the last one.
        Do While InStr(intpos + 1, strBuff, "\", CompareMethod.Binary) > 0     '---末尾の"\"の検出
            intpos = InStr(intpos + 1, strBuff, "\", CompareMethod.Binary)
        Loop

        DsnGet = Mid(strBuff, 1, intpos - 1)
        Exit Function
DsnGetErr:

        MsgBox("NUT01(DsnGet)でエラーが発生しました。" & vbCrLf & vbCrLf _
               & " Code=" & Err.Number & vbCrLf _
               & " Reason=" & Err.Description, MsgBoxStyle.Critical, g_strFrmTitol)
        End
    End Function

End Module
