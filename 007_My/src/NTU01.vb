' Regenerates a one-version update batch file, runs it, and then reports how it ended. main finds
' the folder of the database behind the N_DensoDB ODBC data source and the program's own folder,
' and stores both in module fields. UpDate_Henkan copies UpDate.dat into UpDate.bat, putting those
' folders in place of the [UPDATEDIR] and [INSTALLDIR] keywords. main then runs the batch hidden
' through ShellExec_Proc, which blocks until the process exits. EndLog_Dsp reads the end.log the
' batch leaves behind and chooses between silent cleanup and an error message. The steps must run
' in this order, because the batch text depends on both folders and the log is complete only after
' the batch ends.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Module NTU01

    ' *** SetUp.ini file name ***
    Public Const NUT01_CNSINI As String = "\SetUp.ini"
    Public Const NUT01_USECOMMENT As String = "UseComment"

    '１ファイル＝１バージョンの更新データファイル
    Public Const NUT01_CNSDAT As String = "\UpDate.dat"
    'UpDate.bat（１ファイル＝１バージョンの更新で使用する、実行ファイル）
    Public Const NUT01_CNSBAT As String = "\UpDate.bat"
    '処理の実行結果（終了ログ）
    Public Const NUT01_CNSENDLOG As String = "\end.log"
    '処理の実行中メッセージ（作業中ログ）
    Public Const NUT01_CNSMSGLOG As String = "\msg.log"
    '更新文(最終)の表示ファイル名
    Public Const NUT01_CNSREADME As String = "\ReadMe.txt"
    '更新データ内の置換キーワード
    Public Const NUT01_CNSUPDATEDIR As String = "[UPDATEDIR]"
    Public Const NUT01_CNSINSTALLDIR As String = "[INSTALLDIR]"
    '終了ログのステータス
    Public Const NUT01_CNSOK As String = "STS=1"
    Public Const NUT01_CNSNO As String = "STS=0"

    Public Declare Function PathFileExists Lib "shlwapi" Alias "PathFileExistsA" (ByVal lpszPath As String) As Long

    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer


    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    <DllImport("kernel32.dll")>
    Public Function GetCurrentProcess() As IntPtr
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function LookupPrivilegeValue(ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As Long) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Function AdjustTokenPrivileges(ByVal TokenHandle As IntPtr, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Integer, ByVal PreviousState As IntPtr, ByVal ReturnLength As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Function GetMenuItemCount(ByVal hMenu As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Function DrawMenuBar(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Function RemoveMenu(ByVal hMenu As IntPtr, ByVal uPosition As Integer, ByVal uFlags As Integer) As Boolean
    End Function

    ' Win32 API Constants
    Private Const PROCESS_QUERY_INFORMATION As Integer = &H400
    ''' <summary>
    ''' GetExitCodeProcess reports this exit code while the process is still running, so
    ''' ShellExec_Proc keeps polling until the code changes.
    ''' </summary>
    Private Const STILL_ACTIVE As Integer = &H103

    Public Const ODBC_ADD_DSN As Short = 1                              ' Add data source
    Public Const ODBC_CONFIG_DSN As Short = 2                           ' Configure (edit) data source
    Public Const ODBC_REMOVE_DSN As Short = 3                           ' Remove data source
    Public Const ODBC_ADD_SYS_DSN As Short = 4                          ' Add system data source
    Public Const ODBC_CONFIG_SYS_DSN As Short = 5                       ' Configure (edit) system data source
    Public Const ODBC_REMOVE_SYS_DSN As Short = 6                       ' Remove system data source
    Public Const ODBC_REMOVE_DEFAULT_DSN As Short = 7

    Public g_objADOCn As Object
    ''' <summary>
    ''' Program folder, which replaces [UPDATEDIR] in the batch.
    ''' </summary>
    Public g_strAppPath As String
    ''' <summary>
    ''' Folder of the DSN's default database, with no trailing backslash, which replaces
    ''' [INSTALLDIR] in the batch.
    ''' </summary>
    Public g_strDsnPath As String
    Public g_strObjADOCn As String
    ''' <summary>
    ''' Opened in main only to read DefaultDatabase, and closed straight afterwards.
    ''' </summary>
    Public m_objADOCn As Object

    Public g_strMsg As String
    Public g_strMsgTitol As String = "伝送通信ソフト(都道府県・市町村版)更新プログラム"

    Public Enum ExitWindows As Integer
        EWX_LOGOFF = 0
        EWX_SHUTDOWN = 1
        EWX_REBOOT = 2
        EWX_POWEROFF = 8
        EWX_RESTARTAPPS = 64
        EWX_FORCE = 4
        EWX_FORCEIFHUNG = 16
    End Enum

    ''' <summary>
    ''' Pack:=1 keeps the fields contiguous (a 4-byte count, the 8-byte LUID that
    ''' LookupPrivilegeValue fills as a Long, then 4-byte attributes), matching a token privilege
    ''' set with a single entry.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public Luid As Long
        Public Attributes As Integer
    End Structure


    <STAThread()>
    Sub main()

        Dim lngCode As Integer
        Dim blnRet As Boolean
        Dim strErrMsg As String = ""

        ' Errors are suppressed here so that a failed Open can be detected through Err.Number and
        ' reported as missing DSN information; the handler is switched to ERR_Proc right after.
        On Error Resume Next

        Dim strCn As String
        strCn = "DSN=N_DensoDB"

        m_objADOCn = New ADODB.Connection

        m_objADOCn.Open(strCn)
        If Err.Number Then
            MsgBox("ＯＤＢＣのＤＳＮ情報が取得できません。", MsgBoxStyle.Critical, g_strMsgTitol)
            Exit Sub
        End If
        On Error GoTo ERR_Proc


        g_strDsnPath = m_objADOCn.DefaultDatabase

        Dim intKeyPos As Integer
        intKeyPos = 0
        ' Finds the last backslash. For C:\Data\denso.mdb it is at position 8, so Mid keeps the
        ' first 7 characters, C:\Data. A value with no backslash leaves intKeyPos at 0, and the
        ' negative length makes Mid raise an error that lands in ERR_Proc.
        Do While InStr(intKeyPos + 1, g_strDsnPath, "\") > 0
            intKeyPos = InStr(intKeyPos + 1, g_strDsnPath, "\")
        Loop

        g_strDsnPath = Mid(g_strDsnPath, 1, intKeyPos - 1)

        m_objADOCn.Close()

        If g_strDsnPath = "" Then
            MsgBox("ＯＤＢＣのＤＳＮ情報が取得できません。", MsgBoxStyle.Critical, g_strMsgTitol)
            Exit Sub
        End If

        ' *** This application's startup path ***
        g_strAppPath = My.Application.Info.DirectoryPath

        ' Must run after both folders are set, because the batch text is built from them. On
        ' failure it terminates the application itself, so its return value is not checked.
        Call UpDate_Henkan()

        Dim strFile As String

        strErrMsg = ""
        '終了ログが存在する場合は削除
        If Dir$(My.Application.Info.DirectoryPath & NUT01_CNSENDLOG) <> "" Then
            Kill(My.Application.Info.DirectoryPath & NUT01_CNSENDLOG)
        End If

        '実行ファイル名
        strFile = My.Application.Info.DirectoryPath & NUT01_CNSBAT

        ' The path is wrapped in quotes so that a folder containing spaces still runs as one
        ' command.
        blnRet = ShellExec_Proc("""" & strFile & """", lngCode, strErrMsg)

        '起動に失敗した場合
        If Not blnRet Then
            MsgBox("バッチ実行処理でエラーが発生しました。" & vbNewLine & " エラー原因を取り除き、再度実行してください。" & vbNewLine & " Code=" & lngCode & vbNewLine & " Reason=" & strErrMsg, MsgBoxStyle.Critical, g_strMsgTitol)
            Exit Sub
        End If

        ' Reached only after the batch process has exited, so end.log is complete by now.
        Call EndLog_Dsp()

        Exit Sub

ERR_Proc:
        MsgBox("NUT01(cmdRun_Click)でエラーが発生しました。" & vbNewLine & vbNewLine & " Code=" & Err.Number & vbNewLine & " Reason=" & Err.Description, MsgBoxStyle.Critical, g_strMsgTitol)

    End Sub

    ''' <summary>
    ''' Starts the command without Shell's own wait, then polls its exit code every 100 ms while
    ''' pumping window messages, and returns True once the process has exited. Any error copies
    ''' Err.Number and Err.Description into lngCode and strErrMsg and returns False.
    ''' </summary>
    Public Function ShellExec_Proc(strFile As String, ByRef lngCode As Integer, ByRef strErrMsg As String) As Boolean
        'WinAPIをしようし、処理が完全に終了するのを待つ

        Dim lhProc As Integer
        Dim lngRet As Integer
        Dim lpExitCode As Integer
        Dim iResult As Integer

        On Error GoTo ERR_Proc
        ShellExec_Proc = True

        ' Style 0 hides the window. Shell returns the process ID, which OpenProcess turns into a
        ' handle that allows the exit code to be queried.
        lngRet = Shell(strFile, 0, False)
        lhProc = OpenProcess(PROCESS_QUERY_INFORMATION, 1, lngRet)

        ' Sleep keeps the loop from spinning, and DoEvents keeps window messages flowing while the
        ' batch runs.
        Do
            iResult = GetExitCodeProcess(lhProc, lpExitCode)
            Call Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Loop While lpExitCode = STILL_ACTIVE

        iResult = CloseHandle(lhProc)

        Exit Function

ERR_Proc:
        lngCode = Err.Number
        strErrMsg = Err.Description
        ShellExec_Proc = False

    End Function

    ''' <summary>
    ''' Rebuilds UpDate.bat line by line from UpDate.dat, keeping every line in its order, and
    ''' returns True on success.
    ''' </summary>
    Function UpDate_Henkan() As Boolean

        '１ファイル＝１バージョンの更新で使用する、実行ファイルを複写する

        On Error Resume Next

        Dim strData As String
        Dim fn1 As Short
        Dim fn2 As Short
        UpDate_Henkan = False

        '実行バッチファイルが存在する場合は削除
        Kill(My.Application.Info.DirectoryPath & NUT01_CNSBAT)
        On Error GoTo DBG_ERROR

        fn1 = FreeFile()
        ' Output mode creates the batch file fresh before any lines are written.
        FileOpen(fn1, My.Application.Info.DirectoryPath & NUT01_CNSBAT, OpenMode.Output)

        fn2 = FreeFile()
        FileOpen(fn2, My.Application.Info.DirectoryPath & NUT01_CNSDAT, OpenMode.Input)

        Do Until EOF(fn2)
            'ファイル読み込み
            strData = LineInput(fn2)
            '[UPDATEDIR]内容を置換する
            Do Until InStr(1, strData, NUT01_CNSUPDATEDIR, CompareMethod.Text) <= 0
                strData = Replace(strData, NUT01_CNSUPDATEDIR, g_strAppPath, 1, -1, CompareMethod.Text)
            Loop
            '[INSTALLDIR]内容を置き換える
            Do Until InStr(1, strData, NUT01_CNSINSTALLDIR, CompareMethod.Text) <= 0
                strData = Replace(strData, NUT01_CNSINSTALLDIR, g_strDsnPath, 1, -1, CompareMethod.Text)
            Loop
            'ファイル書き込み
            PrintLine(fn1, strData)
        Loop

        FileClose(fn2)
        FileClose(fn1)

        UpDate_Henkan = True
        Exit Function

DBG_ERROR:

        FileClose(fn2)
        FileClose(fn1)

        ' After this message the application terminates, so main never runs a batch that was only
        ' partly written.
        MsgBox("NUT01(UpDate_Henkan)でエラーが発生しました。" & vbNewLine & vbNewLine & " Code=" & Err.Number & vbNewLine & " Reason=" & Err.Description, MsgBoxStyle.Critical, g_strMsgTitol)

        End

    End Function

    ''' <summary>
    ''' Returns True only when no line carries either status. An OK line deletes the log and an NG
    ''' line shows an error, and both return False. A missing or unreadable log goes to the error
    ''' handler.
    ''' </summary>
    Function EndLog_Dsp() As Boolean
        '処理の実行結果を示す終了ログを読み込み
        '   STS=1(OK)の場合、終了ログを削除
        '   STS=0(NG)の場合、NG内容をメッセージ表示

        On Error GoTo EndLog_Dsp_ERROR

        EndLog_Dsp = False

        Dim strData As String
        Dim fn1 As Short

        fn1 = FreeFile()
        FileOpen(fn1, My.Application.Info.DirectoryPath & NUT01_CNSENDLOG, OpenMode.Input)

        Do Until EOF(fn1)
            'ファイル読み込み
            strData = LineInput(fn1)

            'STATUS=OK？
            If InStr(1, strData, NUT01_CNSOK, CompareMethod.Binary) > 0 Then

                ' The file is closed first because Kill fails on a file that is still open.
                FileClose(fn1)

                '終了ログが存在する場合は削除
                If Dir$(My.Application.Info.DirectoryPath & NUT01_CNSENDLOG) <> "" Then
                    Kill(My.Application.Info.DirectoryPath & NUT01_CNSENDLOG)
                End If

                Exit Function
                'STATUS=NG？
            ElseIf InStr(1, strData, NUT01_CNSNO, CompareMethod.Binary) > 0 Then

                MsgBox("更新プログラムでエラーが発生しました。", MsgBoxStyle.Critical, g_strMsgTitol)
                FileClose(fn1)

                Exit Function

            End If

        Loop

        FileClose(fn1)

        EndLog_Dsp = True

        Exit Function

EndLog_Dsp_ERROR:

        FileClose(fn1)
        MsgBox("NUT01(EndLog_Dsp)でエラーが発生しました。" & vbNewLine & vbNewLine & " Code=" & Err.Number & vbNewLine & " Reason=" & Err.Description, MsgBoxStyle.Critical, g_strMsgTitol)

    End Function
End Module
