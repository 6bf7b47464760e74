Imports System.IO
Imports Zalvonor

''' <summary>
''' ファイルの暗号化・復号化 (ENCS01_COM が共有のインスタンスで呼ぶ)。
''' 鍵は N_ValderiaDB のフォルダ (ENCS01M01.GetADODBPath) の ENCS01.ini に、送信元をセクション、送信先をキーとして置く:
'''   [送信元]
'''   送信先=パスワード
''' 暗号化は [Transmitter] の Recipient のパスワードで、復号化は [Specific] (ファイルの送信元) の各パスワードを順に試して行う。
''' 暗号そのものは NDLC050 (AES) が行い、その結果コードとメッセージを ResultCipher で返す。設定の誤りはコード 2。
''' </summary>
Public Class ENCS01

    ''' <summary>
    ''' The INI file is looked up in the folder from GetADODBPath in both directions, so one INI
    ''' file holds the keys for every sender.
    ''' </summary>
    Private Const INI_FILE As String = "ENCS01.ini"
    ''' <summary>
    ''' One INI reader per ENCS01 instance, shared by Encryption and Decryption. Each call hands it
    ''' the INI path again.
    ''' </summary>
    Private m_objIni As New ENCS01C02

    ''' <summary>
    ''' inFilePath を outDirPath に同じ名前で暗号化する
    ''' </summary>
    Public Function Encryption(ByVal inFilePath As String, ByVal outDirPath As String, ByVal workDirPath As String, ByVal Transmitter As String, ByVal Recipient As String) As ResultCipher

        Dim strErrMsg As String = String.Empty
        Dim strErrCode As String = String.Empty

        Try
            Dim strIniPath As String = Path.Combine(GetADODBPath(), INI_FILE)
            If File.Exists(strIniPath) = False Then
                ' Configuration errors return code 2 with an empty output path. workDirPath is
                ' only handed back in the result, in every branch.
                Return New ResultCipher(String.Empty, 2, "指定されたIniファイル[" & strIniPath & "]が見つかりませんでした。", workDirPath)
            End If

            ' The section is Transmitter and the key is Recipient. An empty result is treated as a
            ' missing key, so an empty password is rejected the same way.
            Dim strPassword As String = m_objIni.IniRead_Key(strIniPath, Transmitter, Recipient)
            If strPassword = String.Empty Then
                Return New ResultCipher(String.Empty, 2, "指定されたIniファイル[" & strIniPath & "]に[" & Transmitter & "]の[" & Recipient & "]の暗号化キーがありません。", workDirPath)
            End If

            ' The output keeps the input file name. For example, C:\in\a.dat with outDirPath
            ' D:\out gives D:\out\a.dat.
            Dim strOutPath As String = Path.Combine(outDirPath, Path.GetFileName(inFilePath))
            If NDLC050.EncryptProcAES(inFilePath, strOutPath, strPassword, strErrMsg, strErrCode) = False Then
                ' The result code is the error code string converted with CInt. A value CInt
                ' cannot convert raises, and the Catch below reports code 2 instead.
                Return New ResultCipher(String.Empty, CInt(strErrCode), strErrMsg, workDirPath)
            End If

            Return New ResultCipher(strOutPath, 0, String.Empty, workDirPath)

        Catch ex As Exception
            ' Any exception, including one from GetADODBPath or CInt, becomes code 2 with the
            ' exception message.
            Return New ResultCipher(String.Empty, 2, ex.Message, workDirPath)
        End Try

    End Function

    ''' <summary>
    ''' InFilePath を outDirPath に同じ名前で復号化する
    ''' </summary>
    Public Function Decryption(ByVal InFilePath As String, ByVal outDirPath As String, ByVal workDirPath As String, ByVal Specific As String) As ResultCipher

        Dim strErrMsg As String = String.Empty
        Dim strErrCode As String = String.Empty

        Try
            Dim strIniPath As String = Path.Combine(GetADODBPath(), INI_FILE)
            If File.Exists(strIniPath) = False Then
                Return New ResultCipher(String.Empty, 2, "指定されたIniファイル[" & strIniPath & "]が見つかりませんでした。", workDirPath)
            End If

            ' キー名を Nothing にするとセクションのキーの一覧が返る (空ならセクションが無い)
            If m_objIni.IniRead_Key(strIniPath, Specific, Nothing) = String.Empty Then
                ' This only shows that the section has at least one key. It does not check that
                ' any password in it is non-empty.
                Return New ResultCipher(String.Empty, 2, "指定されたIniファイル[" & strIniPath & "]に[" & Specific & "]の暗号化キーがありません。", workDirPath)
            End If

            Dim strOutPath As String = Path.Combine(outDirPath, Path.GetFileName(InFilePath))
            For Each row As DataRow In m_objIni.IniRead_Section(strIniPath, Specific).Rows
                ' Each row's KEY column names a key in the Specific section, and its password is
                ' read again with IniRead_Key and tried in row order. Every attempt writes to the
                ' same strOutPath, and the first success returns.
                If NDLC050.DecryptProcAES(InFilePath, strOutPath, m_objIni.IniRead_Key(strIniPath, Specific, row("KEY")), strErrMsg, strErrCode) = True Then
                    Return New ResultCipher(strOutPath, 0, String.Empty, workDirPath)
                End If
            Next

            ' どのキーでも復号できなかった (最後のキーの結果)
            Return New ResultCipher(String.Empty, CInt(strErrCode), strErrMsg, workDirPath)

        Catch ex As Exception
            ' Exceptions while trying keys also end the loop and return code 2.
            Return New ResultCipher(String.Empty, 2, ex.Message, workDirPath)
        End Try

    End Function

End Class
