'******************************************************************************
'*　処理概要   :　受信データ(ハンディー)一覧　MATE仕様 (gintIniMATE = 2): 品番・カラー・サイズ付き
'******************************************************************************
Public Class rptHT2dat
    Inherits rptHTdat

    Public Sub New()
        ' True adds the 品番, カラー and サイズ columns after 名称.
        MyBase.New(True)
    End Sub

End Class
