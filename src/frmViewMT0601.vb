'******************************************************************************
'*　処理概要   :　受信データの印刷プレビュー
'******************************************************************************
Public Class frmViewMT0601
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The report viewer fills the form. This form loads no document into it, so the caller must
    ''' load one into Viewer1.
    ''' </summary>
    Friend Viewer1 As New DataDynamics.ActiveReports.Viewer

    Public Sub New()

        Me.Text = "受信データ表示"
        Me.ClientSize = New Size(1000, 680)
        Me.StartPosition = FormStartPosition.CenterScreen
        Viewer1.Dock = DockStyle.Fill
        Me.Controls.Add(Viewer1)

    End Sub

End Class
