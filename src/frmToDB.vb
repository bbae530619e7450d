Imports System.IO
Imports System.Text
Imports Npgsql

'******************************************************************************
'*　処理概要   :　受信済データの本部送信
'*　備考       :　Handy\HtALL.dat (先頭の "A" を除く) と Handy\UriALL.dat を 1 件ずつ HONBU_RECV へ
'*　　　　　　　　桁数の合わないデータは Handy\HtErr.dat へ
'******************************************************************************
Public Class frmToDB
    Inherits System.Windows.Forms.Form

    Friend lblHTdat As New Label With {.Location = New Point(24, 24), .AutoSize = True}
    Friend grpURIdat As New GroupBox With {.Text = "売上データ", .Location = New Point(16, 56), .Size = New Size(360, 56)}
    Friend lblURIdat As New Label With {.Location = New Point(8, 24), .AutoSize = True}
    Friend WithEvents btnSend As New Button With {.Text = "送信", .Location = New Point(16, 128), .Size = New Size(120, 32)}
    Friend WithEvents btnBack As New Button With {.Text = "戻る", .Location = New Point(256, 128), .Size = New Size(120, 32)}

    ''' <summary>
    ''' Both paths are set each time the form is shown, and btnSend_Click relies on them.
    ''' </summary>
    Private mstrHTdat As String
    Private mstrURIdat As String

    Public Sub New()

        Me.Text = "受信済データの本部送信"
        Me.ClientSize = New Size(392, 176)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ControlBox = False
        Me.Font = New Font("MS UI Gothic", 12.0!)
        grpURIdat.Controls.Add(lblURIdat)
        Me.Controls.AddRange(New Control() {lblHTdat, grpURIdat, btnSend, btnBack})

    End Sub

    '******************************************************************************
    '*　処理概要   :　表示時　送信待ちの件数
    '******************************************************************************
    Private Sub frmToDB_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        If Not Me.Visible Then
            Return
        End If
        mstrHTdat = gstrAPL_PATH & "\Handy\HtALL.dat"
        mstrURIdat = gstrAPL_PATH & "\Handy\UriALL.dat"
        ' The count is the number of lines in the file. A missing file counts as 0.
        lblHTdat.Text = "ハンディー受信データ: " & fncReadData(mstrHTdat).Length & " 件"
        lblURIdat.Text = "売上データ: " & fncReadData(mstrURIdat).Length & " 件"

    End Sub

    ''' <summary>
    ''' Reads the whole file with the system default encoding. A missing file gives an empty array,
    ''' so callers need no existence check.
    ''' </summary>
    Private Function fncReadData(ByVal strFileName As String) As String()

        If My.Computer.FileSystem.FileExists(strFileName) Then
            Return File.ReadAllLines(strFileName, Encoding.Default)
        End If
        Return New String() {}

    End Function

    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Me.Close()
    End Sub

    '******************************************************************************
    '*　処理概要   :　送信ボタン　1 トランザクションで本部へ
    '*　備考       :　エラーデータは エラーデータ取込可 (gblnErrOK) の時のみ除いて送信し 結果 △
    '******************************************************************************
    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click

        Dim dtmSend As Date = Now
        Dim lstData As New List(Of String())                '==== 区分(H/U), データ ====
        Dim lstErr As New List(Of String)
        Dim strErrFile As String = gstrAPL_PATH & "\Handy\HtErr.dat"
        Dim strMsg As String

        For Each strLine As String In fncReadData(mstrHTdat)
            ' Tags the line "H" and drops its first character. Math.Min keeps Substring valid for
            ' an empty line, which becomes "".
            lstData.Add(New String() {"H", strLine.Substring(Math.Min(1, strLine.Length))})
        Next
        For Each strLine As String In fncReadData(mstrURIdat)
            ' Sales lines are kept whole and tagged "U".
            lstData.Add(New String() {"U", strLine})
        Next

        '=== エラーデータ (桁数が違う) ===
        lstErr.AddRange(lstData.Where(Function(d) d(1).Length <> gintDataKeta).Select(Function(d) d(1)))
        ' Lines whose length is not gintDataKeta are removed here after being copied into lstErr.
        ' For example, with gintDataKeta at 80, a 79-character line goes to HtErr.dat.
        lstData.RemoveAll(Function(d) d(1).Length <> gintDataKeta)
        ' The old error file is deleted on every send. HtErr.dat therefore holds only this run's
        ' bad lines and does not exist when there are none.
        If My.Computer.FileSystem.FileExists(strErrFile) Then
            My.Computer.FileSystem.DeleteFile(strErrFile)
        End If
        If lstErr.Count > 0 Then
            File.WriteAllLines(strErrFile, lstErr, Encoding.Default)
        End If
        ' Any bad line stops the send unless gblnErrOK is set. With gblnErrOK, bad lines are only
        ' left out and the rest are sent.
        If lstErr.Count > 0 And Not gblnErrOK Then
            strMsg = "エラーデータが " & lstErr.Count & " 件あります。送信を中止します。" & vbCrLf & _
                "F5 エラーデータ表示 で確認して下さい。"
            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Me.Cursor = Cursors.WaitCursor
        ' The maximum is at least 1, so the progress bar keeps a valid range even when there are
        ' no lines.
        frmMT0601.ProgressBar1.Maximum = Math.Max(1, lstData.Count)
        frmMT0601.ProgressBar1.Value = 0
        frmMT0601.ProgressBar1.Visible = True

        ' One transaction covers every line: either all of them are inserted, or none are.
        Dim objTran As NpgsqlTransaction = gobjCommDB.mcnnMate.BeginTransaction()
        Try
            Using objCmd As New NpgsqlCommand("INSERT INTO HONBU_RECV (DATA_KBN, KAISYA, TANMATU, KUBN, TENPO, HT_NUM, HANYOU, JAN, KOSU, " & _
                "YYMMDD, HHMMSS, TANTO, SIIRE, CYOUAI, GENKA, BAIKA, BUMON_FLG, SEND_DATE) VALUES (@DATA_KBN, @KAISYA, @TANMATU, " & _
                "@F0, @F1, @F2, @F3, @F4, @F5, @F6, @F7, @F8, @F9, @F10, @F11, @F12, @F13, @SEND_DATE)", gobjCommDB.mcnnMate, objTran)
                ' The fixed values are bound once. The fifteen per-row parameters start as "" and
                ' only their Value changes in the loop, so one command is reused for every row.
                objCmd.Parameters.AddWithValue("KAISYA", gintIni会社)
                objCmd.Parameters.AddWithValue("TANMATU", gintIni端末)
                objCmd.Parameters.AddWithValue("SEND_DATE", dtmSend)
                objCmd.Parameters.AddWithValue("DATA_KBN", "")
                For intPos As Integer = 0 To 13
                    objCmd.Parameters.AddWithValue("F" & intPos, "")
                Next
                ' Each line is cut into 14 consecutive fields by these widths. For example, widths
                ' 1, 3, 2 split "A12345" into "A", "123" and "45". If the widths add up to more
                ' than the line length, Substring throws and the whole batch rolls back.
                Dim intWidth() As Integer = fncFieldWidths()
                For Each strData() As String In lstData
                    objCmd.Parameters("DATA_KBN").Value = strData(0)
                    Dim intStart As Integer = 0
                    For intPos As Integer = 0 To 13
                        objCmd.Parameters("F" & intPos).Value = strData(1).Substring(intStart, intWidth(intPos))
                        intStart += intWidth(intPos)
                    Next
                    objCmd.ExecuteNonQuery()
                    frmMT0601.ProgressBar1.Value += 1
                Next
            End Using
            ' Commit is reached only after every row has been inserted.
            objTran.Commit()
        Catch ex As Exception
            ' After rolling back, the error is logged and shown. The input files are kept, so the
            ' send can be retried.
            objTran.Rollback()
            strMsg = "本部への送信に失敗しました。" & vbCrLf & ex.Message
            gobjCommDB.psbログ出力ERR(gstrPGMID, strMsg, ex)
            Me.Cursor = Cursors.Default
            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try

        '=== 送信済み: 受信データの削除、受信履歴に送信結果 ===
        For Each strFileName As String In {mstrHTdat, mstrURIdat}
            ' The received files are deleted only after a successful commit, so nothing is lost
            ' when the send fails.
            If My.Computer.FileSystem.FileExists(strFileName) Then
                My.Computer.FileSystem.DeleteFile(strFileName)
            End If
        Next
        ' Adds the send time to each unsent history line, with ○ when there were no bad lines and
        ' △ when some were left out.
        subReMake履歴(Format(dtmSend, "MM/dd HH:mm"), If(lstErr.Count = 0, "○", "△"))
        frmMT0601.subLoad受信履歴()
        ' Sorts the history list in descending order on column 9. The column is compared
        ' numerically when both values are numbers.
        frmMT0601.lsv履歴.ListViewItemSorter = New ListViewItemComparer.Descending(9)

        Me.Cursor = Cursors.Default
        ' The count is the number of lines actually sent and does not include the bad lines.
        MessageBox.Show("本部へ " & lstData.Count & " 件 送信しました。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Me.Close()

    End Sub

End Class
