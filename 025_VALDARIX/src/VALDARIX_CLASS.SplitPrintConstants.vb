' Holds the constants for printing by size: the INI section and key names that PrintCsv reads its
' three size limits from, the megabyte floor that FlagCheckP applies to them, and fixed names for
' a relative temporary path and a set of CSV work files.
Partial Public Class VALDARIX_CLASS

#Region "部分印刷時に使用する定数"

    Const VALDARIX_FILE_PARTINI As String = "VALDARIX.ini"                '部分印刷設定ファイル(INI)

    ''' <summary>
    ''' PrintCsv uses this section for all three size keys, and opens the file as "\VALDARIX.ini"
    ''' under the startup folder.
    ''' </summary>
    Const VALDARIX_FILE_SESSION As String = "Part Information"                '部分印刷セクション名
    Const VALDARIX_PART_ORGFILEF As String = "OrgFileSize"               '元ファイルサイズキー
    Const VALDARIX_PART_SINREPORT As String = "SingleFileSize"                '単票ファイルサイズキー
    Const VALDARIX_PART_LISTREPORT As String = "ListFileSize"                '一覧ファイルサイズキー

    Const VALDARIX_TEMP_PATH As String = "\FileS\Work\Temp" 'テンポラリパス

    'レコードファイル
    Const VALDARIX_FILE_J121 As String = "PartJ121.csv"
    Const VALDARIX_FILE_J131 As String = "PartJ131.csv"
    Const VALDARIX_FILE_J221 As String = "PartJ221.csv"
    Const VALDARIX_FILE_J311 As String = "PartJ311.csv"
    Const VALDARIX_FILE_J411 As String = "PartJ411.csv"
    Const VALDARIX_FILE_J611 As String = "PartJ611.csv"
    Const VALDARIX_FILE_L121 As String = "PartL121.csv"
    Const VALDARIX_FILE_K121 As String = "PartK121.csv"
    Const VALDARIX_FILE_K411 As String = "PartK411.csv"
    Const VALDARIX_FILE_K611 As String = "PartK611.csv"
    Const VALDARIX_FILE_J141 As String = "PartJ141.csv"
    Const VALDARIX_FILE_K122 As String = "PartK122.csv"
    Const VALDARIX_FILE_K221 As String = "PartK221.csv"
    Const VALDARIX_FILE_J312 As String = "PartJ312.csv"
    Const VALDARIX_FILE_J321 As String = "PartJ321.csv"
    Const VALDARIX_FILE_K311 As String = "PartK311.csv"
    Const VALDARIX_FILE_K321 As String = "PartK321.csv"
    Const VALDARIX_FILE_J421 As String = "PartJ421.csv"
    Const VALDARIX_FILE_K421 As String = "PartK421.csv"

    Const VALDARIX_FILE_MID As String = "MidFile.csv"

    ''' <summary>
    ''' In megabytes. FlagCheckP raises any smaller positive setting to this value before
    ''' multiplying by 1024 twice.
    ''' </summary>
    Const VALDARIX_MIN_SIZE As Double = 1

#End Region

End Class
