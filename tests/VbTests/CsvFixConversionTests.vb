''' <summary>
''' CsvFixConversion (017): CsvFixConverter.CsvFix_Conv が定義フォルダの rechd/recdt/reced/&lt;識別子&gt;&lt;種別&gt;.def で
''' 固定長レコードをＣＳＶに (区分 1)、ＣＳＶを固定長に (区分 2) 変換する。cv_err.log はカレントフォルダに書かれる。
''' </summary>
Public Class CsvFixConversionTests
    Implements IDisposable

    ' 属性 1 (ゼロ埋め数字)、2 (符号付きゾーン)、3 (半角)、4 (漢字、JIS で 1 文字 2 バイト)。漢字は明細共通部に置く
    Private Shared ReadOnly FixedRecords() As String = {
        "1" & "20240131" & "ABC   ",
        "2" & "00001" & ";3ED!!!!!!" & "9001" & "000123M" & "ﾃｽﾄ  ",
        "2" & "00002" & "0%!!!!!!!!" & "9001" & "000500{" & "XY   ",
        "3" & "00002"}
    ''' <summary>
    ''' CSV form of FixedRecords: signed zoned items become plain numbers ("000123M" gives -1234,
    ''' "000500{" gives 5000), text items keep their trailing spaces in quotes, and each kanji item
    ''' is paired with the fixed bytes in the same position.
    ''' </summary>
    Private Shared ReadOnly CsvRecords() As String = {
        "1,20240131,""ABC   """,
        "2,00001,""山田　　　"",9001,-1234,""ﾃｽﾄ  """,
        "2,00002,""哀　　　　"",9001,5000,""XY   """,
        "3,00002"}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder; the constructor
    ''' makes it the current directory so cv_err.log is written there.
    ''' </summary>
    Private ReadOnly m_Dir As String = Suite.TempDir()
    ''' <summary>
    ''' Saved before the constructor changes it, so Dispose can restore it.
    ''' </summary>
    Private ReadOnly m_Cwd As String = Environment.CurrentDirectory

    Public Sub New()
        Environment.CurrentDirectory = m_Dir
        Directory.CreateDirectory(Path.Combine(m_Dir, "def"))
        ' The header line's fourth field is the sum of the item lengths and its fifth the item
        ' count, e.g. rechd 1+8+6 = 15 with 3 items; a detail record is recdt (1+5+10 = 16)
        ' followed by 9001D1 (4+7+5 = 16), 32 characters in all.
        WriteSjis("def/rechd.def", "HD,ヘッダー,0,15,3", "1,レコード種別,1,1", "2,作成日,1,8", "3,名称,3,6")
        WriteSjis("def/recdt.def", "DT,明細共通,0,16,3", "1,レコード種別,1,1", "2,連番,1,5", "3,氏名,4,10")
        WriteSjis("def/9001D1.def", "9001,明細,0,16,3", "1,識別子,1,4", "2,金額,2,7", "3,備考,3,5")
        WriteSjis("def/reced.def", "TR,トレーラー,0,6,2", "1,レコード種別,1,1", "2,件数,1,5")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_Cwd
    End Sub

    Private Function WriteSjis(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim file As String = Path.Combine(m_Dir, name)
        ' Lines are joined with CRLF and end with a final CRLF, which one test removes on purpose.
        System.IO.File.WriteAllText(file, String.Join(vbCrLf, lines) & vbCrLf, Suite.Sjis)
        Return file
    End Function

    Private Function Padded(ByVal records() As String) As String()
        ' Each record is padded with spaces to 2048 characters, the width the converter writes.
        Return Array.ConvertAll(records, Function(r) r.PadRight(2048))
    End Function

    Private Function Conv(ByVal objConv As CsvFixConversion.CsvFixConverter, ByVal kbun As String, ByVal moto As String, ByVal saki As String) As Integer
        ' The definition folder is passed with a trailing "/"; the last argument, the maximum
        ' record length, is always 0 here.
        Return objConv.CsvFix_Conv(kbun, Path.Combine(m_Dir, moto), Path.Combine(m_Dir, saki), Path.Combine(m_Dir, "def") & "/", 0)
    End Function

    <Fact>
    Public Sub FixedToCsvWritesEachItemTypeAsTheDefinitionsSay()
        WriteSjis("in.dat", Padded(FixedRecords))
        Dim objConv As New CsvFixConversion.CsvFixConverter()
        Assert.Equal(0, Conv(objConv, "1", "in.dat", "out.csv"))
        Assert.Equal(CsvRecords, System.IO.File.ReadAllLines(Path.Combine(m_Dir, "out.csv"), Suite.Sjis))
    End Sub

    <Fact>
    Public Sub CsvToFixedGivesTheFixedRecordsBackPaddedTo2048()
        WriteSjis("in.csv", CsvRecords)
        WriteSjis("expected.dat", Padded(FixedRecords))
        Dim objConv As New CsvFixConversion.CsvFixConverter()
        Assert.Equal(0, Conv(objConv, "2", "in.csv", "out.dat"))
        ' Compared byte for byte, so padding, encoding and line ends must all match.
        Assert.Equal(System.IO.File.ReadAllBytes(Path.Combine(m_Dir, "expected.dat")), System.IO.File.ReadAllBytes(Path.Combine(m_Dir, "out.dat")))
    End Sub

    <Fact>
    Public Sub CsvWithQuotedRecordTypesConvertsAndOneWithoutFinalCrLfEnds()
        ' Input() はレコード種別を引用符なしで取る
        Dim records() As String = Array.ConvertAll(CsvRecords, Function(r) """" & r.Substring(0, 1) & """" & r.Substring(1))
        WriteSjis("in.csv", records)
        WriteSjis("expected.dat", Padded(FixedRecords))
        Dim objConv As New CsvFixConversion.CsvFixConverter()
        Assert.Equal(0, Conv(objConv, "2", "in.csv", "out.dat"))
        Assert.Equal(System.IO.File.ReadAllBytes(Path.Combine(m_Dir, "expected.dat")), System.IO.File.ReadAllBytes(Path.Combine(m_Dir, "out.dat")))
        ' 最後の CRLF がないファイルは、トレーラーを読む途中でファイルの終わりを越える読み込みのエラーで終わる
        System.IO.File.WriteAllText(Path.Combine(m_Dir, "in.csv"), String.Join(vbCrLf, CsvRecords), Suite.Sjis)
        ' The failed run still leaves the header and both detail records in out.dat, but no
        ' trailer.
        Assert.Equal(-1, Conv(objConv, "2", "in.csv", "out.dat"))
        Assert.Equal(System.Linq.Enumerable.Take(Padded(FixedRecords), 3), System.IO.File.ReadAllLines(Path.Combine(m_Dir, "out.dat"), Suite.Sjis))
    End Sub

    <Fact>
    Public Sub HalfWidthKanjiItemThatFillsItsWidthIsWidened()
        ' The kanji item is 10 bytes wide at 2 bytes per character, so five half-width characters
        ' fill it exactly.
        WriteSjis("in.csv", CsvRecords(0), "2,00001,""ABCDE"",9001,-1234,""ﾃｽﾄ  """, CsvRecords(3))
        Dim objConv As New CsvFixConversion.CsvFixConverter()
        Assert.Equal(0, Conv(objConv, "2", "in.csv", "out.dat"))
        Assert.Equal(Padded(FixedRecords)(1).Replace(";3ED!!!!!!", "#A#B#C#D#E"), System.IO.File.ReadAllLines(Path.Combine(m_Dir, "out.dat"), Suite.Sjis)(1))
    End Sub

    <Theory>
    <InlineData("1", "in.dat", "out.csv")>
    <InlineData("2", "in.csv", "out.dat")>
    Public Sub UnknownRecordTypeIsRefusedAndItsFilesAreClosed(ByVal kbun As String, ByVal moto As String, ByVal saki As String)
        ' A file holding only the record type 4, which no definition covers.
        WriteSjis(moto, "4")
        Dim objConv As New CsvFixConversion.CsvFixConverter()
        Assert.Equal(-1, Conv(objConv, kbun, moto, saki))
        Assert.Equal("無効なレコードがあります。", objConv.Conv_Msg)
        ' The second call reuses the same object and file names; its success is what shows that
        ' the failed run closed its files.
        WriteSjis(moto, If(kbun = "1", Padded(FixedRecords), CsvRecords))
        Assert.Equal(0, Conv(objConv, kbun, moto, saki))
    End Sub

    <Fact>
    Public Sub WrongExtensionMissingInputOrDefinitionIsRefused()
        WriteSjis("in.csv", CsvRecords)
        Dim objConv As New CsvFixConversion.CsvFixConverter()
        ' Direction 1 expects fixed-length input, so a .csv input is refused.
        Assert.Equal(-1, Conv(objConv, "1", "in.csv", "out.csv"))
        Assert.Equal("入力ファイルにＣＳＶの情報がセットされています。", objConv.Conv_Msg)
        ' The input file does not exist.
        Assert.Equal(-1, Conv(objConv, "2", "none.csv", "out.dat"))
        Assert.Equal("入力ファイルを選択してください。", objConv.Conv_Msg)
        ' With the trailer definition gone, only Conv_Code is checked, as a string.
        System.IO.File.Delete(Path.Combine(m_Dir, "def/reced.def"))
        Assert.Equal(-1, Conv(objConv, "2", "in.csv", "out.dat"))
        Assert.Equal("53", objConv.Conv_Code)
    End Sub

    <Fact>
    Public Sub NonNumericValueIsLoggedInCvErrLog()
        Dim records() As String = Padded(FixedRecords)
        ' "200001" is record type 2 followed by serial 00001; the replacement turns the serial
        ' into 0X001, which is not a number.
        records(1) = records(1).Replace("200001", "20X001")
        ' run.sh と .ci/run のように NOTEPAD.EXE の代替部品を PATH に置く
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Suite.Root, "stubs", "bin") & ":" & Environment.GetEnvironmentVariable("PATH"))
        WriteSjis("in.dat", records)
        Dim objConv As New CsvFixConversion.CsvFixConverter()
        Assert.Equal(-1, Conv(objConv, "1", "in.dat", "out.csv"))
        Assert.Equal("編集に失敗しました。エラー情報を確認してください。", objConv.Conv_Msg)
        ' Only the start of the log's first entry is checked.
        Assert.StartsWith("数値,,1,2,", System.IO.File.ReadAllText(Path.Combine(m_Dir, "cv_err.log"), Suite.Sjis))
    End Sub
End Class
