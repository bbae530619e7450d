' 後続の課題で実装する型の宣言のみ (ビルド用)
Public Class frmSetting
    Inherits Form
End Class
Namespace cls共通
    Public Class mFrmPassWord
        Inherits Form
        Public mintPassWord As Integer
    End Class
End Namespace
