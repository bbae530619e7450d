' 代役 (stand-in) for MT0602, another program of the system that can't be had here. Started by F5
' エラーデータ表示 from its folder, it shows the records of Handy\HtErr.dat in a window until that is closed.
Public Class frmMT0602
    Inherits Form

    Public Sub New()
        Dim lstErr As New ListBox With {.Dock = DockStyle.Fill, .Font = New Drawing.Font("IPAGothic", 11)}
        Dim strFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(frmMT0602).Assembly.Location.Replace("\", "/")), "Handy", "HtErr.dat")

        Text = "MT0602 エラーデータ表示"
        ClientSize = New Drawing.Size(800, 400)
        StartPosition = FormStartPosition.CenterScreen
        If IO.File.Exists(strFile) Then
            lstErr.Items.AddRange(IO.File.ReadAllLines(strFile, System.Text.Encoding.Default))
        End If
        Controls.Add(lstErr)
    End Sub

    <STAThread()> Public Shared Sub Main()
        Application.Run(New frmMT0602)
    End Sub

End Class
