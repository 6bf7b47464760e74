Option Strict On

Partial Public Class AccessData

#Region "構造体宣言 Access用"

    ''' <summary>
    ''' 入力データリスト
    ''' </summary>
    Public dataListIns() As lstC020DataIns

#End Region

End Class
