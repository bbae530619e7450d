'******************************************************************************
'*　処理概要   :　受信開始(F11): ハンディーターミナルの代役 (sb) から YMODEM で受信
'******************************************************************************
Public Class ReceiveTests

    Public Const HT10 As String = "10000010100000000004901234567890000032612161015000042000000000000000000000000000"
    Public Const HT21 As String = "21000010100000000004901234567892000072612161015000042000123000000000010000001500"
    Public Const HT99 As String = "99000010100000000004901234567890000012612161015000042000000000000000000000000000"
    Public Const URI60 As String = "60000010100000000004901234567890000012612161015000042000000000000000000000001500"

    ''' <summary>
    ''' Each history row is reduced to its first nine cells joined by commas, and the rows are
    ''' joined with "|".
    ''' </summary>
    Private Function fncRows() As String
        Return fncUI(Function() String.Join("|", frmMain.lsv履歴.Items.Cast(Of ListViewItem).Select( _
            Function(r) String.Join(",", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(9).Select(Function(c) c.Text)))))
    End Function

    '=== ２台の受信: Handy\ に到着、HtALL.dat (先頭 "A")・UriALL.dat、Data_Bak、履歴の行、ログ、末尾の空行は写すだけ ===
    <Fact> Public Sub 受信()
        If fncInProgram(Me) Then Return
        ' The first terminal sends two files. The second sends one file whose last line is empty.
        subWrite("t1/Ht.dat", HT10, HT21, HT99)
        subWrite("t1/Uri.dat", URI60)
        subWrite("t2/Ht.dat", HT10, HT10, "")
        subStart()
        subPort()

        subKey(Keys.F11)
        subTerminal("t1/Ht.dat", "t1/Uri.dat")
        ' Answering Yes keeps waiting for another terminal, and No ends reception.
        Assert.Contains("続けて", fncMsg(DialogResult.Yes))
        subTerminal("t2/Ht.dat")
        Assert.Contains("続けて", fncMsg(DialogResult.No))
        Assert.Contains("F7", fncMsg())
        subIdle()

        ' Handy\Ht.dat holds the last copy received, the second terminal's, unchanged.
        Assert.Equal(File.ReadAllText(fncPath("t2/Ht.dat")), File.ReadAllText(fncPath("Handy/Ht.dat")))
        ' Every line of both receipts is copied with an "A" in front, even the empty last line,
        ' which becomes just "A".
        Assert.Equal({"A" & HT10, "A" & HT21, "A" & HT99, "A" & HT10, "A" & HT10, "A"}, File.ReadAllLines(fncPath("Handy/HtALL.dat")))
        Assert.Equal({URI60}, File.ReadAllLines(fncPath("Handy/UriALL.dat")))
        ' The row for the second receipt comes first.
        Assert.Equal("00001,2,,,,,,,|00001,1,,,1,,,1,1", fncRows())
        Dim strTime() As String = File.ReadAllLines(fncPath("Handy/HtRecv.txt")).Select(Function(l) fncAnyTrim(l.Split(","c)(9), Nothing)).ToArray
        ' There is an H file for each receipt but a U file only for the first. Each name carries
        ' the time from the tenth field of HtRecv.txt.
        Assert.Equal({"H" & strTime(0), "H" & strTime(1), "U" & strTime(0)}, _
            Directory.GetFiles(fncPath("Handy/Data_Bak")).Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(f) f.Substring(0, 1) & (f > "H" & strTime(0))))
        ' 受信開始 and 正常終了 are each logged once per terminal.
        Assert.Equal(4, File.ReadAllLines(fncPath("Handy/Handy.Log")).Count(Function(l) l.Contains("受信開始") Or l.Contains("正常終了")))
    End Sub

    '=== 空のファイル: データ件数ゼロのメッセージ、"????" と ﾃﾞｰﾀ無 の行 ===
    <Fact> Public Sub 受信_データなし()
        If fncInProgram(Me) Then Return
        File.WriteAllText(fncPath("Ht.dat"), "")
        subStart()
        subPort()
        subKey(Keys.F11)
        subTerminal("Ht.dat")
        Assert.Contains("ゼロ", fncMsg())
        Assert.Contains("続けて", fncMsg(DialogResult.No))
        subIdle()
        ' An empty receipt shows "????" as its first cell and ﾃﾞｰﾀ無 in cell eleven.
        Assert.Equal(" ????,ﾃﾞｰﾀ無", fncUI(Function() frmMain.lsv履歴.Items(0).Text & "," & frmMain.lsv履歴.Items(0).SubItems(10).Text))
    End Sub

    '=== ターミナル側の中止 (CAN CAN) の後は待機を続け、待機中の 中止(F3) と 終了(F1) で終わる ===
    <Fact> Public Sub 受信_中止()
        If fncInProgram(Me) Then Return
        subStart()
        subPort()
        subKey(Keys.F11)
        ' The shell takes the receiver's first "C" and answers with two CAN bytes (octal 030).
        fncShell("head -c 1 COM1.handy > /dev/null; printf '\030\030' > COM1.handy")
        ' YRecv returns 3, which is logged as Ret=3, and reception keeps waiting.
        subWaitUntil(Function() File.Exists(fncPath("Handy/Handy.Log")) AndAlso File.ReadAllText(fncPath("Handy/Handy.Log")).Contains("Ret=3"))
        subKey(Keys.F3)
        subIdle()
        ' F3 ends the wait with the message for code 2 and turns F11 back on.
        Assert.Equal("受信を中止しました True", fncUI(Function() frmMain.lblStatus.Text & " " & frmMain.btn11.Enabled))

        subKey(Keys.F11)
        ' F1 during the wait closes the screen, and the code-2 abort with no forms left ends the
        ' program.
        subKey(Keys.F1)
        subWaitEnd()
    End Sub

    '=== 壊れて届いたブロックは再送を求め、ファイルは元のまま届く ===
    <Fact> Public Sub 受信_ブロック破損()
        If fncInProgram(Me) Then Return
        subWrite("Ht.dat", Enumerable.Repeat(HT21, 30).ToArray)
        subStart()
        subPort()
        subKey(Keys.F11)
        ' The sb sender runs through a filter that flips the low bit of the 300th byte, so one
        ' packet fails its check and must be sent again.
        fncShell("sb --ymodem Ht.dat < COM1.handy 2>/dev/null | perl -e '$|=1; while (sysread(STDIN, $b, 1)) { $b = chr(ord($b) ^ 1) if ++$n == 300; syswrite(STDOUT, $b) }' > COM1.handy")
        Assert.Contains("続けて", fncMsg(DialogResult.No))
        Assert.Contains("F7", fncMsg())
        ' After the resend the file arrives byte for byte the same.
        Assert.Equal(File.ReadAllBytes(fncPath("Ht.dat")), File.ReadAllBytes(fncPath("Handy/Ht.dat")))
    End Sub

    '=== モデム使用の設定: 未対応のメッセージ ===
    <Fact> Public Sub 受信_モデム()
        If fncInProgram(Me) Then Return
        ' XmlModem=1 in Handy_B.xml turns the modem setting on, which F11 refuses.
        subSetIni("Handy_B.xml", "XmlModem", "1")
        subStart()
        subPort()
        subKey(Keys.F11)
        Assert.Equal("モデム機能は未対応", fncMsg())
    End Sub

End Class
