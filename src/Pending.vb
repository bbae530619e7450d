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
Public Module modPending
    Public gobjSerialPort As System.IO.Ports.SerialPort
    Public gstrErrMsg(7) As String
    Public gudtRcvInfo As RcvInfo
    Public Structure RcvInfo
        Dim strFileName As String
        Dim intSize As Integer
        Dim dtmStart As Date?
        Dim dtmEnd As Date?
        Dim strStatus As String
    End Structure
    Public Sub Set_Crctab16()
    End Sub
    Public Function fncPortOpen(ByVal strPort As String, ByVal intBaud As Integer) As String
        Return "未実装"
    End Function
    Public Sub fncPortClose()
    End Sub
    Public Function YRecv() As Integer
        Return 1
    End Function
End Module
