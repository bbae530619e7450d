'******************************************************************************
'*　処理概要   :　本部送信(F7): HtALL.dat・UriALL.dat を本部のテーブル HONBU_RECV へ
'******************************************************************************
Public Class SendTests

    ''' <summary>
    ''' History row ending in 正常 with no send date or mark after it, so it counts as unsent.
    ''' </summary>
    Private Const ROW As String = "00001,1,0,0,0,0,0,0,0,26/12/16 10:15:00,正常"

    ''' <summary>
    ''' Holds the handy-data label, the sales label and whether the sales group is visible, joined
    ''' by spaces; fncToDB reads them before it presses a button.
    ''' </summary>
    Private mstrShown As String                     '==== 送信の画面の 件数と売上の欄 ====

    '=== F7 で開いた送信の画面で ボタンを押す ===
    Private Function fncToDB(ByVal blnSend As Boolean) As DALDEVIA.frmToDB
        subKey(Keys.F7)
        Dim frmSend As DALDEVIA.frmToDB = fncWaitForm(Of DALDEVIA.frmToDB)()
        mstrShown = fncUI(Function() frmSend.lblHTdat.Text & " " & frmSend.lblURIdat.Text & " " & frmSend.grpURIdat.Visible)
        Dim btnPress As Button = If(blnSend, frmSend.btnSend, frmSend.btnBack)
        ' Clicked through BeginInvoke so a message box raised by the press cannot block this
        ' thread; callers then read it with fncMsg or wait with subIdle.
        subAsync(AddressOf btnPress.PerformClick)
        Return frmSend
    End Function

    Private Function fncResults() As String
        ' Last subitem of each history row, joined by spaces: ○ or △ once sent, 正常 if not; an
        ' empty list gives an empty string.
        Return fncUI(Function() String.Join(" ", frmMain.lsv履歴.Items.Cast(Of ListViewItem).Select(Function(r) r.SubItems(r.SubItems.Count - 1).Text)))
    End Function

    '=== 送信: 件数、項目に分けて本部へ、ファイルの削除、履歴に ○ (F2 で消去できる)。ファイルが無い時、売上が無い時 ===
    <Fact> Public Sub 本部送信()
        If fncInProgram(Me) Then Return
        ' HONBU_RECV is in the shared test database, so it is emptied before rows are counted.
        fncSQL("TRUNCATE HONBU_RECV")
        subWrite("Handy/HtRecv.txt", ROW, "00001,1,0,0,0,0,0,0,0,26/12/16 10:20:00,正常")
        subStart()
        subKey(Keys.F7)
        Assert.Equal("受信データはありません", fncMsg())

        ' Three handy records, each prefixed with A; with no sales file yet, the back button is
        ' pressed and the sales group must be hidden.
        subWrite("Handy/HtALL.dat", "A" & ReceiveTests.HT10, "A" & ReceiveTests.HT21, "A" & ReceiveTests.HT99)
        fncToDB(False)
        subIdle()
        Assert.EndsWith("False", mstrShown)

        subWrite("Handy/UriALL.dat", ReceiveTests.URI60)
        fncToDB(True)
        Assert.Equal("本部へ 4 件 送信しました。", fncMsg())
        subIdle()
        Assert.Equal("ハンディー受信データ: 3 件 売上データ: 1 件 True", mstrShown)
        ' The subquery appends the table's row count, so one query checks the fields of the KUBN
        ' 21 record and the total of 4.
        Assert.Equal("H,1,1,21,00001,01,0000000000,4901234567892,00007,261216,101500,0042,000123,000000,0000100,0000150,0,4", _
            fncSQL("SELECT concat_ws(',', DATA_KBN, KAISYA, TANMATU, KUBN, TENPO, HT_NUM, HANYOU, JAN, KOSU, YYMMDD, HHMMSS, TANTO, SIIRE, CYOUAI, " & _
                   "GENKA, BAIKA, BUMON_FLG, (SELECT count(*) FROM HONBU_RECV)) FROM HONBU_RECV WHERE KUBN = '21'"))
        Assert.Equal(1L, fncSQL("SELECT count(*) FROM HONBU_RECV WHERE DATA_KBN = 'U' AND KUBN = '60'"))
        Assert.False(File.Exists(fncPath("Handy/HtALL.dat")) Or File.Exists(fncPath("Handy/UriALL.dat")))
        Assert.Equal("○ ○", fncResults())

        subKey(Keys.F2)
        Assert.Contains("クリア", fncMsg(DialogResult.Yes))
        subIdle()
        Assert.Equal("", fncResults())
    End Sub

    '=== エラーデータ取込不可: 何も送らず HtErr.dat とメッセージ。DB の失敗: ロールバック、ファイルと履歴はそのまま ===
    <Fact> Public Sub 本部送信_エラー()
        If fncInProgram(Me) Then Return
        fncSQL("TRUNCATE HONBU_RECV")
        subWrite("Handy/HtRecv.txt", ROW)
        ' Without XmlErrOK, one error record stops the send; HtErr.dat gets that record without
        ' its A prefix.
        subWrite("Handy/HtALL.dat", "A" & ReceiveTests.HT10, "A1000001")
        subStart()
        ' The screen stays open after the refusal, so its reference is reused below to press send
        ' and then back.
        Dim frmSend As DALDEVIA.frmToDB = fncToDB(True)
        Assert.Contains("F5", fncMsg())
        Assert.Equal({"1000001"}, File.ReadAllLines(fncPath("Handy/HtErr.dat")))

        subWrite("Handy/HtALL.dat", "A" & ReceiveTests.HT10, "A" & ReceiveTests.HT21)
        ' Only KUBN 21 breaks the check; a count of 0 afterwards shows the first record was rolled
        ' back too.
        fncSQL("ALTER TABLE HONBU_RECV ADD CONSTRAINT TEST_FAIL CHECK (KUBN <> '21')")
        Try
            subAsync(Sub() frmSend.btnSend.PerformClick())
            Assert.Contains("失敗", fncMsg())
        Finally
            ' Dropped in Finally so a failed assertion does not leave the constraint on the shared
            ' table.
            fncSQL("ALTER TABLE HONBU_RECV DROP CONSTRAINT TEST_FAIL")
        End Try
        subAsync(Sub() frmSend.btnBack.PerformClick())
        subIdle()
        Assert.Equal(0L, fncSQL("SELECT count(*) FROM HONBU_RECV"))
        Assert.True(File.Exists(fncPath("Handy/HtALL.dat")))
        Assert.Equal("正常", fncResults())
        Assert.Contains("本部への送信に失敗", File.ReadAllText(fncPath("Error.log"), Text.Encoding.GetEncoding("Shift_JIS")))
    End Sub

    '=== エラーデータ取込可: 他のデータを送り、結果は △ ===
    <Fact> Public Sub 本部送信_エラー取込()
        If fncInProgram(Me) Then Return
        fncSQL("TRUNCATE HONBU_RECV")
        ' Set before subStart so the program reads it at startup; the good record is then sent and
        ' the history row is marked △.
        subSetIni("Handy_B.xml", "XmlErrOK", "1")
        subWrite("Handy/HtRecv.txt", ROW)
        subWrite("Handy/HtALL.dat", "A" & ReceiveTests.HT10, "A1000001")
        subStart()
        fncToDB(True)
        Assert.Equal("本部へ 1 件 送信しました。", fncMsg())
        subIdle()
        Assert.Equal({"1000001"}, File.ReadAllLines(fncPath("Handy/HtErr.dat")))
        Assert.Equal(1L, fncSQL("SELECT count(*) FROM HONBU_RECV"))
        Assert.Equal("△", fncResults())
    End Sub

End Class
