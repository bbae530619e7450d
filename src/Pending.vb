' 後続の課題で実装する型の宣言のみ (ビルド用)
Public Class frmToDB
    Inherits Form
    Friend grpURIdat As New GroupBox
End Class
Public Class frmSetting
    Inherits Form
End Class
Public Class frmViewMT0601
    Inherits Form
    Friend Viewer1 As New DataDynamics.ActiveReports.Viewer
End Class
Public Class rptHTdat
    Inherits DataDynamics.ActiveReports.ActiveReport
End Class
Public Class rptHT2dat
    Inherits DataDynamics.ActiveReports.ActiveReport
End Class
Public Class rptURIdat
    Inherits DataDynamics.ActiveReports.ActiveReport
    Public Sub New(ByVal strFileName As String)
    End Sub
End Class
Namespace DataDynamics.ActiveReports
    Public Class ActiveReport
        Public DataSource As Object
        Public Document As Object
        Public Sub Run()
        End Sub
    End Class
    Public Class Viewer
        Public Document As Object
    End Class
End Namespace
Namespace cls共通
    Public Class mFrmPassWord
        Inherits Form
        Public mintPassWord As Integer
    End Class
End Namespace
