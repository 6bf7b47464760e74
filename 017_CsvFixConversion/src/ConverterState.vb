' Holds program-wide settings and status in public module fields, so every part of the program
' shares one copy of each. CsvFixConverter clears ERR_Msg and ERR_CD at the start of each call and
' reports them back through its properties.
Imports Microsoft.VisualBasic

Module ConverterState
    '   グローバル変数
    '   コマンドラインオプション
    Public zzg_binPath As String
    Public zzg_mdbPath As String
    Public zzg_csvPath As String
    Public zzg_fixPath As String
    Public zzg_NenINIPath As String '        内部処理年ＩＮＩファイル
    Public zzg_CvtdefPath As String '        CVTDEFファイルパス
    Public zzg_Seihin_FLG As Boolean '   製品フラグ True=製品版 False=開発版

    Public ConvertPattern As String '        変換区分
    Public zzg_MaxRec As Int32 '         出力最大件数

    '   本体から取得する保険者番号のデータ
    Public PrefectureCode As String '         県コード
    Public zzg_HokenName As String '     保険者
    Public zzg_HokenNO As String '       保険者番号
    Public zzg_KokuhoName As String '    国保連合会
    Public zzg_user_id As String '       ユーザID
    Public zzg_password As String '      パスワード
    Public zzg_server_nm As String '     サーバー名
    Public DatabaseName As String '        データベース名
    Public OdbcDriverName As String

    Public zzg_Edit_FLG As Boolean '     保険者情報変更Flg
    Public zzg_Cancel_FLG As Boolean '   キャンセルFlg
    Public zzg_PrevInstance As Int16 '   二重起動チェックフラグ

    Public zzg_ErrMsg As String '    エラーメッセージ
    Public zzg_ErrColor As String '  エラー発生時の表示色
    Public zzg_ErrForeColor As String '  エラー発生時の表示文字色
    Public ShiftJisEncoding As String '     漢字コード規定値保持用

    Public g_ParentForm As Form '           上位フォーム

    Public TextBoxIn_text As String
    Public TextBoxOut_text As String
    ''' <summary>
    ''' ERR_Msg also serves as the success signal. CsvFix_Conv treats an empty value after
    ''' conversion as success, so anything that sets it during a conversion turns the result into
    ''' -1.
    ''' </summary>
    Public ERR_Msg As String
    Public ERR_CD As Integer
    ''' <summary>
    ''' The count is kept as a plain shared integer, so whatever reads or advances it sees the same
    ''' value.
    ''' </summary>
    Public ProgressBar1_CNT As Integer '         ProgressBar1カウント
End Module
