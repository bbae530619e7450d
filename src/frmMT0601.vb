' Runs the handheld-terminal receive screen. On start it loads common settings and the field
' widths in Handy_B.xml, shows the receive history kept in Handy\HtRecv.txt, and only then reveals
' the function buttons. Each receive deletes Ht.dat and Uri.dat, calls YRecv, and appends the
' received lines to HtALL.dat and UriALL.dat while counting them by their two-character category
' code into mintCnt. It also copies each file into Handy\Data_Bak under a name built from the
' receive start time and writes one history row. The print button reopens those backup copies,
' parses the Ht copy into gdtbHTdat using the configured fixed widths plus master-name lookups,
' and previews it together with the Uri copy. fncReadHandyIni must have succeeded before any
' parsing, since every column width comes from gudtMyIni.
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.FileIO

Public Class frmMT0601

    ''' <summary>
    ''' Per-category line counts for one receive, filled by AppendFile and shown as history columns
    ''' 1 to 8. The ReDim in the receive loop zeroes it before each receive with indices 0 to 10,
    ''' and this form only ever increments indices 1 to 8.
    ''' </summary>
    Dim mintCnt() As Integer                    '==== 受信データ区分別件数 ====
    ''' <summary>
    ''' Store number of the last line long enough to hold one, across both appended files. Uri.dat
    ''' is appended before Ht.dat, so a store found in Ht.dat wins. It becomes the first history
    ''' column and is set to " ????" when both received files are empty.
    ''' </summary>
    Dim mstr店番 As String = ""                 '==== 積込データ店番 ====

    ''' <summary>
    ''' Filled by fncReadHandyIni through XmlSerializer. Its width fields give both the total record
    ''' length and the column split used by fncSetPrintData, so it must be loaded before any print
    ''' data is parsed.
    ''' </summary>
    Public gudtMyIni As HandyIni                '==== 設定ファイルデータ() ====

    '=== 設定ファイル読込 構造体 ====
    Public Structure HandyIni                   '==== 設定ファイルデータ ====
        ''' <summary>
        ''' Each field maps to an XML element of the same name in Handy_B.xml. The 桁数 fields are
        ''' held as text and must each pass IsNumeric, because each one is a fixed-width column and
        ''' their sum is the record width.
        ''' </summary>
        Dim XmlMyPrinter As String              '==== 使用プリンタ ====
        Dim XmlPort As String                   '==== ポート番号 ====
        Dim XmlBaudRate As String               '==== 通信速度 ====
        Dim XmlModem As String                  '==== モデム有無 ====
        Dim XmlErrOK As String                  '==== エラーデータ取込 ====
        Dim Xml桁数_区分 As String              '==== 区分部 桁数 ====
        Dim Xml桁数_店番 As String              '==== 店番 桁数 ====
        Dim Xml桁数_号機 As String              '==== 号機 桁数 ====
        Dim Xml桁数_汎用 As String              '==== 汎用 桁数 ====
        Dim Xml桁数_JAN As String               '==== JAN 桁数 ====
        Dim Xml桁数_数量 As String              '==== 数量 桁数 ====
        Dim Xml桁数_日付 As String              '==== 日付 桁数 ====
        Dim Xml桁数_時刻 As String              '==== 時刻 桁数 ====
        Dim Xml桁数_担当 As String              '==== 担当 桁数 ====
        Dim Xml桁数_仕入先 As String            '==== 仕入先 桁数 ====
        Dim Xml桁数_帳合先 As String            '==== 帳合先 桁数 ====
        Dim Xml桁数_原価 As String              '==== 原価 桁数 ====
        Dim Xml桁数_売価 As String              '==== 売価 桁数 ====
        Dim Xml桁数_部門FLG As String           '==== 部門FLG 桁数 ====
    End Structure

    ''' <summary>
    ''' Shape of MT0302_仕入入力.xml for XmlSerializer. This form reads only Xml帳合先, whose second
    ''' comma-separated item fncGetUseCYOUAI returns.
    ''' </summary>
    Public Structure XmlData
        Dim Xml名称 As String                   '機械名称
        Dim XmlTitle As String                  '帳票タイトル
        Dim XmlMyPrinter As String              '使用プリンタ
        Dim Xml区分 As String                   '区分
        Dim Xml委託仕入 As String               '委託仕入
        Dim Xml特売仕入 As String               '特売仕入
        Dim Xml伝票印刷 As String               '伝票印刷
        Dim Xml店舗 As String                   '店舗
        Dim Xml仕入先 As String                 '仕入先
        Dim Xml担当者 As String                 '担当者
        Dim Xml備考 As String                   '備考
        Dim Xml帳合先 As String                 '帳合先
        Dim Xml処理日付 As String               '処理日付
        Dim Xml伝票日付 As String               '伝票日付
        Dim Xml伝票番号 As String               '伝票番号
    End Structure

#Region "フォームイベント"
    '******************************************************************************
    '*　処理概要   :　起動処理　初期情報の取得
    '*　備考       :
    '******************************************************************************
    Private Sub frmMT0601_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set before Init_HeadPanel, which copies gstrVER into header slot 2.
        gstrVER = "Ver " & Me.ProductVersion

        ' A False result ends the whole program at once through End, so neither the remaining
        ' setup nor the FormClosed save runs.
        If fncStartMain() = False Then
            End
        End If

        ' Init_FuncPanel hides buttons 02 to 11, so none can be pressed or reached by function key
        ' until Shown has finished loading and makes them visible again.
        Init_HeadPanel()
        Init_FuncPanel()

        CntHP.mcntHP_Disp()

    End Sub

    '******************************************************************************
    '*　処理概要   :　起動後処理　コントロール配置後の処理
    '*　備考       :　
    '******************************************************************************
    Private Sub frmMT0601_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim strMsg As String
        '2015.4.30 MATE仕様変更用 START
        Dim intColNO As Integer
        '2015.4.30 MATE仕様変更用 END

        Me.Cursor = Cursors.WaitCursor

        lblStatus.Text = " 初期情報を取得中・・・  しばらくお待ち下さい"
        ' Refresh paints the status text before the blocking database setup below, since the form
        ' does not repaint until this handler returns.
        Me.Refresh()

        ' fncInitDB returns an empty string on success. Any other text is shown and the form
        ' closes, skipping the rest of the setup, including the width file.
        strMsg = fncInitDB()
        If strMsg <> "" Then
            MessageBox.Show(strMsg, "確認", _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        '2015.4.30 MATE仕様変更用 START
        If gintIniMATE = 2 Then
            '===カラーマスタ
            intColNO = 8
            ' In MATE mode 2 the colour, size and season lookup tables are filled here.
            ' GetMATE2Info later resolves colour and size numbers against gdtbCOLOR and gdtbSIZE,
            ' so these must be loaded before any print preview.
            subMF_Index_Get_その他名(gdtbCOLOR, intColNO, Nothing)
            '===サイズマスタ
            intColNO = 6
            subMF_Index_Get_その他名(gdtbSIZE, intColNO, Nothing)
            '===季節マスタ
            intColNO = 3
            subMF_Index_Get_その他名(gdtb季節, intColNO, Nothing)
        End If
        '2015.4.30 MATE仕様変更用 END

        '=== CRC算出用の準備 ===
        Set_Crctab16()

        '=== 作業用 受信ファイルの作成 ===
        subReMake履歴("", "")

        '=== 受信履歴 テキストを読込み、表示する ===
        subLoad受信履歴()

        '=== DataFormat設定読込 ===
        gintDataKeta = fncReadHandyIni()
        ' fncReadHandyIni returns -1 when the file is missing, -2 when it cannot be deserialized
        ' and -3 when a width is not numeric. All three end setup the same way, with one message
        ' and a close.
        If gintDataKeta < 0 Then
            strMsg = "設定ファイル Handy_B.xmlが無いか、又は 設定内容が不正です。"
            MessageBox.Show(strMsg, "確認", _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If
        ' The total width is shown as the mode, e.g. a sum of 81 displays "81桁モード".
        lblDataKeta.Text = gintDataKeta.ToString & "桁モード"

        '=== 通信設定の表示 ===
        lblPortNum.Text = "COM" & gudtMyIni.XmlPort
        lblBaudRate.Text = gudtMyIni.XmlBaudRate
        ' Only the exact text "1" is labelled as modem use here. sub受信処理 converts the same value
        ' with CBool instead.
        If gudtMyIni.XmlModem = "1" Then
            lblModem.Text = "モデムを使用"
        Else
            lblModem.Text = "モデム未使用"
        End If

        '=== エラーデータの取込可の場合 ===
        If gudtMyIni.XmlErrOK <> "0" Then
            ' Any value other than "0", including an empty or missing element, turns error-data
            ' intake on.
            gblnErrOK = True
            lblErrOK.Text = "●"
        End If

        '=== データ順に並びかえ ===
        sublsv履歴Sort(9)

        '=== ボタンの表示/非表示 ===
        btn02.Visible = True
        btn03.Visible = True
        ' The settings button stays hidden here; it appears only while Shift is held down (see the
        ' KeyDown handler).
        btn04.Visible = False
        btn05.Visible = True
        btn07.Visible = True
        btn09.Visible = True
        btn11.Visible = True

        '=== 印刷カラムの追加 === 
        SetPrintColumns(gdtbHTdat)

        '=== 訂正対応版であるか ===
        gintUseCYOUAI = fncGetUseCYOUAI()


        ' Clearing the status and cursor marks the end of startup; the early-exit paths above
        ' close the form instead.
        lblStatus.Text = ""
        Me.Cursor = Cursors.Default

    End Sub

    '******************************************************************************
    '*　処理概要   : フォームクロース後の処理
    '*　備考       : 
    '******************************************************************************
    Private Sub frmMT0601_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        '==== 初期情報のセーブ終了処理 ====
        gobjCommDB.Xml初期設定.Xml担当者 = Format(glngIni担当者, "00000")
        gobjCommDB.Xml初期設定.Xml担当Level = Format(gintIni担当Level, "0")
        gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast = gstrIniCSV_WRITE_PATHLast
        ' The values are copied into Xml初期設定 first so that psb共通終了 can save them. The connection
        ' is closed only after that, and gobjCommDB is released last.
        gobjCommDB.psb共通終了()
        gobjCommDB.mcnnMate.Close()
        gobjCommDB = Nothing

    End Sub

#End Region

#Region "サブルーチン"
    '******************************************************************************
    '*　処理概要   : 設定ファイル 読込処理
    '*　備考       : 
    '******************************************************************************
    Private Function fncReadHandyIni() As Integer

        Dim objReader As StreamReader
        ' Handy_B.xml is read as Shift_JIS text.
        Dim objEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")
        Dim objXmlSer As XmlSerializer
        Dim intKeta As Integer

        ' The serializer is typed to HandyIni, so element names in the file must match the
        ' structure's field names; unknown elements are ignored and missing ones leave their
        ' fields Nothing.
        objXmlSer = New XmlSerializer(GetType(HandyIni))
        intKeta = 0

        Dim strPath As String

        strPath = My.Application.Info.DirectoryPath + "\INI\" & "Handy_B.xml"

        ' A missing file is reported as -1 without opening anything.
        If My.Computer.FileSystem.FileExists(strPath) = False Then
            '=== 設定ファイルがない ===
            Return -1
        End If

        ' The reader is opened outside the Try, so an error while opening is not turned into -2
        ' and reaches the caller.
        objReader = New StreamReader(strPath, objEncoding)
        Try
            ' On success the reader is closed inside the Try. On a deserialization error the Catch
            ' closes it and returns -2.
            gudtMyIni = CType(objXmlSer.Deserialize(objReader), HandyIni)
            objReader.Close()
        Catch ex As Exception
            objReader.Close()
            '=== XMLファイル 読込Error ===
            Return -2
        End Try

        '=== 数値チェック ===
        If Not IsNumeric(gudtMyIni.Xml桁数_区分) Then
            ' Every width must pass IsNumeric before the CInt sums below, so a blank or
            ' non-numeric value returns -3 instead of raising an exception.
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_店番) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_号機) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_汎用) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_JAN) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_数量) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_日付) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_時刻) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_担当) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_仕入先) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_帳合先) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_原価) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_売価) Then
            Return -3
        End If

        If Not IsNumeric(gudtMyIni.Xml桁数_部門FLG) Then
            Return -3
        End If

        '=== データ桁数の設定 サイズ合計 == 
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_区分)
        ' Adds the fourteen widths in record order, the same order fncSetPrintData uses for
        ' SetFieldWidths.
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_店番)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_号機)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_汎用)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_JAN)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_数量)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_日付)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_時刻)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_担当)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_仕入先)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_帳合先)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_原価)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_売価)
        intKeta = intKeta + CInt(gudtMyIni.Xml桁数_部門FLG)

        ' For example, widths 2, 5, 2, 10, 13, 5, 6, 6, 5, 6, 6, 7, 7 and 1 give 81, the length of
        ' one fixed-width record.
        Return intKeta

    End Function

    '******************************************************************************
    '*　処理概要   : 受信完了年時 一覧の表示(リストビュー)
    '*　備考       : 
    '******************************************************************************
    Public Sub subLoad受信履歴()

        Dim strTextFile As String
        Dim strLine() As String
        Dim lvwRow As System.Windows.Forms.ListViewItem
        Dim intPos As Integer

        ' Same history file that DisplayFileInfo appends to and btn02 deletes.
        strTextFile = Application.StartupPath + "\Handy\HtRecv.txt"

        lsv履歴.Items.Clear()
        ' Removing the sorter keeps rows in file order while they are added. Shown then sorts by
        ' column 9 once loading is done.
        lsv履歴.ListViewItemSorter = Nothing

        ' A missing history file simply leaves the list empty.
        If My.Computer.FileSystem.FileExists(strTextFile) = False Then
            Return
        End If

        ' Encoding.Default matches the encoding DisplayFileInfo uses to write the file.
        Using MyReader As New TextFieldParser( _
             strTextFile, System.Text.Encoding.Default)

            MyReader.SetDelimiters(",")

            While Not MyReader.EndOfData
                strLine = MyReader.ReadFields()

                ' Field 0 (the store) becomes the item text and every later field becomes a
                ' subitem, so a line with more fields produces a row with more subitems.
                ' fncCheck履歴 relies on that count.
                lvwRow = lsv履歴.Items.Add(strLine(0))
                For intPos = 1 To strLine.Length - 1
                    ' Counts written as "0" are shown blank, matching the "#" format
                    ' DisplayFileInfo uses. For example, "00123,5,0" shows 00123, 5 and an empty
                    ' cell.
                    If strLine(intPos) = "0" Then
                        lvwRow.SubItems.Add(" ")
                    Else
                        lvwRow.SubItems.Add(strLine(intPos))
                    End If
                Next
            End While
        End Using

    End Sub

    '******************************************************************************
    '*　処理概要   : 受信処理
    '*　備考       : 
    '******************************************************************************
    Private Sub sub受信処理()

        Dim strPort As String
        Dim intBaud As Integer
        Dim blnModem As Boolean
        Dim strMsg As String

        ' The label holds "COM" plus the configured port, so strPort is a name such as "COM3".
        strPort = Trim(lblPortNum.Text)
        intBaud = 0
        ' CBool accepts numeric text (nonzero is True) or True/False text. Any other value in the
        ' setting raises an exception here, before the port is opened.
        blnModem = CBool(gudtMyIni.XmlModem)
        ' A non-numeric baud label leaves intBaud at 0 and passes that to fncPortOpen.
        If IsNumeric(Trim(lblBaudRate.Text)) Then
            intBaud = CInt(Trim(lblBaudRate.Text))
        End If

        ' fncPortOpen returns Nothing on success and a message text otherwise. Only the success
        ' path receives.
        strMsg = fncPortOpen(strPort, intBaud)

        If strMsg Is Nothing Then
            ' btn01 and btn03 stay enabled so the exit and stop handlers can still set
            ' gblnFlgCancel during a receive.
            btn02.Enabled = False
            btn05.Enabled = False
            btn07.Enabled = False
            btn09.Enabled = False
            btn11.Enabled = False
            ProgressBar1.Visible = True

            Try
                subRecievEndress(blnModem)
            Finally
                ' The Finally closes the port and restores the buttons even when the receive loop
                ' throws.
                fncPortClose()

                btn02.Enabled = True
                btn05.Enabled = True
                btn07.Enabled = True
                btn09.Enabled = True
                btn11.Enabled = True
                ProgressBar1.Visible = False
            End Try
        Else
            MessageBox.Show(strMsg, "確認", _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

    End Sub

    '******************************************************************************
    '*　処理概要   : 受信繰り返し処理
    '*　備考       : 
    '******************************************************************************
    Private Sub subRecievEndress(ByVal blnModemUse As Boolean)

        Dim intRetCord As Integer
        Dim strFileName As String
        Dim strMsg As String
        Dim lngUriSize As Long
        Dim lngHTSize As Long

        ' intRetCord starts at 0, so the first pass always enters the receive block.
        strFileName = "" : strMsg = ""
        lngHTSize = 0 : lngUriSize = 0
        ' Cleared on entry so that a cancel from an earlier session does not end this loop after
        ' its first pass.
        gblnFlgCancel = False

        Do
            Me.Cursor = Cursors.WaitCursor

            ProgressBar1.Value = 0

            ' With modem use set, the loop shows a message and ends at once without receiving.
            If blnModemUse = True Then
                '==== Modem Used ====
                MessageBox.Show("モデム機能は未対応", "確認", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Do

            Else
                ' Inside this Else blnModemUse is always False, so this block runs on every pass.
                If blnModemUse = False Or intRetCord = 1 Then
                    '=== モデム未使用 ===

                    lblStatus.Text = "受信待機中・・・"
                    lblStatus.Refresh()

                    '=== 既存の受信用ファイルを削除 ======================
                    strFileName = Application.StartupPath & "\Handy\Ht.dat"
                    If My.Computer.FileSystem.FileExists(strFileName) = True Then
                        My.Computer.FileSystem.DeleteFile(strFileName)
                    End If

                    strFileName = Application.StartupPath & "\Handy\Uri.dat"
                    If My.Computer.FileSystem.FileExists(strFileName) = True Then
                        My.Computer.FileSystem.DeleteFile(strFileName)
                    End If

                    ' Receive information is reset so that DisplayFileInfo and ApendSyori see only
                    ' what this YRecv call fills in.
                    gudtRcvInfo.strFileName = ""
                    gudtRcvInfo.intSize = 0
                    gudtRcvInfo.dtmStart = Nothing
                    gudtRcvInfo.dtmEnd = Nothing

                    ' ReDim without Preserve zeroes all eleven counters before the new receive is
                    ' counted.
                    ReDim mintCnt(10)
                    mstr店番 = ""
                    subPutLog("受信開始　待機中・・・")
                    ' YRecv returns 0 on success. Codes 0 to 7 have texts in gstrErrMsg, and any
                    ' other code leaves the status label as it was.
                    intRetCord = YRecv()

                    If 0 <= intRetCord And intRetCord <= 7 Then
                        lblStatus.Text = gstrErrMsg(intRetCord)
                    End If

                    ' The one-second pause keeps the result text on screen before the next step
                    ' replaces it.
                    System.Threading.Thread.Sleep(1000)

                    If intRetCord = 0 Then
                        lblStatus.Text = "受信データの整理中・・・"
                        lblStatus.Refresh()
                        subPutLog("受信 正常終了")
                    Else
                        subPutLog("受信 異常終了 Ret=" & intRetCord.ToString)
                    End If

                    '=== Ht.dat, Uri.datを Handy\HtALL.dat, Handy\UriALL.datにAppend===
                    lngUriSize = ApendSyori(intRetCord, "Uri.dat")
                    lngHTSize = ApendSyori(intRetCord, "Ht.dat")

                    ' Only a successful receive writes a history row. On a nonzero code nothing is
                    ' recorded and, unless gblnFlgCancel has been set, the loop goes straight back
                    ' to waiting.
                    If intRetCord = 0 Then
                        ' Both sizes zero means the terminal sent no records. A history row is
                        ' still written, with store " ????" and status ﾃﾞｰﾀ無.
                        If lngUriSize = 0 And lngHTSize = 0 Then
                            '=== ７：データなし ===
                            mstr店番 = " ????"
                            gudtRcvInfo.strStatus = "ﾃﾞｰﾀ無"
                            strMsg = "受信ファイルのデータ数がゼロです。" & vbCrLf & _
                                "ハンディーのデータ件数を確認して下さい。"
                            MessageBox.Show(strMsg, "確認", _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If

                        '=== ハンディー受信データの表示 ===
                        DisplayFileInfo()


                        ' The list is re-sorted on column 9 (start time) with the newest first, so
                        ' the row just added appears at the top.
                        Me.Cursor = Cursors.Default
                        lblStatus.Text = ""
                        '=== データ順に並びかえ ===
                        lsv履歴.ListViewItemSorter = New ListViewItemComparer.Descending(9)

                        ' Yes (not the default) loops back to wait for another terminal. No ends
                        ' the loop.
                        strMsg = "続けて別のハンディーターミナルの受信を行いますか？"
                        Dim objRet As System.Windows.Forms.DialogResult
                        objRet = MessageBox.Show(strMsg, "確認", _
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                            MessageBoxDefaultButton.Button2)
                        If System.Windows.Forms.DialogResult.No = objRet Then
                            ' The reminder to send to head office is shown only when this receive
                            ' actually had data.
                            If gudtRcvInfo.strStatus = "ﾃﾞｰﾀ無" Then
                                '=== 受信データなし ===
                            Else
                                '=== ここで本部送信を促す ===
                                strMsg = "F7 受信済データの本部送信 を行い、" & _
                                    "データを本部データベースへ送信して下さい。"
                                MessageBox.Show(strMsg, "確認", _
                                MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                            End If
                            Exit Do
                        End If
                    Else
                        '=== 通信エラーの場合 ==================
                        ' 記録していない

                    End If

                End If
            End If

        Loop While gblnFlgCancel = False

        ' Reached after No, after the modem message, or when gblnFlgCancel was set by the stop or
        ' exit button.
        Me.Cursor = Cursors.Default

    End Sub

    '******************************************************************************
    '*　処理概要   : ファイルのAppend Handy\HtALL.dat, Handy\UriALL.dat
    '*　備考       : 
    '******************************************************************************
    Private Function ApendSyori(ByVal intRcvStatus As Integer, _
                                ByVal strFileName As String) As Long

        Dim fiInfo As System.IO.FileInfo       'FileInfoオブジェクト
        Dim strSrc As String                   'HtALL, UriAllファイル名
        Dim strBak As String                   '履歴保存 ファイル名
        ' Source is the freshly received file in Handy, e.g. Handy\Ht.dat.
        Dim strPath As String = gstrAPL_PATH & "\Handy\" & strFileName

        ' Returns 0 when the received file does not exist, which the caller treats the same as an
        ' empty file.
        ApendSyori = 0
        If My.Computer.FileSystem.FileExists(strPath) Then
            fiInfo = My.Computer.FileSystem.GetFileInfo(strPath)
            ' The backup name is the first letter of the file name plus the receive start time as
            ' yyMMddHHmmss. For example, Ht.dat gives H followed by twelve digits, which btn09
            ' later rebuilds from history column 9.
            strBak = gstrAPL_PATH & "\Handy\Data_Bak\" _
                & strFileName.Substring(0, 1) _
                & Format(gudtRcvInfo.dtmStart, "yyMMddHHmmss") & ".dat"

            ' Ht.dat feeds HtALL.dat and Uri.dat feeds UriALL.dat. Any other name would go to
            ' EtcAll.dat.
            If strFileName = "Ht.dat" Then
                strSrc = gstrAPL_PATH & "\Handy\" & "HtALL.dat"
            ElseIf strFileName = "Uri.dat" Then
                strSrc = gstrAPL_PATH & "\Handy\" & "UriALL.dat"
            Else
                strSrc = gstrAPL_PATH & "\Handy\" & "EtcAll.dat"
            End If

            ' Only a successful receive with content is appended and counted; a failed receive
            ' never reaches the ALL files.
            If (intRcvStatus = 0 And fiInfo.Length <> 0) Then
                AppendFile(strPath, strSrc)
            End If

            ' The size is returned whatever the receive status, so the caller can tell an empty
            ' success from data.
            ApendSyori = fiInfo.Length

            '=== データ履歴を保存 ======
            If fiInfo.Length <> 0 Then
                ' CopyFile is called without the overwrite flag, so a backup with the same
                ' start-time name already in Data_Bak raises an exception here.
                My.Computer.FileSystem.CopyFile(strPath, strBak)
            End If

        End If

    End Function
    '******************************************************************************
    '*　処理概要   : ファイルのAppend
    '*　備考       : 
    '******************************************************************************
    Public Sub AppendFile( _
                ByVal FileName_S As String, _
                ByVal FileName_D As String)


        ' 受信分が１件もない場合は，作成されない
        ' Ht.datは，先頭に”A”を付けて書き出す
        Dim blnHtdat As Boolean = False

        ' Only a source path containing "Ht.dat" gets the "A" prefix on each copied line.
        If (-1 <> FileName_S.IndexOf("Ht.dat")) Then
            blnHtdat = True
        End If

        ' オープン : ファイルS
        Dim lngFr_S As Integer = FreeFile()
        ' FreeFile gives an unused file number for each handle, and both are released in the
        ' Finally below.
        FileOpen(lngFr_S, FileName_S, OpenMode.Input, , , -1)

        ' オープン : ファイルD
        Dim lngFr_D As Integer = FreeFile()
        ' Append mode adds to the end of HtALL.dat or UriALL.dat, creating the file if it is
        ' missing.
        FileOpen(lngFr_D, FileName_D, OpenMode.Append, , , -1)

        ' ループ
        Dim strLineData As String
        Dim strKubn As String

        Try
            ' 区分毎の件数 を求める
            While (Not Microsoft.VisualBasic.FileSystem.EOF(lngFr_S))

                strLineData = LineInput(lngFr_S)

                If blnHtdat = True Then
                    ' The prefix goes only into the destination. The store and category checks
                    ' below still read the unprefixed line.
                    PrintLine(lngFr_D, "A" & strLineData)
                Else
                    PrintLine(lngFr_D, strLineData)
                End If

                '==== 店番 ====2015.4.30 MATE仕様変更用 
                ' 店番の桁に満たない行 (末尾の空行など) は 直前の店番のまま
                If strLineData.Length >= 7 Then
                    ' Substring(2, 5) takes characters 3 to 7, e.g. "1012345…" gives store
                    ' "12345".
                    mstr店番 = strLineData.Substring(2, 5)
                End If

                ' Lines shorter than six characters are still copied to the destination but are not
                ' counted in any column.
                If strLineData.Length >= 6 Then
                    ' The category is the first two characters of the line, as received.
                    strKubn = strLineData.Substring(0, 2)

                    ' Column mapping: 10/11 to 1, 20 to 2, 50 to 3, 21/22/28/29 to 4, 40 to 5, 41
                    ' to 6, and 60 or 71/72/73 to 7.
                    If (strKubn = "10") OrElse (strKubn = "11") Then
                        mintCnt(1) += 1
                    ElseIf (strKubn = "20") Then
                        mintCnt(2) += 1
                    ElseIf (strKubn = "50") Then
                        mintCnt(3) += 1
                    ElseIf (strKubn = "21") OrElse (strKubn = "22") _
                        OrElse (strKubn = "28") OrElse (strKubn = "29") Then
                        mintCnt(4) += 1
                    ElseIf (strKubn = "40") Then
                        mintCnt(5) += 1
                    ElseIf (strKubn = "41") Then
                        mintCnt(6) += 1
                    ElseIf (strKubn = "60") Then
                        mintCnt(7) += 1
                    ElseIf (strKubn = "71") OrElse (strKubn = "72") OrElse (strKubn = "73") Then
                        mintCnt(7) += 1
                    ElseIf (strKubn = "61") Then
                    ElseIf (strKubn = "69") Then
                    ElseIf (strKubn = "68") Then
                    Else
                        ' Codes 61, 68 and 69 hit the empty branches above and are counted
                        ' nowhere. Any other code, e.g. "99", is counted in column 8.
                        mintCnt(8) += 1
                    End If
                End If
            End While
        Finally
            ' クローズ
            FileClose(lngFr_S)
            ' Both files are closed even when reading or writing throws, so their file numbers do
            ' not stay in use.
            FileClose(lngFr_D)
        End Try

    End Sub

    '******************************************************************************
    '*　処理概要   : ハンディー受信データの表示
    '*　備考       : 
    '******************************************************************************
    Private Sub DisplayFileInfo()

        Dim lvwRow As System.Windows.Forms.ListViewItem
        Dim intCnt As Integer
        Dim strStartDate As String
        Dim strRowData As String = ""
        Dim strFileName As String = ""

        ' Removing the sorter lets the new row be added at the end, before the caller applies the
        ' descending sort again.
        lsv履歴.ListViewItemSorter = Nothing

        ' A row holds the store, eight counts, the start time and the status: eleven entries. The
        ' same eleven fields are written to HtRecv.txt, and fncCheck履歴 treats fewer than twelve as
        ' not yet sent.
        lvwRow = lsv履歴.Items.Add(mstr店番)
        strRowData = strRowData & mstr店番 & ","

        For intCnt = 1 To 8
            ' On screen a zero count shows blank through "#", while the file gets "0". For
            ' example, counts 5 and 0 appear as "5" and "" but are saved as "5,0".
            lvwRow.SubItems.Add(Format(mintCnt(intCnt), "#"))
            strRowData = strRowData & mintCnt(intCnt).ToString & ","
        Next
        ' Without a start time the current time is shown with 不明 appended instead.
        If IsNothing(gudtRcvInfo.dtmStart) Then
            strStartDate = Format(Now, "yy/MM/dd HH:mm") & "不明"
        Else
            ' This column 9 text is what btn09 trims to find the backup files, so its digits must
            ' match the yyMMddHHmmss stamp ApendSyori used.
            strStartDate = Format(gudtRcvInfo.dtmStart, "yy/MM/dd HH:mm:ss")
        End If
        lvwRow.SubItems.Add(strStartDate)
        strRowData = strRowData & strStartDate & ","

        lvwRow.SubItems.Add(gudtRcvInfo.strStatus)
        strRowData = strRowData & gudtRcvInfo.strStatus & vbCrLf

        strFileName = gstrAPL_PATH & "\Handy\" & "HtRecv.txt"

        ' Append mode (True) adds one line to HtRecv.txt, creating the file on the first receive.
        My.Computer.FileSystem.WriteAllText(strFileName, strRowData, True, Encoding.Default)

    End Sub

    '******************************************************************************
    '*　処理概要   : フォームのヘッダエリア 初期化
    '*　備考       : 
    '******************************************************************************
    Private Sub Init_HeadPanel()

        ' Header slots 0 to 8 are filled in order of label and value; gstrVER must already be set
        ' by the Load handler.
        CntHP.mcntHP_Init()
        CntHP.mcntHP_NAME(0) = "ハンディー 受信処理"
        CntHP.mcntHP_NAME(1) = gstrName
        CntHP.mcntHP_NAME(2) = gstrVER
        CntHP.mcntHP_NAME(3) = "部署番号:"
        CntHP.mcntHP_NAME(4) = gintIni店舗.ToString
        CntHP.mcntHP_NAME(5) = "端末番号:"
        CntHP.mcntHP_NAME(6) = gintIni端末.ToString
        CntHP.mcntHP_NAME(7) = "担当者:"
        CntHP.mcntHP_NAME(8) = glngIni担当者.ToString

        With Me
            .FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D

            .lblPrnTitle.BorderStyle = BorderStyle.None
            .lblPrinter.BorderStyle = BorderStyle.None
            .lblPrnTitle.Visible = False
            .lblPrinter.Visible = False
        End With

    End Sub


    '******************************************************************************
    '*　処理概要   : フォームのファンクションエリア 初期化
    '*　備考       : 
    '******************************************************************************
    Private Sub Init_FuncPanel()

        ' Colours are set for every button, including btn04, which is only shown in Shift mode.
        btn01.BackColor = System.Drawing.Color.LightCoral
        btn01.ForeColor = System.Drawing.Color.Black

        btn02.BackColor = System.Drawing.Color.LightGray
        btn02.ForeColor = System.Drawing.Color.Black

        btn03.BackColor = System.Drawing.Color.LightPink
        btn03.ForeColor = System.Drawing.Color.Red

        btn04.BackColor = gcolBフリー
        btn04.ForeColor = gcolFフリー

        btn05.BackColor = gcolBフリー
        btn05.ForeColor = gcolFフリー

        btn07.BackColor = gcolB変更
        btn07.ForeColor = gcolF変更

        btn09.BackColor = gcolB印字
        btn09.ForeColor = gcolF印字

        btn11.BackColor = System.Drawing.Color.LightGray
        btn11.ForeColor = System.Drawing.Color.Black

        ' All buttons except btn01 start hidden. The Shown handler makes them visible only after
        ' setup succeeds, so exit is the only action available until then.
        btn02.Visible = False
        btn03.Visible = False
        btn04.Visible = False
        btn05.Visible = False
        btn07.Visible = False
        btn09.Visible = False
        btn11.Visible = False

    End Sub


#End Region

#Region "キー/ボタン/コンボ/リストイベント"

#Region "キー操作"
    '******************************************************************************
    '*　処理概要   : キーイベント -- Shift-Keyが押されたとき
    '*　備考       : 
    '******************************************************************************
    Private Sub frmMT0601_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' ファンクションキー処理
        Select Case e.KeyCode
            Case Keys.F1                           '====================== 終了
                ' Each function key acts only when its button is both visible and enabled, so
                ' buttons disabled during a receive or the send dialog also block their keys.
                If btn01.Visible = True And btn01.Enabled Then
                    btn01_Click(sender, e)
                End If

            Case Keys.F2                           '====================== 削除
                If btn02.Visible = True And btn02.Enabled Then
                    btn02_Click(sender, e)
                End If

            Case Keys.F3                           '====================== 中止
                If btn03.Visible = True And btn03.Enabled Then
                    btn03_Click(sender, e)
                End If

            Case Keys.F4                           '====================== 設定
                If btn04.Visible = True And btn04.Enabled Then
                    btn04_Click(sender, e)
                End If

            Case Keys.F5                           '====================== エラーデータ表示
                If btn05.Visible = True And btn05.Enabled Then
                    btn05_Click(sender, e)
                End If

            Case Keys.F7                           '====================== 受信済データの本部送信
                If btn07.Visible = True And btn07.Enabled Then
                    btn07_Click(sender, e)
                End If

            Case Keys.F9                           '====================== 受信ファイルの表示/印刷
                If btn09.Visible = True And btn09.Enabled Then
                    btn09_Click(sender, e)
                End If

            Case Keys.F11                          '====================== 受信開始
                If btn11.Visible = True And btn11.Enabled Then
                    btn11_Click(sender, e)
                End If

            Case Keys.ShiftKey
                ' Holding Shift switches to settings mode: btn04 and its label are shown and every
                ' other button except btn01 is hidden.
                btn02.Visible = False
                btn03.Visible = False
                btn04.Visible = True
                btn05.Visible = False
                btn07.Visible = False
                btn09.Visible = False
                btn11.Visible = False

                btn04.Visible = True
                lbl04.Visible = True

        End Select

    End Sub

    '******************************************************************************
    '*　処理概要   : キーアップイベント -- Shift-Key-upの時設定ボタン非表示
    '*　備考       : 
    '******************************************************************************
    Private Sub frmMT0601_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        ' Normal buttons come back only while btn03 is still hidden, i.e. still in the Shift
        ' layout. After a wrong password btn04_Click shows btn03, this no longer applies, and
        ' pressing btn03 restores the layout instead.
        If e.KeyCode = Keys.ShiftKey And Not btn03.Visible Then
            btn02.Visible = True
            btn03.Visible = True
            btn05.Visible = True
            btn07.Visible = True
            btn09.Visible = True
            btn11.Visible = True

            btn04.Visible = False
            lbl04.Visible = False
        End If
    End Sub
#End Region

#Region "ボタン"

    '******************************************************************************
    '*　処理概要   : 終了ボタンイベント
    '*　備考       : 
    '******************************************************************************
    Private Sub btn01_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn01.Click
        Dim objFile As IO.FileInfo
        Dim strBakPath As String
        Dim strLogFile As String
        Dim lngFSize As Long

        ' Tells subRecievEndress to stop looping. The port itself is closed by the Finally in
        ' sub受信処理.
        gblnFlgCancel = True

        If Not (gobjSerialPort Is Nothing) Then
            If gobjSerialPort.IsOpen Then
                lblStatus.Text = "受信中断の処理中・・・"
            End If
        End If
        '=== Handy\Data_Bak 保存期間を２ヶ月越えるファイルの削除

        For Each strBackup As String In My.Computer.FileSystem.GetFiles( _
                                        gstrAPL_PATH & "\Handy\Data_Bak\")
            ' Backups are deleted once their creation time is more than two months old.
            objFile = My.Computer.FileSystem.GetFileInfo(strBackup)
            If objFile.CreationTime.AddMonths(2) < Now Then
                My.Computer.FileSystem.DeleteFile(strBackup)
            End If
        Next

        '=== Handy\Handy.Log のサイズ確認（Logファイルは上書き）
        strLogFile = gstrAPL_PATH & "\Handy\Handy.Log"
        If My.Computer.FileSystem.FileExists(strLogFile) Then
            lngFSize = My.Computer.FileSystem.GetFileInfo(strLogFile).Length
            ' Above 1,000,000 bytes the log is copied over any earlier Data_Bak\Handy.Log, then
            ' deleted. Only one log backup is ever kept.
            If lngFSize > 1000000 Then
                '=== １MB以上の時ファイル名を変えて、ログをバックアップする
                strBakPath = gstrAPL_PATH & "\Handy\Data_Bak\Handy.Log"
                My.Computer.FileSystem.CopyFile(strLogFile, strBakPath, True)
                My.Computer.FileSystem.DeleteFile(strLogFile)
            End If
        End If

        Me.Close()

    End Sub

    '******************************************************************************
    '*　処理概要   : 受信履歴削除ボタンイベント
    '*　備考       : 受信処理を行っていない場合のみ処理する
    '******************************************************************************
    Private Sub btn02_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn02.Click

        Dim strFileName As String
        Dim strMsg As String

        ' When HtRecv.txt does not exist this handler does nothing, even if rows are still listed.
        strFileName = gstrAPL_PATH & "\Handy\" & "HtRecv.txt"
        strMsg = ""

        '=== 履歴ファイルがある ===
        If My.Computer.FileSystem.FileExists(strFileName) Then

            '=== 未送信データの有無チェック ===
            If fncCheck履歴() Then
                ' fncCheck履歴 checks the rows on screen, not the file, so clearing is refused while
                ' any listed row is unsent.
                strMsg = "本部へ未送信のデータがあります。" & _
                    " 履歴消去できません。" & vbCrLf
                MessageBox.Show(strMsg, "確認", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return

            End If

            '=== テキストファイル 再作成確認 ===
            strMsg = "表示されている受信履歴をクリアします。" & vbCrLf & _
                     "         よろしいですか？"
            Dim objRet_02 As System.Windows.Forms.DialogResult
            objRet_02 = MessageBox.Show(strMsg, "確認", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button2)
            ' Only the history file and the list are cleared; backups in Data_Bak and the ALL
            ' files stay in place.
            If System.Windows.Forms.DialogResult.Yes = objRet_02 Then
                My.Computer.FileSystem.DeleteFile(strFileName)
                lsv履歴.Items.Clear()
            Else
                Exit Sub
            End If

        End If

    End Sub

    '******************************************************************************
    '*　処理概要   : 中止ボタンイベント
    '*　備考       : 
    '******************************************************************************
    Private Sub btn03_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn03.Click
        ' The button has two roles. While btn04 is visible (settings mode) it restores the normal
        ' layout; otherwise it requests a receive stop.
        If btn04.Visible Then
            btn02.Visible = True
            btn03.Visible = True
            btn05.Visible = True
            btn07.Visible = True
            btn09.Visible = True
            btn11.Visible = True

            btn04.Visible = False
            lbl04.Visible = False
            Exit Sub
        Else
            ' The flag only stops the receive loop after its current pass. The status text and log
            ' entry are written only while the port is open.
            gblnFlgCancel = True
            If gobjSerialPort IsNot Nothing Then
                If gobjSerialPort.IsOpen Then
                    lblStatus.Text = "受信中断の処理中・・・"
                    subPutLog("受信中断の処理")
                End If
            End If
        End If

    End Sub

    '******************************************************************************
    '*　処理概要   : 設定ボタンクリック
    '*　備考       : 
    '******************************************************************************
    Private Sub btn04_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn04.Click
        ' Settings require the super password. The dialog's number is compared with
        ' gintIniSuperPassWord after it closes.
        Dim objfrm As New cls共通.mFrmPassWord
        Dim strMsg As String

        objfrm.ShowDialog()

        If objfrm.mintPassWord <> gintIniSuperPassWord Then
            strMsg = "パスワードが違います。処理を終了します。"
            MessageBox.Show(strMsg, "確認", _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' On a wrong password only btn03 is made visible, so the user can leave settings mode
            ' through it.
            btn03.Visible = True
            Exit Sub
        End If

        lblStatus.Text = ""
        ' The settings dialog is modal. The normal layout is restored only after it closes.
        frmSetting.ShowDialog()

        btn02.Visible = True
        btn03.Visible = True
        btn05.Visible = True
        btn07.Visible = True
        btn09.Visible = True
        btn11.Visible = True

        btn04.Visible = False
        lbl04.Visible = False

    End Sub

    '******************************************************************************
    '*　処理概要   : エラーデータ 表示ボタンイベント
    '*　備考       : 
    '******************************************************************************
    Private Sub btn05_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn05.Click
        Dim strFileName As String
        Dim strMsg As String

        strFileName = ""
        strMsg = ""
        lblStatus.Text = ""

        '=== エラーデータファイルの存在 ===
        strFileName = My.Application.Info.DirectoryPath & "\Handy\HtErr.dat"

        ' The error viewer is started only when HtErr.dat exists in the Handy folder.
        If My.Computer.FileSystem.FileExists(strFileName) Then

            '=== エラーデータ確認処理 ===
            strFileName = gstrAPL_PATH & "\" & "MT0602.exe"
            If My.Computer.FileSystem.FileExists(strFileName) Then
                ' Shell with Wait set to True blocks here until MT0602 exits. The panel is
                ' disabled meanwhile and re-enabled afterwards.
                cntPanel1.Enabled = False

                Shell(strFileName, AppWinStyle.NormalFocus, True)

                cntPanel1.Enabled = True

            Else
                strMsg = "アプリケーション MT0602 がありません"
                MessageBox.Show(strMsg, "確認", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        Else
            strMsg = "エラーのデータはありません"    '=== エラーファイル(HtErr.dat)なし ===
            MessageBox.Show(strMsg, "確認", _
                MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        End If


    End Sub

    '******************************************************************************
    '*　処理概要   : 受信済データ 本部送信ボタンイベント
    '*　備考       : 
    '******************************************************************************
    Private Sub btn07_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn07.Click

        Dim blnUriFlg As Boolean = False
        Dim strFileName As String
        Dim strMsg As String

        strFileName = ""
        strMsg = ""
        lblStatus.Text = ""

        '=== 本部送信dataの存在 ===
        strFileName = My.Application.Info.DirectoryPath & "\Handy\UriALL.dat"
        ' Whether UriALL.dat exists also decides whether the URI group is shown on the send
        ' dialog.
        blnUriFlg = My.Computer.FileSystem.FileExists(strFileName)
        strFileName = My.Application.Info.DirectoryPath & "\Handy\HtALL.dat"

        ' The send dialog opens when either ALL file exists.
        If blnUriFlg Or My.Computer.FileSystem.FileExists(strFileName) Then
            ' Every button, including exit and stop, is disabled while the modal send dialog is
            ' open, and re-enabled after it closes.
            btn01.Enabled = False
            btn02.Enabled = False
            btn03.Enabled = False

            btn05.Enabled = False
            btn07.Enabled = False
            btn09.Enabled = False
            btn11.Enabled = False

            '=== 受信データ buffer ===
            frmToDB.grpURIdat.Visible = blnUriFlg

            '=== フォームの表示 ==
            frmToDB.ShowDialog()

            btn01.Enabled = True
            btn02.Enabled = True
            btn03.Enabled = True

            btn05.Enabled = True
            btn07.Enabled = True
            btn09.Enabled = True
            btn11.Enabled = True

            ' The progress bar is reset and hidden in case the send dialog left it showing.
            ProgressBar1.Value = 0
            ProgressBar1.Visible = False
        Else
            strMsg = "受信データはありません"
            MessageBox.Show(strMsg, "確認", _
                MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If

    End Sub

    '******************************************************************************
    '*　処理概要   : 受信データの表示 印刷ボタンイベント
    '*　備考       : 
    '******************************************************************************
    Private Sub btn09_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn09.Click

        ' Previews read the backup copies, not the ALL files, so a row can be printed only while
        ' its backups survive the two-month cleanup.
        Dim strLoadPath As String = Application.StartupPath & "\Handy\Data_Bak"
        Dim strFileName As String = ""

        lblStatus.Text = ""

        '=== 印刷データを選択する === 

        If lsv履歴.SelectedIndices.Count = 0 Then
            MessageBox.Show("表示する 受信データの行を指定して下さい", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' History column 9 holds the start time, and trimming it must yield the same twelve digits
        ' used in the backup name. The U file is the Uri copy and the H file the Ht copy.
        strFileName = "\" & "U" & fncAnyTrim(lsv履歴.SelectedItems(0).SubItems(9).Text, Nothing) & ".dat"
        If System.IO.File.Exists(strLoadPath & strFileName) Then
            gstrRcvUriFile = strLoadPath & strFileName
        Else
            gstrRcvUriFile = ""
        End If

        strFileName = "\" & "H" & fncAnyTrim(lsv履歴.SelectedItems(0).SubItems(9).Text, Nothing) & ".dat"
        ' The table is cleared first so rows from a previous selection are not previewed when no H
        ' file exists.
        gdtbHTdat.Clear()
        If System.IO.File.Exists(strLoadPath & strFileName) Then
            ShowWaitMessage(True)
            fncSetPrintData(strLoadPath & strFileName)
        End If

        ' A preview needs at least one of the two backups; with neither, the selection is cleared
        ' and nothing is shown.
        If gstrRcvUriFile = "" And gdtbHTdat.Rows.Count = 0 Then
            MessageBox.Show("該当の受信データファイルが在りません。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            lsv履歴.SelectedIndices.Clear()
            ShowWaitMessage(False)
            Exit Sub
        End If

        ' The wait message is shown here only if loading the H file did not already show it.
        If lblStatus.Text = "" Then
            ShowWaitMessage(True)
        End If

        '=== 履歴印刷プレビュー処理 ===
        Dim br As DataDynamics.ActiveReports.ActiveReport
        ' MATE mode 2 uses the report with part number, colour and size columns, which
        ' GetMATE2Info fills.
        If gintIniMATE = 2 Then
            br = New rptHT2dat
        Else
            br = New rptHTdat
        End If
        ' The report binds DefaultView, so it follows the sort order set in SetPrintColumns.
        br.DataSource = gdtbHTdat.DefaultView
        br.Document.Printer.Landscape = True
        br.Run()

        If gstrRcvUriFile <> "" Then
            Dim brU As New rptURIdat(gstrRcvUriFile)
            brU.Document.Printer.Landscape = True
            brU.Run()

            ' The Uri report's pages are appended to the Ht report, so the viewer shows one
            ' document holding both.
            br.Document.Pages.AddRange(brU.Document.Pages)

        End If
        frmViewMT0601.Viewer1.Document = br.Document
        frmViewMT0601.ShowDialog()

        lsv履歴.SelectedIndices.Clear()
        ShowWaitMessage(False)

    End Sub

    '******************************************************************************
    '*　処理概要   : プレビュー時の待機メッセージ処理
    '*　備考       : 
    '******************************************************************************
    Private Sub ShowWaitMessage(ByVal blnShow As Boolean)

        If blnShow Then
            lblStatus.Text = "印刷データを編集中・・・ しばらくお待ちください"
            ' The bar is set to a fixed 30 of 100 as a busy sign; nothing advances it.
            ProgressBar1.Maximum = 100
            ProgressBar1.Value = 30
            ProgressBar1.Visible = True
            Me.Cursor = Cursors.WaitCursor
            Me.Refresh()

        Else
            lblStatus.Text = ""
            lblStatus.Refresh()
            ProgressBar1.Visible = False
            Me.Cursor = Cursors.Default
            Me.Refresh()

        End If

    End Sub

    '******************************************************************************
    '*　処理概要   : ハンディーターミナル からの受信開始ボタンイベント
    '*　備考       : 
    '******************************************************************************
    Private Sub btn11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn11.Click
        sub受信処理()
    End Sub

#End Region

#Region "コンボ/リストイベント"

    '******************************************************************************
    '*　処理概要   : 受信履歴(lsv履歴)の項目クリック処理
    '*　備考       : 
    '******************************************************************************
    Private Sub lsv履歴_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lsv履歴.ColumnClick
        ' クリックされた列で並びかえる
        sublsv履歴Sort(e.Column)
    End Sub

    '******************************************************************************
    '*　処理概要   : Sort処理
    '*　備考       : 
    '******************************************************************************
    Private Sub sublsv履歴Sort(ByVal intIndex As Integer)

        ' Static keeps one direction flag per column across calls; the array is sized from the
        ' column count on the first call.
        Static blnSort() As Boolean = New Boolean(lsv履歴.Columns.Count) {}

        ' A flag starts False, so the first sort of a column is descending and the next is
        ' ascending. Shown sorts column 9 descending, so the first click on that column sorts it
        ' ascending.
        If blnSort(intIndex) Then
            ' クリックされた列の ListViewItemSorter に
            ' Ascending オブジェクトを設定する
            lsv履歴.ListViewItemSorter = _
                New ListViewItemComparer.Ascending(intIndex)

        Else
            ' クリックされた列の ListViewItemSorter に
            ' Descending オブジェクトを設定する
            lsv履歴.ListViewItemSorter = _
                New ListViewItemComparer.Descending(intIndex)
        End If

        blnSort(intIndex) = Not blnSort(intIndex)

    End Sub

#End Region

#End Region

#Region "Function"

    '********************************************************************
    '*  機能      : 受信履歴(HtRecv.txt)未送信データー有無チェック
    '*  戻り値    : True - 受信履歴 送信NG あり（本部未送信)
    '*              False - 受信履歴　すべて送信済み
    '*  備考      :
    '********************************************************************
    Public Function fncCheck履歴() As Boolean
        Dim listViewItem As ListViewItem

        For Each listViewItem In lsv履歴.Items
            ' SubItems counts the item text too, so a row from DisplayFileInfo has 11 entries and
            ' counts as unsent. The first such row returns True; an empty list returns False.
            If listViewItem.SubItems.Count < 12 Then
                Return True
            End If

        Next

        Return False
    End Function

#End Region

#Region "データ格納処理"

    ''' <summary>
    ''' Builds the print table only when the variable passed in is Nothing, so repeated calls never
    ''' add duplicate columns. The DefaultView sort set at the end orders rows by category, store,
    ''' general field, supplier, date and time.
    ''' </summary>
    Private Sub SetPrintColumns(ByRef dtbRcvData As DataTable)

        Dim dclBase As DataColumnCollection
        If dtbRcvData IsNot Nothing Then Exit Sub

        ' Because the parameter is ByRef, the new table replaces the caller's variable. When
        ' gdtbHTdat is passed, gdtbHTdat.Columns below reaches this new table.
        dtbRcvData = New DataTable()
        dclBase = gdtbHTdat.Columns

        dclBase.Add("KUBN", GetType(String))
        dclBase.Add("TENPO", GetType(String))
        dclBase.Add("HT_NUM", GetType(String))
        dclBase.Add("HANYOU", GetType(String))
        ' JAN, KOSU, SIIRE, CYOUAI, GENKA, BAIKA and BUMON_FLG are typed columns. fncSetPrintData
        ' assigns text to them, and any text that does not convert raises into its Catch.
        dclBase.Add("JAN", GetType(Long))
        dclBase.Add("KOSU", GetType(Decimal))
        dclBase.Add("YYMMDD", GetType(String))
        dclBase.Add("HHMMSS", GetType(String))
        dclBase.Add("TANTO", GetType(String))
        dclBase.Add("SIIRE", GetType(Integer))
        dclBase.Add("CYOUAI", GetType(Integer))
        dclBase.Add("GENKA", GetType(Decimal))
        dclBase.Add("BAIKA", GetType(Decimal))
        dclBase.Add("BUMON_FLG", GetType(Integer))
        dclBase.Add("JAN_NM", GetType(String))
        dclBase.Add("TENPO_NM", GetType(String))
        dclBase.Add("SIIRE_NM", GetType(String))
        '20120409 品番対応 -Start-
        dclBase.Add("HINBAN", GetType(String))
        dclBase.Add("COLOR", GetType(String))
        dclBase.Add("SSIZE", GetType(String))
        '20120409 品番対応 -End-
        gdtbHTdat.DefaultView.Sort = "KUBN, TENPO, HANYOU, SIIRE, YYMMDD, HHMMSS"

    End Sub

    ''' <summary>
    ''' Parses one Ht backup file into gdtbHTdat, one row per fixed-width record, resolving item,
    ''' store and supplier names. Returns the number of rows added, or -1 when a record fails. Rows
    ''' added before the failure stay in the table.
    ''' </summary>
    Private Function fncSetPrintData(ByVal strFileName As String) As Integer
        Dim intRet As Integer
        Dim strErrMsg As String = ""
        Dim dtrWork As DataRow
        Dim strFields As String()
        Dim strKubun As String = ""
        Dim strTenpo As String = ""
        Dim strSiire As String = ""
        Dim strTenpoNM As String = ""
        Dim strSiireNM As String = ""
        Dim intWidth() As Integer
        Dim strHinban As String = ""
        Dim strColor As String = ""
        Dim strSsize As String = ""

        '=== データ行数 ======================
        intRet = 0

        strTenpo = ""
        strSiire = ""
        strTenpoNM = ""
        strSiireNM = ""
        ' The table and the price flag are reset so that they describe only this file.
        gdtbHTdat.Clear()
        gblnUsePriceIn = False

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(strFileName)
            ' Records are split by width, not by delimiter. TrimWhiteSpace is off so padded fields
            ' keep their length for the Substring offsets below.
            MyReader.TextFieldType = FileIO.FieldType.FixedWidth
            MyReader.TrimWhiteSpace = False

            '=== データ部の項目幅設定 ===
            With MyReader
                ' Widths come from gudtMyIni in the same order fncReadHandyIni sums them; the
                ' records must be exactly that layout.
                ReDim intWidth(13)
                intWidth(0) = CInt(gudtMyIni.Xml桁数_区分)
                intWidth(1) = CInt(gudtMyIni.Xml桁数_店番)
                intWidth(2) = CInt(gudtMyIni.Xml桁数_号機)
                intWidth(3) = CInt(gudtMyIni.Xml桁数_汎用)
                intWidth(4) = CInt(gudtMyIni.Xml桁数_JAN)
                intWidth(5) = CInt(gudtMyIni.Xml桁数_数量)
                intWidth(6) = CInt(gudtMyIni.Xml桁数_日付)
                intWidth(7) = CInt(gudtMyIni.Xml桁数_時刻)
                intWidth(8) = CInt(gudtMyIni.Xml桁数_担当)
                intWidth(9) = CInt(gudtMyIni.Xml桁数_仕入先)
                intWidth(10) = CInt(gudtMyIni.Xml桁数_帳合先)
                intWidth(11) = CInt(gudtMyIni.Xml桁数_原価)
                intWidth(12) = CInt(gudtMyIni.Xml桁数_売価)
                intWidth(13) = CInt(gudtMyIni.Xml桁数_部門FLG)
                .SetFieldWidths(intWidth)
            End With

            '--- テキストファイルデータの読込み ---
            While Not MyReader.EndOfData
                Try
                    strFields = MyReader.ReadFields     '“固定長部分” 読込み
                    dtrWork = gdtbHTdat.NewRow          'データセットの新しい行を作成

                    strKubun = strFields(0)
                    dtrWork("KUBN") = strKubun
                    dtrWork("TENPO") = strFields(1)
                    dtrWork("HT_NUM") = strFields(2)
                    ' Category 20 turns the general field into a date display, e.g. "0000123456"
                    ' gives "12/34/56", and needs at least 10 characters. Categories 40 and 41
                    ' show "1111122222" as "11111→22222". Any other category goes through CInt, so
                    ' "000042" becomes 42 and non-numeric text raises.
                    If strKubun = "20" Then
                        '=== 年月日の表示をする ===
                        dtrWork("HANYOU") = strFields(3).Substring(4, 2) & _
                            "/" & strFields(3).Substring(6, 2) & _
                            "/" & strFields(3).Substring(8, 2)

                    ElseIf strKubun = "40" Or strKubun = "41" Then
                        '=== 部門変更 カタログNOの移行表示 ===2015.4.23 MATE仕様変更用
                        dtrWork("HANYOU") = strFields(3).Substring(0, 5) & _
                            "→" & strFields(3).Substring(5, 5)
                    Else
                        '=== その他の汎用項目 ==
                        dtrWork("HANYOU") = CInt(strFields(3))
                    End If
                    ' Text goes into typed columns here. For example, a JAN field that is not a
                    ' whole number raises and ends the read through the Catch.
                    dtrWork("JAN") = strFields(4)
                    dtrWork("KOSU") = strFields(5)
                    dtrWork("YYMMDD") = strFields(6)
                    dtrWork("HHMMSS") = strFields(7)
                    dtrWork("TANTO") = strFields(8)
                    dtrWork("SIIRE") = strFields(9)
                    dtrWork("CYOUAI") = strFields(10)
                    dtrWork("GENKA") = strFields(11)
                    dtrWork("BAIKA") = strFields(12)
                    dtrWork("BUMON_FLG") = strFields(13)

                    ' MATE mode 2 also returns part number, colour and size through the ByRef
                    ' arguments. They are reset first so a failed lookup leaves them empty rather
                    ' than showing the previous row's values.
                    If gintIniMATE = 2 Then
                        strHinban = ""
                        strColor = ""
                        strSsize = ""
                        dtrWork("JAN_NM") = GetMATE2Info(strFields, strHinban, strColor, strSsize)
                        dtrWork("HINBAN") = strHinban
                        dtrWork("COLOR") = strColor
                        dtrWork("SSIZE") = strSsize
                    Else
                        dtrWork("JAN_NM") = GetSyohnBumonName(strFields)
                    End If


                    '--- 店名称取得 START ---
                    If strTenpo <> strFields(1) Then
                        ' The store name is looked up only when the store differs from the
                        ' previous row; otherwise strTenpoNM is reused. The first row always looks
                        ' it up because strTenpo starts empty.
                        With gobjTENPO
                            .mintKAISYA = gintIni会社
                            .mintCD = CInt(strFields(1))

                            If (.fncTENPO_Check) Then
                                strTenpoNM = gobjTENPO.mstrTENPO_Name
                            Else
                                strTenpoNM = "店舗 未登録"
                            End If
                        End With
                    End If
                    dtrWork("TENPO_NM") = strTenpoNM
                    '--- 店名称取得 END ---

                    '--- 仕入先名称取得 START ---
                    If strKubun = "21" Or strKubun = "22" Or strKubun = "50" Then
                        ' 仕入先以外の行で名称を消した後は 同じ仕入先でも読み直す
                        If strSiire <> strFields(9) Or strSiireNM = "" Then
                            ' Only categories 21, 22 and 50 carry a supplier name. Consecutive
                            ' rows with the same supplier reuse the name already found.
                            With gobjSIIRE
                                .mintKAISYA = gintIni会社
                                .mintCD = CInt(strFields(9))

                                If (.fncSIIRE_Check) Then
                                    strSiireNM = gobjSIIRE.mstrSIIRE_Name
                                Else
                                    strSiireNM = "仕入先 未登録"
                                End If
                            End With

                        End If
                    Else
                        ' Other categories show no supplier name. Clearing it forces the next
                        ' supplier row to look the name up again.
                        strSiireNM = ""
                    End If
                    dtrWork("SIIRE_NM") = strSiireNM
                    '--- 仕入先名称取得 END ---

                    strTenpo = strFields(1)
                    ' The current store and supplier are remembered so the next row can skip
                    ' repeated lookups.
                    strSiire = strFields(9)

                    '/// 原価・売価 を使用かを判断
                    If Not gblnUsePriceIn Then
                        ' Once any row has a positive cost or selling price, the flag stays True
                        ' for the rest of the file.
                        If (0 < CDec(strFields(11))) Or _
                            (0 < CInt(strFields(12))) Then
                            gblnUsePriceIn = True
                        End If
                    End If
                    gdtbHTdat.Rows.Add(dtrWork)

                    intRet = intRet + 1

                Catch ex As Exception    'ファイルにデータ不正時
                    ' Any exception, whether a bad width, a failed conversion or a failed lookup,
                    ' sets -1, is logged and shown, and stops reading. btn09 still previews the
                    ' rows added before it.
                    intRet = -1
                    strErrMsg = "データ取込みでエラーが発生しました。" & vbCrLf & "      処理を中止します"

                    gobjCommDB.psbログ出力ERR(gstrPGMID, strErrMsg, Nothing)
                    MessageBox.Show(strErrMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    Exit While
                End Try

            End While

        End Using

        ' Returns the row count, or -1 when reading stopped on an error.
        Return intRet

    End Function
    ''' <summary>
    ''' Field 13 (the department flag) decides the master. "1" looks up a department with the JAN
    ''' field as its code; anything else looks up a product by store and JAN code. The 未登録 text is
    ''' returned when the lookup fails, and the JAN field must fit Integer for department rows.
    ''' </summary>
    Private Function GetSyohnBumonName(ByVal strRowData() As String) As String

        Dim returnValue As String = ""

        If strRowData(13) = "1" Then                        '==== strRowData 部門なら ====
            returnValue = "部門 未登録"
            gobjBUMON.mintKaisya = gintIni会社
            gobjBUMON.mintCd = CInt(strRowData(4))
            If (gobjBUMON.fncBumon_Check()) Then
                returnValue = gobjBUMON.mstrBumon_Name
            End If
        Else
            returnValue = "商品 未登録"                     '==== 商品マスタから名称取得 ====
            With gobjSYOHN                                  '=== 商品マスタの会社 ===
                .mintKaisya = gintIni会社                 '=== 商品マスタの会社 ===
                .mintTenpo = CInt(strRowData(1))           '=== 商品マスタの店舗 ===
                .mlngCd = CLng(strRowData(4))               '=== 商品マスタのコード ===
            End With
            If gobjSYOHN.fncSyohn_Check_NoDelete() Then       '=== DB(店舗)から読込 ===
                returnValue = gobjSYOHN.mstrSyohn_Name                           '=== モジュール変数に読込 ===
            End If
        End If

        Return returnValue

    End Function

    '2015.4.23 MATE仕様変更用 START
    Private Function GetMATE2Info(ByVal strRowData() As String, _
                                      ByRef strHINBAN As String, _
                                      ByRef strCOLOR As String, _
                                      ByRef strSIZE As String) As String

        ' Looks up entry 0 of gobjSYOHN by company, store and JAN code and returns its name. It
        ' also sets part number, colour and size, but only for a product found with a zero delete
        ' date; otherwise the result is empty and the ByRef outputs keep the values the caller
        ' passed.
        Dim returnValue As String = ""
        Dim blnRet As Boolean

        ' Cleared first so that data from the previous row's lookup cannot be returned when this
        ' lookup fails.
        gobjSYOHN.sub商品_Clear_All()
        With gobjSYOHN
            .mudtSYOHN(0).mintKAISYA = gintIni会社
            .mudtSYOHN(0).mintTENPO = CInt(strRowData(1))
            .mudtSYOHN(0).mlngCD = CLng(strRowData(4))
            blnRet = gobjSYOHN.fnc商品_get()

            If blnRet AndAlso gobjSYOHN.mudtSYOHN(0).mintDELDATE = 0 Then
                returnValue = gobjSYOHN.mudtSYOHN(0).mstrNM
                strHINBAN = gobjSYOHN.mudtSYOHN(0).mstrHINBAN
                '2015.9.11 カラーマスタ有無対応 START
                If gblnColorNameType Then
                    ' With the name-type flag on, colour text comes straight from the product;
                    ' otherwise the product's colour number is looked up in gdtbCOLOR. Size
                    ' follows the same rule with gdtbSIZE.
                    strCOLOR = gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                Else
                    strCOLOR = fncGetNM_MyTable(gdtbCOLOR, gobjSYOHN.mudtSYOHN(0).mintCOLONO)
                End If
                '2015.9.11 カラーマスタ有無対応 E N D

                If gblnSizeNameType Then
                    strSIZE = gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                Else
                    strSIZE = fncGetNM_MyTable(gdtbSIZE, gobjSYOHN.mudtSYOHN(0).mintSIZENO)
                End If

            End If

        End With

        Return returnValue

    End Function
    '2015.4.23 MATE仕様変更用 E N D

    Private Function fncGetUseCYOUAI() As Integer
        ' Reads MT0302_仕入入力.xml and returns the second comma-separated item of Xml帳合先 as an
        ' integer. It returns -1 when the file is missing and -2 for any other failure.
        Dim xmlMyXmlData As XmlData
        Dim objEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")
        Dim objXmlSer As XmlSerializer
        Dim strXmlPath As String
        Dim strSplitData() As String
        Dim intUseCYOUAI As Integer

        strXmlPath = Application.StartupPath & "\INI\" & "MT0302_仕入入力.xml"

        objXmlSer = New XmlSerializer(GetType(XmlData))

        intUseCYOUAI = 0
        Try
            ' The Using block closes the reader before the value is parsed, even when
            ' deserialization throws.
            Using objReader As New StreamReader(strXmlPath, objEncoding)
                '=== 設定ファイル読込 ===
                xmlMyXmlData = CType(objXmlSer.Deserialize(objReader), XmlData)
            End Using
            ' For example, a value "x,1" gives 1. A value with no comma has no second item, which
            ' raises and returns -2; so does a non-numeric second item.
            strSplitData = Split(xmlMyXmlData.Xml帳合先, ",")
            intUseCYOUAI = CInt(strSplitData(1))

        Catch ex As System.IO.FileNotFoundException
            ' Only a missing file gives -1. Every other exception, including a missing folder,
            ' falls through to -2.
            Return -1     '=== XMLファイルなし ===

        Catch ex As Exception
            Return -2     '=== XMLファイル 読込Error ===

        End Try

        Return intUseCYOUAI

    End Function


#End Region

End Class
