''' <summary>
''' UpdateIniFile (032): ./run.sh UpdateIniFile INI SECTION KEY VALUE
''' </summary>
Public Class UpdateIniFileTests

    ''' <summary>
    ''' INI files are written in Shift_JIS so Japanese keys and values round-trip through the
    ''' program.
    ''' </summary>
    Private Shared Function NewIni(ByVal text As String) As String
        Dim ini As String = Path.Combine(Suite.TempDir(), "a.ini")
        File.WriteAllText(ini, text, Suite.Sjis)
        Return ini
    End Function

    <Fact>
    Public Sub WritesTheKeyAndExitsZero()
        Dim ini As String = NewIni("[S]" & vbCrLf & "K=1" & vbCrLf & "[T]" & vbCrLf & "A=2" & vbCrLf)
        ' Lower-case "s" and "k" update [S] K, so the section and key are matched without regard
        ' to case, and the file keeps its original casing.
        Assert.Equal(0, Suite.Run("UpdateIniFile", ini, "s", "k", "9"))
        ' A key missing from an existing section is appended at the end of that section, after
        ' A=2.
        Assert.Equal(0, Suite.Run("UpdateIniFile", ini, "T", "B", "3"))
        ' A section that does not exist is appended at the end of the file together with its key.
        Assert.Equal(0, Suite.Run("UpdateIniFile", ini, "U", "C", "4"))
        Assert.Equal("[S]" & vbCrLf & "K=9" & vbCrLf & "[T]" & vbCrLf & "A=2" & vbCrLf & "B=3" & vbCrLf & "[U]" & vbCrLf & "C=4" & vbCrLf, File.ReadAllText(ini))
    End Sub

    <Fact>
    Public Sub BlankValueDeletesTheKey()
        Dim ini As String = NewIni("[S]" & vbCrLf & "K=1" & vbCrLf & "L=3" & vbCrLf & "[T]" & vbCrLf & "A=2" & vbCrLf)
        ' A value of a single space removes the K line. L and section [T] keep their order.
        Assert.Equal(0, Suite.Run("UpdateIniFile", ini, "S", "K", " "))
        Assert.Equal("[S]" & vbCrLf & "L=3" & vbCrLf & "[T]" & vbCrLf & "A=2" & vbCrLf, File.ReadAllText(ini))
    End Sub

    <Fact>
    Public Sub MissingFileChangesNothing()
        Dim ini As String = Path.Combine(Suite.TempDir(), "none.ini")
        ' The exit code is not checked. The file must still not exist, so the program never
        ' creates it.
        Suite.Run("UpdateIniFile", ini, "S", "K", "1")
        Assert.False(File.Exists(ini))
    End Sub

    <Fact>
    Public Sub JapaneseValueReadsBackUnchanged()
        ' Windows と同じく Shift_JIS の INI の中に Shift_JIS で書かれる
        Dim ini As String = NewIni("[S]" & vbCrLf & "名=平成" & vbCrLf & "K=1" & vbCrLf)
        ' The new Japanese value is written after an existing Japanese key, and the whole file is
        ' read back as Shift_JIS.
        Assert.Equal(0, Suite.Run("UpdateIniFile", ini, "S", "K", "令和元年"))
        Assert.Equal("[S]" & vbCrLf & "名=平成" & vbCrLf & "K=令和元年" & vbCrLf, File.ReadAllText(ini, Suite.Sjis))
    End Sub

End Class
