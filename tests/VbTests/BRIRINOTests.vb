Imports Microsoft.Win32

''' <summary>
''' BRIRINO (026): HKCR\Installer\Assemblies の NAA01.exe からインストール先 (ドライブのルート\NAA01) を求め、
''' その N_Entry.ini の [Other Information] Nengou を書き換える。Mono のレジストリにキーを作って動かす。
''' </summary>
Public Class BRIRINOTests

    Private Const KEY As String = "Installer\Assemblies"
    ''' <summary>
    ''' The test with withEntry False leaves this subkey out and expects the install-path lookup to
    ''' fail.
    ''' </summary>
    Private Const ENTRY As String = "C:|NAA01|NAA01.exe"
    Private Shared ReadOnly IniPath As String = "/NAA01/N_Entry.ini"

    Private Shared Function RunWith(ByVal withEntry As Boolean) As String
        Dim err As String = Path.Combine(Suite.Out, "BRIRINO.err")
        ' The folder's and the ini's previous state are saved so that Finally can restore them.
        Dim hadDir As Boolean = Directory.Exists("/NAA01")
        Dim saved As Byte() = If(File.Exists(IniPath), File.ReadAllBytes(IniPath), Nothing)
        ' The parent key is always created, so the two tests differ only in whether ENTRY exists;
        ' the parent is not removed afterwards.
        Registry.ClassesRoot.CreateSubKey(KEY).Close()
        If withEntry Then Registry.ClassesRoot.CreateSubKey(KEY & "\" & ENTRY).Close()
        Try
            Directory.CreateDirectory("/NAA01")
            ' The start file has Nengou before Ver, in Suite.Sjis with CRLF line ends.
            File.WriteAllText(IniPath, "[Other Information]" & vbCrLf & "Nengou=1:明治/2:大正" & vbCrLf & "Ver=1" & vbCrLf, Suite.Sjis)
            Suite.Run("BRIRINO")
            ' The result is the ini text plus, if the program wrote its error file, "ERR:" and
            ' that file's text.
            Return File.ReadAllText(IniPath, Suite.Sjis) & If(File.Exists(err), "ERR:" & File.ReadAllText(err), "")
        Finally
            If withEntry Then Registry.ClassesRoot.DeleteSubKeyTree(KEY & "\" & ENTRY)
            If saved IsNot Nothing Then File.WriteAllBytes(IniPath, saved) Else File.Delete(IniPath)
            ' Directory.Delete only succeeds on an empty folder; the ini was deleted on the line
            ' above.
            If Not hadDir Then Directory.Delete("/NAA01")
        End Try
    End Function

    <Fact>
    Public Sub RewritesTheEraListOfTheInstalledN_EntryIni()
        ' Expected: Nengou moved after Ver and three eras appended to the two already there.
        Assert.Equal("[Other Information]" & vbCrLf & "Ver=1" & vbCrLf & "Nengou=1:明治/2:大正/3:昭和/4:平成/5:令和" & vbCrLf, RunWith(True))
    End Sub

    <Fact>
    Public Sub WithoutTheInstallerEntryWritesItsErrorFile()
        Dim result As String = RunWith(False)
        ' Without the entry the ini keeps its original era list.
        Assert.Contains("Nengou=1:明治/2:大正" & vbCrLf, result)
        Assert.Contains("ERR:", result)
        Assert.Contains("インストールパスの取得が失敗しました。", result)
    End Sub

End Class
