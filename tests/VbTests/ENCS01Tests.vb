''' <summary>
''' ENCS01 (004): ENCS01_COM.Encryotion / Decryption を COM のクライアントと同じく呼ぶ。鍵は out/ENCS01.ini ([SENDER01] RECIPIENT01=...)。
''' </summary>
Public Class ENCS01Tests

    ''' <summary>
    ''' The key file lives in the shared output folder, so every test here reads it, and any test
    ''' that rewrites or moves it must put it back in a Finally block so that later tests still find
    ''' [SENDER01].
    ''' </summary>
    Private Shared ReadOnly Ini As String = Path.Combine(Suite.Out, "ENCS01.ini")

    ''' <summary>
    ''' Writes a fixed Shift_JIS plain text under the name 送付データ.txt and returns its path.
    ''' Encryption and decryption keep this file name in their output folder, which is why the
    ''' expected output paths below are built from it.
    ''' </summary>
    Private Shared Function Plain(ByVal dir As String) As String
        Dim file As String = Path.Combine(dir, "送付データ.txt")
        IO.File.WriteAllText(file, "伝送データ 0123456789", Suite.Sjis)
        Return file
    End Function

    <Fact>
    Public Sub EncryotionWritesTheEncryptedFileInOutDir()
        Dim d As String = Suite.TempDir()
        Dim src As String = Plain(d)
        Dim outDir As String = Directory.CreateDirectory(Path.Combine(d, "out")).FullName
        Dim work As String = Path.Combine(d, "work")
        Dim dst As String = Path.Combine(outDir, "送付データ.txt")
        ' The result is one comma-joined string: output path, code, message, work folder. Success
        ' gives code 0 and an empty message, for example "<outDir>\送付データ.txt,0,,<work>".
        Assert.Equal(dst & ",0,," & work, New ENCS01.ENCS01_COM().Encryotion(src, outDir, work, "SENDER01", "RECIPIENT01"))
        ' Only checks that the bytes changed; that they come back unchanged is checked by the
        ' decryption test.
        Assert.NotEqual(File.ReadAllBytes(src), File.ReadAllBytes(dst))
    End Sub

    <Fact>
    Public Sub DecryptionGivesTheOriginalBack()
        Dim d As String = Suite.TempDir()
        Dim src As String = Plain(d)
        Dim com As New ENCS01.ENCS01_COM()
        ' Field 0 of the comma-joined result is the encrypted file's path, which is passed
        ' straight to Decryption.
        Dim enc As String = com.Encryotion(src, Directory.CreateDirectory(Path.Combine(d, "enc")).FullName, d, "SENDER01", "RECIPIENT01").Split(","c)(0)
        Dim decDir As String = Directory.CreateDirectory(Path.Combine(d, "dec")).FullName
        Dim dec As String = Path.Combine(decDir, "送付データ.txt")
        ' Decryption is given only the sender section, not a recipient, so it has to find the
        ' right key itself.
        Assert.Equal(dec & ",0,," & d, com.Decryption(enc, decDir, d, "SENDER01"))
        Assert.Equal(File.ReadAllBytes(src), File.ReadAllBytes(dec))
    End Sub

    <Fact>
    Public Sub JapaneseAndBase64PasswordsOfAShiftJisIniDecrypt()
        ' 復号化は [SENDER02] のパスワードを順に試す: 日本語のパスワードと '=' を含むパスワード
        Dim d As String = Suite.TempDir()
        Dim src As String = Plain(d)
        ' The raw bytes are saved so that the Shift_JIS file can be put back byte for byte.
        Dim saved As Byte() = File.ReadAllBytes(Ini)
        ' Replaces the whole file with a [SENDER02] section only, so the restore in Finally is
        ' what gives [SENDER01] back to the other tests.
        File.WriteAllText(Ini, "[SENDER02]" & vbCrLf & "RECIPIENT01=伝送データの鍵" & vbCrLf & "RECIPIENT02=QUJDREVGRw==" & vbCrLf, Suite.Sjis)
        Try
            Dim com As New ENCS01.ENCS01_COM()
            ' Each recipient gets its own enc and dec folders, so the second pass cannot overwrite
            ' or reuse the first pass's output.
            For Each recipient As String In {"RECIPIENT01", "RECIPIENT02"}
                Dim enc As String = com.Encryotion(src, Directory.CreateDirectory(Path.Combine(d, "enc" & recipient)).FullName, d, "SENDER02", recipient).Split(","c)(0)
                Dim decDir As String = Directory.CreateDirectory(Path.Combine(d, "dec" & recipient)).FullName
                Assert.Equal(Path.Combine(decDir, "送付データ.txt") & ",0,," & d, com.Decryption(enc, decDir, d, "SENDER02"))
                Assert.Equal(File.ReadAllBytes(src), File.ReadAllBytes(Path.Combine(decDir, "送付データ.txt")))
            Next
        Finally
            File.WriteAllBytes(Ini, saved)
        End Try
    End Sub

    <Fact>
    Public Sub MissingSettingsKeyInputOrAWrongKeyGiveTheirCodeAndMessage()
        Dim d As String = Suite.TempDir()
        Dim src As String = Plain(d)
        Dim com As New ENCS01.ENCS01_COM()
        ' On failure the path field is empty, the code is 2, and the message names the key file's
        ' full path and the missing section and key.
        Assert.Equal(",2,指定されたIniファイル[" & Ini & "]に[SENDER01]の[NOBODY]の暗号化キーがありません。," & d, com.Encryotion(src, d & "/x", d, "SENDER01", "NOBODY"))
        Assert.Equal(",2,指定されたIniファイル[" & Ini & "]に[NOBODY]の暗号化キーがありません。," & d, com.Decryption(src, d & "/x", d, "NOBODY"))
        ' A missing plain file gives code -1, not 2, and the message does not mention the key
        ' file.
        Assert.Equal(",-1,平文ファイルが存在しません。," & d, com.Encryotion(src & ".none", d & "/x", d, "SENDER01", "RECIPIENT01"))
        ' 別のパスワードで暗号化したファイルは [SENDER01] の鍵では復号できない
        Dim other As String = Path.Combine(Directory.CreateDirectory(Path.Combine(d, "enc")).FullName, "送付データ.txt")
        ' Produces a validly encrypted file whose password is not in the key file, so decryption
        ' can only fail on the key.
        Zalvonor.NDLC050.EncryptProcAES(src, other, "別のパスワード", "", "")
        ' Only the leading ",2," is compared, so the wording of the wrong-key message is not fixed
        ' by this test.
        Assert.Equal(",2,", com.Decryption(other, Directory.CreateDirectory(Path.Combine(d, "dec")).FullName, d, "SENDER01").Substring(0, 3))
        ' A failed decryption must not leave a partial output file in the target folder.
        Assert.False(File.Exists(Path.Combine(d, "dec", "送付データ.txt")))
        ' The key file is renamed rather than deleted, so the Finally block can move it back even
        ' when the assertion fails.
        File.Move(Ini, Ini & ".bak")
        Try
            Assert.Equal(",2,指定されたIniファイル[" & Ini & "]が見つかりませんでした。," & d, com.Encryotion(src, d & "/x", d, "SENDER01", "RECIPIENT01"))
        Finally
            File.Move(Ini & ".bak", Ini)
        End Try
    End Sub

End Class
