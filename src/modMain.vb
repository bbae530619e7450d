Imports System.IO
Imports System.Text
Imports Npgsql

'******************************************************************************
'*　処理概要   :　ハンディー受信処理 (MT0601) の共通変数と共通処理
'*　備考       :
'******************************************************************************
Public Module modMain

    '=== プログラム情報 ====
    Public gstrAPL_PATH As String = ""              '==== 実行フォルダ ====
    ''' <summary>
    ''' Set to "MT0601" by fncStartMain and written into each Error.log line.
    ''' </summary>
    Public gstrPGMID As String = ""                 '==== プログラムID ====
    Public gstrVER As String = ""                   '==== バージョン ====
    Public gstrName As String = ""                  '==== 会社名称 ====

    '=== 初期設定(初期設定.xml) ====
    Public gintIni会社 As Integer
    Public gintIni店舗 As Integer
    Public gintIni端末 As Integer
    Public glngIni担当者 As Long
    Public gintIni担当Level As Integer
    Public gstrIniCSV_WRITE_PATHLast As String = ""
    Public gintIniSuperPassWord As Integer
    Public gintIniMATE As Integer
    Public gblnColorNameType As Boolean             '==== True:カラー名称は商品マスタ ====
    Public gblnSizeNameType As Boolean              '==== True:サイズ名称は商品マスタ ====

    '=== 受信処理 ====
    Public gintDataKeta As Integer                  '==== データ桁数 ====
    ''' <summary>
    ''' When True, frmToDB leaves out lines of the wrong length and sends the rest with result △.
    ''' When False, any such line cancels the send.
    ''' </summary>
    Public gblnErrOK As Boolean                     '==== エラーデータ取込可 ====
    Public gblnFlgCancel As Boolean                 '==== 中止要求 ====
    Public gblnUsePriceIn As Boolean                '==== 原価・売価 使用 ====
    Public gintUseCYOUAI As Integer                 '==== 帳合先 使用 ====
    Public gstrRcvUriFile As String = ""            '==== 表示する売上データファイル ====

    '=== データテーブル ====
    Public gdtbHTdat As DataTable                   '==== 受信データ 表示用 ====
    ''' <summary>
    ''' Looked up with fncGetNM_MyTable, which needs the CD and NM columns that subMF_Index_Get_その他名
    ''' loads.
    ''' </summary>
    Public gdtbCOLOR As DataTable                   '==== カラーマスタ ====
    Public gdtbSIZE As DataTable                    '==== サイズマスタ ====
    Public gdtb季節 As DataTable                    '==== 季節マスタ ====

    '=== ボタンの色 ====
    Public gcolBフリー As Color = Color.LightYellow
    Public gcolFフリー As Color = Color.Black
    Public gcolB変更 As Color = Color.LightGreen
    Public gcolF変更 As Color = Color.Black
    Public gcolB印字 As Color = Color.LightSkyBlue
    Public gcolF印字 As Color = Color.Black

    '=== 共通オブジェクト ====
    Public gobjCommDB As cls共通.clsCommDB          '==== 初期設定・DB接続 ====
    ''' <summary>
    ''' Nothing until fncInitDB has opened the connection successfully.
    ''' </summary>
    Public gobjTENPO As cls共通.clsTENPO            '==== 店舗マスタ ====
    Public gobjSIIRE As cls共通.clsSIIRE            '==== 仕入先マスタ ====
    Public gobjBUMON As cls共通.clsBUMON            '==== 部門マスタ ====
    Public gobjSYOHN As cls共通.clsSYOHN            '==== 商品マスタ ====

    '******************************************************************************
    '*　処理概要   :　起動時の共通処理　初期設定の読込
    '*　戻り値     :　True - 正常 / False - 初期設定ファイルなし、又は 読込Error
    '******************************************************************************
    Public Function fncStartMain() As Boolean

        ' The application folder. Every file path in the program is built from it.
        gstrAPL_PATH = My.Application.Info.DirectoryPath
        gstrPGMID = "MT0601"

        Try
            ' A missing file, bad XML, or any non-numeric value given to the CInt or CLng calls
            ' below ends in the Catch. The function then shows a message and returns False.
            gobjCommDB = New cls共通.clsCommDB(gstrAPL_PATH & "\INI\初期設定.xml")
            With gobjCommDB.Xml初期設定
                gstrName = .XmlName
                gintIni会社 = CInt(.Xml会社)
                gintIni店舗 = CInt(.Xml店舗)
                gintIni端末 = CInt(.Xml端末)
                glngIni担当者 = CLng(.Xml担当者)
                gintIni担当Level = CInt(.Xml担当Level)
                gstrIniCSV_WRITE_PATHLast = .XmlCSV_WRITE_PATHLast
                gintIniSuperPassWord = CInt(.XmlSuperPassWord)
                gintIniMATE = CInt(.XmlMATE)
                ' The flag is True only for the exact string "1". An empty string or any other
                ' value gives False.
                gblnColorNameType = (.XmlColorNameType = "1")
                gblnSizeNameType = (.XmlSizeNameType = "1")
            End With
        Catch ex As Exception
            MessageBox.Show("初期設定ファイル 初期設定.xmlが無いか、又は 設定内容が不正です。" & vbCrLf & ex.Message, "確認", _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try

        Return True

    End Function

    '******************************************************************************
    '*　処理概要   :　データベース接続　マスタオブジェクトの作成
    '*　戻り値     :　"" - 正常 / エラーメッセージ
    '******************************************************************************
    Public Function fncInitDB() As String

        ' The connection string is built from the settings file. It must be assigned before Open
        ' is called.
        Dim objBuilder As New NpgsqlConnectionStringBuilder

        With gobjCommDB.Xml初期設定
            objBuilder.Host = .XmlDBHost
            objBuilder.Database = .XmlDBName
            objBuilder.Username = .XmlDBUser
            objBuilder.Password = .XmlDBPassWord
        End With

        Try
            ' If Open fails, the error is logged and returned as message text, and the master
            ' objects below are not created. Callers must check for "" before using them.
            gobjCommDB.mcnnMate.ConnectionString = objBuilder.ConnectionString
            gobjCommDB.mcnnMate.Open()
        Catch ex As Exception
            gobjCommDB.psbログ出力ERR(gstrPGMID, "DB接続エラー", ex)
            Return "データベース(" & objBuilder.Host & " " & objBuilder.Database & ")に接続できません。" & vbCrLf & ex.Message
        End Try

        '=== マスタ ===
        gobjTENPO = New cls共通.clsTENPO(gobjCommDB.mcnnMate)
        ' All four master objects share the one connection that was just opened.
        gobjSIIRE = New cls共通.clsSIIRE(gobjCommDB.mcnnMate)
        gobjBUMON = New cls共通.clsBUMON(gobjCommDB.mcnnMate)
        gobjSYOHN = New cls共通.clsSYOHN(gobjCommDB.mcnnMate)

        Return ""

    End Function

    '******************************************************************************
    '*　処理概要   :　その他名マスタ(8:カラー 6:サイズ 3:季節 など)の コード・名称 を読込
    '*　備考       :　dtbTable が Nothing の時は作成する
    '******************************************************************************
    Public Sub subMF_Index_Get_その他名(ByRef dtbTable As DataTable, ByVal intIndex As Integer, ByVal objTran As NpgsqlTransaction)

        ' dtbTable is ByRef, so a table created here reaches the caller's variable.
        If dtbTable Is Nothing Then
            dtbTable = New DataTable
        End If
        ' Clear removes the rows but keeps the columns. Fill then adds fresh rows, ordered by CD,
        ' and creates the CD and NM columns if they are missing.
        dtbTable.Clear()

        ' When objTran is given, the query runs inside the caller's transaction. Nothing runs it
        ' without one.
        Using objCmd As New NpgsqlCommand("SELECT CD, NM FROM SONOTA WHERE KAISYA = @KAISYA AND IDX = @IDX ORDER BY CD", _
                                          gobjCommDB.mcnnMate, objTran)
            objCmd.Parameters.AddWithValue("KAISYA", gintIni会社)
            objCmd.Parameters.AddWithValue("IDX", intIndex)
            Using objAdapter As New NpgsqlDataAdapter(objCmd)
                objAdapter.Fill(dtbTable)
            End Using
        End Using

    End Sub

    '******************************************************************************
    '*　処理概要   :　subMF_Index_Get_その他名 で読込んだ表から コードの名称を取得
    '*　戻り値     :　名称 / コードなしは ""
    '******************************************************************************
    Public Function fncGetNM_MyTable(ByVal dtbTable As DataTable, ByVal intCode As Integer) As String

        ' Builds a filter such as "CD = 5" and returns NM from the first match, or "" when no row
        ' matches.
        For Each dtrRow As DataRow In dtbTable.Select("CD = " & intCode.ToString)
            Return CStr(dtrRow("NM"))
        Next
        Return ""

    End Function

    '******************************************************************************
    '*　処理概要   :　受信データ 1 件の 14 項目の桁数 (Handy_B.xml: frmMT0601.gudtMyIni)
    '******************************************************************************
    Public Function fncFieldWidths() As Integer()

        ' The 14 widths are in the same order as parameters F0 to F13 in frmToDB. A non-numeric
        ' setting throws InvalidCastException, which frmToDB's Try catches, rolling back the send.
        With frmMT0601.gudtMyIni
            Return New Integer() {CInt(.Xml桁数_区分), CInt(.Xml桁数_店番), CInt(.Xml桁数_号機), CInt(.Xml桁数_汎用), _
                CInt(.Xml桁数_JAN), CInt(.Xml桁数_数量), CInt(.Xml桁数_日付), CInt(.Xml桁数_時刻), CInt(.Xml桁数_担当), _
                CInt(.Xml桁数_仕入先), CInt(.Xml桁数_帳合先), CInt(.Xml桁数_原価), CInt(.Xml桁数_売価), CInt(.Xml桁数_部門FLG)}
        End With

    End Function

    '******************************************************************************
    '*　処理概要   :　作業フォルダの作成　受信履歴(HtRecv.txt)に本部送信結果を追加
    '*　備考       :　送信日時が空の時はフォルダの作成のみ
    '******************************************************************************
    Public Sub subReMake履歴(ByVal str送信日時 As String, ByVal str送信結果 As String)

        Dim strHandy As String = gstrAPL_PATH & "\Handy"
        Dim strFileName As String = strHandy & "\HtRecv.txt"
        Dim strText As New StringBuilder

        ' Runs on every call. It creates Handy and Handy\Data_Bak if needed and does nothing if
        ' they already exist.
        My.Computer.FileSystem.CreateDirectory(strHandy & "\Data_Bak")

        ' With an empty send time only the folder is created. Without the history file there is
        ' nothing to update.
        If str送信日時 = "" OrElse Not My.Computer.FileSystem.FileExists(strFileName) Then
            Return
        End If

        '=== 未送信(11項目)の行に 本部送信, 送信結果 を追加 ===
        For Each strLine As String In File.ReadAllLines(strFileName, Encoding.Default)
            ' A line with exactly 11 comma-separated fields counts as unsent. Appending the two
            ' fields gives it 13, so a later send will not change it again.
            If strLine.Split(","c).Length = 11 Then
                strLine = strLine & "," & str送信日時 & "," & str送信結果
            End If
            strText.Append(strLine & vbCrLf)
        Next
        ' Rewrites the whole file, with every line ending in CRLF.
        My.Computer.FileSystem.WriteAllText(strFileName, strText.ToString, False, Encoding.Default)

    End Sub

    '******************************************************************************
    '*　処理概要   :　受信ログ(Handy\Handy.Log)の出力
    '*　備考       :
    '******************************************************************************
    Public Sub subPutLog(ByVal strText As String)

        ' Appends a timestamped line. The Handy folder must already exist, which subReMake履歴
        ' ensures.
        My.Computer.FileSystem.WriteAllText(gstrAPL_PATH & "\Handy\Handy.Log", _
            Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & strText & vbCrLf, True, Encoding.Default)

    End Sub

    '******************************************************************************
    '*　処理概要   :　指定文字の削除
    '*　備考       :　strChars が Nothing の時は 日時("yy/MM/dd HH:mm:ss")の区切り文字
    '******************************************************************************
    Public Function fncAnyTrim(ByVal strText As String, ByVal strChars As String) As String

        ' By default this removes "/", " " and ":", so text in the form "yy/MM/dd HH:mm:ss"
        ' becomes "yyMMddHHmmss".
        If strChars Is Nothing Then
            strChars = "/ :"
        End If
        For Each chrOne As Char In strChars
            ' Every occurrence of each character is removed. An empty strChars returns the text
            ' unchanged.
            strText = strText.Replace(chrOne, "")
        Next

        Return strText

    End Function

End Module
