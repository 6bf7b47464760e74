' Sets or deletes one key in an existing INI file through the Win32 ANSI profile API. It takes
' four arguments: file, section, key and value. It returns 0 on completion and -1 on an exception.
Imports System.Runtime.InteropServices

Module UpdateIniFile
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpAppName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    Function Main(ByVal cmdArgs() As String) As Integer
        Try
            ' The count includes this process, so any result above one means another same-named
            ' instance is running.
            If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then End
            If cmdArgs.Length <> 4 Then End
            ' Requiring the file to exist means a missing path never creates a new file.
            If IO.File.Exists(cmdArgs(0)) = False Then End
            If String.IsNullOrEmpty(cmdArgs(3).Trim) Then
                ' Null value deletes just this key; whitespace-only values count as blank.
                WritePrivateProfileString(cmdArgs(1), cmdArgs(2), vbNullString, cmdArgs(0))
            Else
                WritePrivateProfileString(cmdArgs(1), cmdArgs(2), cmdArgs(3), cmdArgs(0))
            End If
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
End Module
