Namespace cls共通

    '******************************************************************************
    '*　処理概要   :　パスワード入力
    '*　備考       :　mintPassWord に入力された数値 (空、数値以外、取消は 0)
    '******************************************************************************
    Public Class mFrmPassWord
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Integer.TryParse writes 0 when the text is empty or not an integer. Cancel never assigns
        ''' this field, so a new form leaves it at 0.
        ''' </summary>
        Public mintPassWord As Integer                  '==== 入力されたパスワード ====

        Friend txtPassWord As New TextBox With {.Location = New Point(120, 20), .Size = New Size(140, 24), .PasswordChar = "*"c}
        Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(40, 64), .Size = New Size(100, 30)}
        ''' <summary>
        ''' Because DialogResult is Cancel, this button closes the modal dialog without any click
        ''' handler.
        ''' </summary>
        Friend btnCancel As New Button With {.Text = "キャンセル", .Location = New Point(160, 64), .Size = New Size(100, 30), .DialogResult = DialogResult.Cancel}

        Public Sub New()

            Me.Text = "パスワード"
            Me.ClientSize = New Size(300, 110)
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterScreen
            ' Enter triggers btnOK and Esc triggers btnCancel.
            Me.AcceptButton = btnOK
            Me.CancelButton = btnCancel
            Me.Controls.AddRange(New Control() {New Label With {.Text = "パスワード", .Location = New Point(20, 24), .AutoSize = True}, _
                                                txtPassWord, btnOK, btnCancel})

        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click

            ' The TryParse result is ignored, so bad input still closes with OK and 0. Setting
            ' DialogResult is what closes the form when it was shown with ShowDialog.
            Integer.TryParse(txtPassWord.Text, mintPassWord)
            Me.DialogResult = DialogResult.OK

        End Sub

    End Class

End Namespace
