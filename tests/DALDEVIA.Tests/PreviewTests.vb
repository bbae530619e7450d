'******************************************************************************
'*　処理概要   :　受信データ表示(F9): マスタの名称付きのプレビュー
'******************************************************************************
Public Class PreviewTests

    ''' <summary>
    ''' The tenth field holds the receipt time, 26/12/16 10:15:00, which matches the 261216101500 in
    ''' the backup file names written below.
    ''' </summary>
    Private Const ROW As String = "00001,1,0,0,0,0,0,0,0,26/12/16 10:15:00,正常"

    Private Sub subMaster()
        ' The SONOTA rows supply the names (レッド, ラージ, 春) that the MATE test expects.
        fncSQL("TRUNCATE TENPO, SIIRE, BUMON, SYOHN, SONOTA")
        fncSQL("INSERT INTO TENPO VALUES (1, 1, '本店'); INSERT INTO SIIRE VALUES (1, 123, 'みなと商事'); INSERT INTO BUMON VALUES (1, 12, '青果');" & _
               "INSERT INTO SYOHN VALUES (1, 1, 4901234567890, 'りんご', 'A-100', '赤', 1, 'L', 2, 0), (1, 1, 4901234567891, 'みかん', 'A-200', '橙', 2, 'M', 1, 20261201);" & _
               "INSERT INTO SONOTA VALUES (1, 8, 1, 'レッド'), (1, 6, 2, 'ラージ'), (1, 3, 1, '春')")
        subWrite("Handy/HtRecv.txt", ROW)
        subWrite("Handy/Data_Bak/U261216101500.dat", ReceiveTests.URI60)
    End Sub

    '=== 選んだ行で F9: プレビューの頁ごとの行 ===
    Private Function fncPreview() As String()()
        ' The row is selected inside Invoke so the change happens on the form's own thread.
        fncUI(Function() frmMain.Invoke(New Action(Sub() frmMain.lsv履歴.Items(0).Selected = True)))
        subKey(Keys.F9)
        Dim frmView As DALDEVIA.frmViewMT0601 = fncWaitForm(Of DALDEVIA.frmViewMT0601)()
        ' The pages are read on the form's thread as one line array per page.
        Dim strPages()() As String = fncUI(Function() frmView.Viewer1.Document.Pages.Select(Function(p) p.Lines.ToArray).ToArray)
        frmView.Invoke(New Action(AddressOf frmView.Close))
        ' The viewer is closed and the test waits for idle, so the next step finds no open viewer.
        subIdle()
        Return strPages
    End Function

    '=== 店舗・仕入先・商品・部門の名称、無い(削除済みの商品も)ものは 未登録、続けて売上データ ===
    <Fact> Public Sub 受信データ表示()
        If fncInProgram(Me) Then Return
        subMaster()
        ' HT10 plus four more lines give the five record rows checked below.
        subWrite("Handy/Data_Bak/H261216101500.dat", ReceiveTests.HT10, _
                 "10000010100000000004901234567891000022612161015000042000000000000000000000000000", _
                 "21000020100000000004901234567890000072612161015000042000123000000000010000001500", _
                 "50000010100000000004901234567890000012612161015000042000999000000000000000000000", _
                 "41000010100001000020000000000012000042612161015000042000000000000000000000000001")
        subStart()
        Dim strPages()() As String = fncPreview()

        ' The first line of each page is the report title, so there is one page per report.
        Assert.Equal({"ハンディー受信データ一覧", "売上データ一覧"}, strPages.Select(Function(p) p(0)))
        ' Skip(3) passes the title, the caption line and the blank line. The filter drops numbers,
        ' dates and arrows, leaving only the names or 未登録.
        Assert.Equal({"本店 りんご", "本店 商品 未登録", "店舗 未登録 商品 未登録 みなと商事", "本店 青果", "本店 りんご 仕入先 未登録"}, _
            strPages(0).Skip(3).Select(Function(l) String.Join(" ", l.Split(" "c).Where(Function(w) w <> "" And Not IsNumeric(w) And Not w.Contains("/") And Not w.Contains("→")))))
        Assert.StartsWith("60   00001 01   4901234567890 00001", strPages(1)(3))
    End Sub

    '=== MATE仕様: カラー・サイズ・季節の表を起動時に読込み、品番・カラー・サイズを印字 ===
    <Fact> Public Sub 受信データ表示_MATE2()
        If fncInProgram(Me) Then Return
        subMaster()
        ' XmlMATE=2 selects the list with 品番, カラー and サイズ.
        subSetIni("初期設定.xml", "XmlMATE", "2")
        subSetIni("初期設定.xml", "XmlColorNameType", "0")
        subSetIni("初期設定.xml", "XmlSizeNameType", "0")
        subWrite("Handy/Data_Bak/H261216101500.dat", ReceiveTests.HT10)
        subStart()
        ' The season table must already be loaded when the program starts, before any preview.
        Assert.Equal("春", fncUI(Function() DALDEVIA.fncGetNM_MyTable(DALDEVIA.gdtb季節, 1)))

        Assert.Matches(" りんご +A-100 +レッド +ラージ ", fncPreview()(0)(3))
    End Sub

    '=== 行の指定なし、ファイルなし、桁数に合わないデータ (エラーログに出力) ===
    <Fact> Public Sub 受信データ表示_エラー()
        If fncInProgram(Me) Then Return
        subWrite("Handy/HtRecv.txt", ROW, "00001,1,0,0,0,0,0,0,0,26/12/16 10:20:00,正常")
        ' Seven characters are far short of a record, so this file cannot be read as data.
        subWrite("Handy/Data_Bak/H261216102000.dat", "1000001")
        subStart()

        subKey(Keys.F9)
        Assert.Equal("表示する 受信データの行を指定して下さい", fncMsg())
        fncUI(Function() frmMain.Invoke(New Action(Sub() frmMain.lsv履歴.Items(0).Selected = True)))
        subKey(Keys.F9)
        Assert.Contains("データ取込みでエラー", fncMsg())
        Assert.Equal("該当の受信データファイルが在りません。", fncMsg())
        subIdle()
        fncUI(Function() frmMain.Invoke(New Action(Sub() frmMain.lsv履歴.Items(1).Selected = True)))
        subKey(Keys.F9)
        Assert.Equal("該当の受信データファイルが在りません。", fncMsg())
        ' The import error is also appended to Error.log, read as Shift_JIS, under MT0601.
        Assert.Contains(",MT0601,データ取込みでエラー", File.ReadAllText(fncPath("Error.log"), Text.Encoding.GetEncoding("Shift_JIS")))
    End Sub

End Class
