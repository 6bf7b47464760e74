Imports System.Text

''' <summary>
''' 漢字コード変換: 固定長レコードの漢字項目 (属性4) は JIS コード (JIS X 0208 の区点を 1 文字 2 バイト、
''' エスケープなし) で持ち、ＣＳＶ側はシステムのコードページ Shift_JIS の文字で持つ。
''' 2 バイト文字でないものはそのまま渡す。
''' </summary>
Module KanjiCodeConverter

    '   Shift_JIS の文字列を JIS コードの文字列に変換する
    Public Sub pf_z_cvSjisToJis(ByVal strSjis As String, ByRef strJis As String)

        Dim objSjis As Encoding = Encoding.GetEncoding(932)
        ' Appending "" turns a Nothing input into an empty string before it is encoded.
        Dim bytSjis() As Byte = objSjis.GetBytes(strSjis & "")
        Dim strOut As New StringBuilder
        Dim intPos As Integer = 0
        Dim s1 As Integer
        Dim s2 As Integer

        Do While intPos < bytSjis.Length
            s1 = bytSjis(intPos)
            ' Lead bytes are &H81 to &H9F and &HE0 to &HFC. A lead byte at the very end has no
            ' trail byte and is copied as a single byte.
            If ((s1 >= &H81 And s1 <= &H9F) Or (s1 >= &HE0 And s1 <= &HFC)) And intPos + 1 < bytSjis.Length Then
                '   2 バイト文字: 第1バイトが区の組、第2バイトが奇数区か偶数区かと点を表す
                s2 = bytSjis(intPos + 1)
                ' Moving &HE0 and above down by &H40 makes the lead bytes continue straight after
                ' &H9F.
                If s1 >= &HE0 Then s1 = s1 - &H40
                If s2 >= &H9F Then
                    ' A trail byte of &H9F or above means an even row. Lead &H88 with trail &H9F
                    ' gives &H30, &H21.
                    strOut.Append(ChrW((s1 - &H70) * 2)).Append(ChrW(s2 - &H7E))
                Else
                    If s2 >= &H80 Then s2 = s2 - 1
                    ' Odd row, with trail bytes of &H80 and above shifted down to skip &H7F. Lead
                    ' &H81 with trail &H40 gives &H21, &H21.
                    strOut.Append(ChrW((s1 - &H70) * 2 - 1)).Append(ChrW(s2 - &H1F))
                End If
                intPos = intPos + 2
            Else
                strOut.Append(objSjis.GetString(bytSjis, intPos, 1))
                intPos = intPos + 1
            End If
        Loop
        strJis = strOut.ToString()

    End Sub

    '   JIS コードの文字列を Shift_JIS の文字列に変換する
    Public Sub pf_z_cvJisToSjis(ByVal strJis As String, ByRef strSjis As String)

        Dim objSjis As Encoding = Encoding.GetEncoding(932)
        Dim bytSjis As New System.Collections.Generic.List(Of Byte)
        Dim intPos As Integer = 1
        Dim j1 As Integer
        Dim j2 As Integer
        Dim s1 As Integer
        Dim s2 As Integer

        Do While intPos <= Len(strJis)
            j1 = AscW(Mid(strJis, intPos, 1))
            j2 = If(intPos < Len(strJis), AscW(Mid(strJis, intPos + 1, 1)), 0)
            ' Any two adjacent characters whose codes both lie in &H21 to &H7E are taken as one
            ' JIS pair. Otherwise one character is encoded to Shift_JIS bytes as it is.
            If j1 >= &H21 And j1 <= &H7E And j2 >= &H21 And j2 <= &H7E Then
                '   奇数区は点 + &H1F (&H7F を飛ばす)、偶数区は点 + &H7E。第1バイトは 2 区ごと
                If (j1 And 1) = 1 Then
                    s2 = j2 + &H1F
                    If s2 >= &H7F Then s2 = s2 + 1
                Else
                    s2 = j2 + &H7E
                End If
                ' Trace for &H30, &H21: the even row gives trail &H9F, and the lead is (&H31)\2 +
                ' &H70 = &H88. Leads of &HA0 and above move up by &H40 into the &HE0 range.
                s1 = (j1 + 1) \ 2 + &H70
                If s1 >= &HA0 Then s1 = s1 + &H40
                bytSjis.Add(CByte(s1))
                bytSjis.Add(CByte(s2))
                intPos = intPos + 2
            Else
                bytSjis.AddRange(objSjis.GetBytes(Mid(strJis, intPos, 1)))
                intPos = intPos + 1
            End If
        Loop
        ' The bytes are collected first and decoded once, so each lead and trail pair becomes one
        ' character.
        strSjis = objSjis.GetString(bytSjis.ToArray())

    End Sub

End Module
