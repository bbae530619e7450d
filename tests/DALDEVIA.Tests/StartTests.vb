'******************************************************************************
'*　処理概要   :　起動、履歴消去(F2)、並びかえ、設定バー(Shift)、終了(F1)
'******************************************************************************
Public Class StartTests

    ''' <summary>
    ''' A send date and ○ appended to a history row mark it as sent.
    ''' </summary>
    Private Const ROW_SENT As String = ",26/12/05 09:00:00,○"

    '=== 起動: ヘッダ、通信設定、桁数、エラーデータ取込の印、受信履歴は新しい順 ===
    <Fact> Public Sub 起動()
        If fncInProgram(Me) Then Return
        ' XmlErrOK=1 makes lblErrOK show ●.
        subSetIni("Handy_B.xml", "XmlErrOK", "1")
        ' Rows are written in the order 1, 3, 2, so the expected order 3, 2, 1 shows the list is
        ' reordered rather than shown as read.
        subWrite("Handy/HtRecv.txt", "00001,1,0,0,0,0,0,0,0,26/12/01 10:00:00,正常", _
                 "00003,0,2,0,0,0,0,0,0,26/12/03 10:00:00,正常", "00002,0,0,3,0,0,0,0,0,26/12/02 10:00:00,正常")
        subStart()

        Assert.Equal("ハンディー 受信処理|本店 バックオフィス|Ver 1.0.0.0|部署番号:|1|端末番号:|1|担当者:|42", _
            fncUI(Function() String.Join("|", frmMain.CntHP.Controls.Cast(Of Control).Select(Function(c) c.Text))))
        Assert.Equal("COM1 115200 モデム未使用 80桁モード ●", fncUI(Function() String.Join(" ", frmMain.lblPortNum.Text, _
            frmMain.lblBaudRate.Text, frmMain.lblModem.Text, frmMain.lblDataKeta.Text, frmMain.lblErrOK.Text)))
        Assert.Equal("00003 00002 00001", fncUI(Function() String.Join(" ", frmMain.lsv履歴.Items.Cast(Of ListViewItem).Select(Function(r) r.Text))))
    End Sub

    '=== Handy_B.xml が無い時は そのメッセージで終了 ===
    <Fact> Public Sub 起動_設定ファイルなし()
        If fncInProgram(Me) Then Return
        File.Delete(fncPath("INI/Handy_B.xml"))
        ' No idle wait here: startup ends at the message, and subWaitEnd then checks that the UI
        ' thread exits.
        subStart(False)
        Assert.Contains("Handy_B.xml", fncMsg())
        subWaitEnd()
    End Sub

    '=== データベースに接続できない時は fncInitDB のメッセージで終了 ===
    <Fact> Public Sub 起動_DB接続不可()
        If fncInProgram(Me) Then Return
        ' A database that does not exist; the message must name it.
        subSetIni("初期設定.xml", "XmlDBName", "daldevia_none")
        subStart(False)
        Assert.Contains("daldevia_none", fncMsg())
        subWaitEnd()
    End Sub

    '=== F2: 未送信の行があれば消去しない、全て送信済みなら確認の後 消去 ===
    <Fact> Public Sub 履歴消去()
        If fncInProgram(Me) Then Return
        ' One sent row and one unsent row, so F2 refuses and both rows stay.
        subWrite("Handy/HtRecv.txt", "00001,1,0,0,0,0,0,0,0,26/12/01 10:00:00,正常" & ROW_SENT, "00002,1,0,0,0,0,0,0,0,26/12/02 10:00:00,正常")
        subStart()

        subKey(Keys.F2)
        Assert.Contains("未送信", fncMsg())
        subIdle()
        Assert.Equal(2, fncUI(Function() frmMain.lsv履歴.Items.Count))

        subWrite("Handy/HtRecv.txt", "00001,1,0,0,0,0,0,0,0,26/12/01 10:00:00,正常" & ROW_SENT, "00002,1,0,0,0,0,0,0,0,26/12/02 10:00:00,正常" & ROW_SENT)
        ' Reloads the rewritten file on the UI thread without restarting the program.
        fncUI(Function() frmMain.Invoke(New Action(AddressOf frmMain.subLoad受信履歴)))
        subKey(Keys.F2)
        Assert.Contains("クリア", fncMsg(DialogResult.Yes))
        subIdle()
        Assert.Equal(0, fncUI(Function() frmMain.lsv履歴.Items.Count))
        Assert.False(File.Exists(fncPath("Handy/HtRecv.txt")))
    End Sub

    '=== 列の見出しで並びかえ: 毎回 向きが変わる、数値は数値で、列の無い行は空として ===
    <Fact> Public Sub 並びかえ()
        If fncInProgram(Me) Then Return
        ' Column 1 holds 5, 12 and 0; rows 1 and 3 carry send dates 12/05 and 12/06, and row 2 has
        ' none.
        subWrite("Handy/HtRecv.txt", "00001,5,0,0,0,0,0,0,0,26/12/01 10:00:00,正常" & ROW_SENT, _
                 "00002,12,0,0,0,0,0,0,0,26/12/02 10:00:00,正常", "00003,0,0,0,0,0,0,0,0,26/12/03 10:00:00,正常,26/12/06 09:00:00,○")
        subStart()
        ' OnColumnClick is protected, so reflection calls it to stand for a header click; after
        ' idle, the row IDs are read in list order.
        Dim objClick = Function(intColumn As Integer) As String
                           subAsync(Sub() GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                                        .Invoke(frmMain.lsv履歴, New Object() {New ColumnClickEventArgs(intColumn)}))
                           subIdle()
                           Return fncUI(Function() String.Join(" ", frmMain.lsv履歴.Items.Cast(Of ListViewItem).Select(Function(r) r.Text)))
                       End Function

        ' Numeric descending order gives 12, 5, 0, where text order would put 5 before 12; the
        ' next click reverses this to 0, 5, 12.
        Assert.Equal("00002 00001 00003", objClick(1))
        Assert.Equal("00003 00001 00002", objClick(1))
        ' Column 11 gives 12/06, then 12/05, then the row lacking the column, which is treated as
        ' empty.
        Assert.Equal("00003 00001 00002", objClick(11))
    End Sub

    '=== Shift を押す間は 設定 のバー ===
    <Fact> Public Sub 設定バー()
        If fncInProgram(Me) Then Return
        subStart()
        ' While Shift is down, btn04 shows and btn02 hides; releasing Shift restores both.
        subKey(Keys.ShiftKey)
        subIdle()
        Assert.Equal("False True", fncUI(Function() frmMain.btn02.Visible & " " & frmMain.btn04.Visible))
        subKey(Keys.ShiftKey, True)
        subIdle()
        Assert.Equal("True False", fncUI(Function() frmMain.btn02.Visible & " " & frmMain.btn04.Visible))
    End Sub

    '=== F1: ２ヶ月を越えたバックアップの削除、1,000,000 バイトを越えたログの移動、初期設定の書戻し ===
    <Fact> Public Sub 終了()
        If fncInProgram(Me) Then Return
        subSetIni("初期設定.xml", "Xml担当者", "42")
        subWrite("Handy/Data_Bak/H261001100000.dat", "old")
        ' Three months old, past the two-month limit, so it is deleted; the backup written now
        ' stays.
        File.SetLastWriteTime(fncPath("Handy/Data_Bak/H261001100000.dat"), Now.AddMonths(-3))
        subWrite("Handy/Data_Bak/H261201100000.dat", "new")
        ' 1,000,000 x characters plus the CRLF that subWrite appends make 1,000,002 bytes, just
        ' over the limit.
        subWrite("Handy/Handy.Log", New String("x"c, 1000000))
        subStart()

        subKey(Keys.F1)
        subWaitEnd()
        ' Sorted so directory order does not matter: the old backup is gone and Handy.Log has
        ' moved into Data_Bak.
        Assert.Equal("H261201100000.dat Handy.Log", String.Join(" ", Directory.GetFiles(fncPath("Handy/Data_Bak")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)))
        Assert.False(File.Exists(fncPath("Handy/Handy.Log")))
        ' The 担当者 value 42 set above is written back padded to five digits.
        Assert.Contains("<Xml担当者>00042</Xml担当者>", File.ReadAllText(fncPath("INI/初期設定.xml"), Text.Encoding.GetEncoding("Shift_JIS")))
    End Sub

End Class
