''' <summary>
''' SELBELIA89 (006): N_Denso.ini / N_DensoEx.ini のキー、データベースの横の Download と MyNumber フォルダ、N1030_DATASBTTBL の 20 行。
''' </summary>
Public Class SELBELIA89Tests

    <Fact>
    Public Sub WritesItsIniKeysFoldersAndN1030Rows()
        Suite.FreshDb("N_DensoDB")
        ' Both ini files are reset from the test data before the run.
        For Each f As String In {"N_Denso.ini", "N_DensoEx.ini"}
            File.Copy(Path.Combine(Suite.Root, "data", f), Path.Combine(Suite.Out, f), True)
        Next
        For Each d As String In {"Download", "MyNumber"}
            ' The folders are removed first, so their presence afterwards proves the run created
            ' them.
            If Directory.Exists(Path.Combine(Suite.Out, d)) Then Directory.Delete(Path.Combine(Suite.Out, d), True)
        Next

        Suite.Run("SELBELIA89")

        Assert.False(File.Exists(Path.Combine(Suite.Out, "SELBELIA89.log")))
        Dim denso As String = File.ReadAllText(Path.Combine(Suite.Out, "N_Denso.ini"))
        ' \S+ stands for the folder path before MyNumber, which must contain no whitespace. The
        ' folders are written with backslash separators.
        Assert.Matches("\[Option InformationPH\]\r\nUseInFileFolderPH=\S+MyNumber\\FileH\\Send\r\nUseOutFileFolderPH=\S+MyNumber\\FileH\\Recv\r\n", denso)
        Assert.Matches("\[Option InformationPS\]\r\nUseInFileFolderPS=\S+MyNumber\\FileS\\Send\r\nUseOutFileFolderPS=\S+MyNumber\\FileS\\Recv\r\n", denso)
        Assert.Contains("[Display Flag]" & vbCrLf & "TreePrintDispFlagPH=1" & vbCrLf & "TreePrintDispFlagPS=1" & vbCrLf & "NoboriDispFlagPH=0" & vbCrLf & "NoboriDispFlagPS=0" & vbCrLf &
                        "TekiseiDispFlagPH=0" & vbCrLf & "TekiseiDispFlagPS=0" & vbCrLf & "EncDispFlagPH=1" & vbCrLf & "EncDispFlagPS=1" & vbCrLf, denso)
        ' The whole of N_DensoEx.ini is compared, so the run must leave no other keys or sections
        ' in it.
        Assert.Equal("[NPA01 Information]" & vbCrLf & "DownloadUse=0" & vbCrLf & "RegistryPath=Installer\Products\DD39058C736502848A4E074EF7BC228B" & vbCrLf,
                     File.ReadAllText(Path.Combine(Suite.Out, "N_DensoEx.ini")))
        ' The Work folders are checked too, although neither ini file names them.
        For Each d As String In {"Download/NPA01", "MyNumber/FileH/Send", "MyNumber/FileH/Recv", "MyNumber/FileH/Work", "MyNumber/FileS/Send", "MyNumber/FileS/Recv", "MyNumber/FileS/Work"}
            Assert.True(Directory.Exists(Path.Combine(Suite.Out, d)), d)
        Next
        ' A count of 20 over these 20 codes means every listed kind exists with print use 0, user
        ' NAA01 and a non-empty name.
        Assert.Equal({"20"}, Suite.Query("N_DensoDB", "SELECT COUNT(*) FROM N1030_DATASBTTBL WHERE N1030_PRINTUSEKBN = '0' AND N1030_SYSUSERID = 'NAA01' AND length(N1030_DATASBTNM) > 0 AND N1030_DATASBT IN " &
            "('5J1','5J2','5J3','5J4','B1F','B2F','B3F','B4F','BCH','BDJ','BMD','E17','E18','E1F','E2F','E3F','E4F','ECG','EDI','EMD');"))
    End Sub

End Class
