<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Visual Basic tests of the Visual Basic parts; they share the C# Suite helpers (CsTests).
''' </summary>
Public Class SuiteTests
    <Fact>
    Public Sub UpdateIniFileWithWrongArgumentCountChangesNothing()
        Dim d As String = Suite.TempDir()
        Dim ini As String = Path.Combine(d, "a.ini")
        File.WriteAllText(ini, "[S]" & vbCrLf & "K=1" & vbCrLf)
        Suite.Run("UpdateIniFile", ini, "S", "K")
        Assert.Equal("[S]" & vbCrLf & "K=1" & vbCrLf, File.ReadAllText(ini))
    End Sub
End Class
