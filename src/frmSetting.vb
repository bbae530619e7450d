Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

'******************************************************************************
'*　処理概要   :　設定 (INI\Handy_B.xml): 各項目の 名前と値 の一覧で表示・保存
'*　備考       :　保存した設定は 次の起動時に読込まれる
'******************************************************************************
Public Class frmSetting
    Inherits System.Windows.Forms.Form

    Friend dgvSetting As New DataGridView With {.Location = New Point(8, 8), .Size = New Size(424, 460), .AllowUserToAddRows = False, _
                                                .AllowUserToDeleteRows = False, .RowHeadersVisible = False}
    Friend WithEvents btnSave As New Button With {.Text = "保存", .Location = New Point(8, 476), .Size = New Size(120, 32)}
    Friend WithEvents btnBack As New Button With {.Text = "戻る", .Location = New Point(312, 476), .Size = New Size(120, 32)}

    Private mstrPath As String
    ''' <summary>
    ''' The serializer is built for the same HandyIni type whose public fields are listed in the
    ''' grid, so the file read and the file written have the same shape.
    ''' </summary>
    Private mobjXmlSer As New XmlSerializer(GetType(frmMT0601.HandyIni))
    Private mobjEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")

    Public Sub New()

        Me.Text = "設定 Handy_B.xml"
        Me.ClientSize = New Size(440, 516)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        dgvSetting.Columns.Add("NAME", "項目")
        dgvSetting.Columns.Add("VALUE", "値")
        dgvSetting.Columns(0).ReadOnly = True
        dgvSetting.Columns(0).Width = 200
        dgvSetting.Columns(1).Width = 200
        Me.Controls.AddRange(New Control() {dgvSetting, btnSave, btnBack})

    End Sub

    '******************************************************************************
    '*　処理概要   :　表示時　設定ファイルの読込
    '******************************************************************************
    Private Sub frmSetting_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        ' Starts from a new HandyIni, so the grid shows default field values when Handy_B.xml does
        ' not exist.
        Dim objIni As Object = New frmMT0601.HandyIni

        ' VisibleChanged also fires when the form is hidden. The file is reloaded only when it is
        ' shown.
        If Not Me.Visible Then
            Return
        End If
        ' mstrPath is set only here, so btnSave_Click depends on the form having been shown first.
        mstrPath = gstrAPL_PATH & "\INI\Handy_B.xml"
        If My.Computer.FileSystem.FileExists(mstrPath) Then
            Using objReader As New StreamReader(mstrPath, mobjEncoding)
                objIni = mobjXmlSer.Deserialize(objReader)
            End Using
        End If
        dgvSetting.Rows.Clear()
        ' Adds one row per public field, named as the field. The name column is read-only so that
        ' the save can find each field again by its name.
        For Each objField As Reflection.FieldInfo In GetType(frmMT0601.HandyIni).GetFields()
            dgvSetting.Rows.Add(objField.Name, objField.GetValue(objIni))
        Next

    End Sub

    '******************************************************************************
    '*　処理概要   :　保存ボタン　設定ファイルの書込 (Shift_JIS)
    '******************************************************************************
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click

        ' The structure is boxed once as ValueType, so every FieldInfo.SetValue below changes that
        ' same box, and Serialize then writes it.
        Dim objIni As ValueType = New frmMT0601.HandyIni        '==== 項目を書く箱 (Object では代入ごとに写される) ====

        ' Commits any cell still being edited so its value is included in the save.
        dgvSetting.EndEdit()
        For Each dgrRow As DataGridViewRow In dgvSetting.Rows
            ' Stores each value as a String, with empty cells becoming "". A HandyIni field of
            ' another type would make SetValue throw.
            GetType(frmMT0601.HandyIni).GetField(CStr(dgrRow.Cells(0).Value)).SetValue(objIni, If(CStr(dgrRow.Cells(1).Value), ""))
        Next
        ' Replaces the whole file in Shift_JIS.
        Using objWriter As New StreamWriter(mstrPath, False, mobjEncoding)
            mobjXmlSer.Serialize(objWriter, objIni)
        End Using

        ' Only the file is changed here. The settings already loaded in memory stay as they were
        ' until the next start.
        MessageBox.Show("設定を保存しました。次の起動時から有効になります。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Me.Close()

    End Sub

    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Me.Close()
    End Sub

End Class
