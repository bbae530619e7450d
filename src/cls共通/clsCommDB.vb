Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports Npgsql

Namespace cls共通

    '******************************************************************************
    '*　処理概要   :　共通クラス　初期設定(INI\初期設定.xml)とデータベース接続
    '*　備考       :
    '******************************************************************************
    Public Class clsCommDB

        '=== 初期設定ファイル 構造体 ====
        Public Structure XmlIni
            ''' <summary>
            ''' Every field is read from the XML as a string, including the numeric ones. modMain
            ''' converts them with CInt or CLng, so a non-numeric value there fails at startup.
            ''' </summary>
            Dim XmlName As String                   '==== 会社名称 ====
            Dim Xml会社 As String                   '==== 会社番号 ====
            Dim Xml店舗 As String                   '==== 部署番号 ====
            Dim Xml端末 As String                   '==== 端末番号 ====
            Dim Xml担当者 As String                 '==== 担当者 ====
            Dim Xml担当Level As String              '==== 担当者レベル ====
            Dim XmlCSV_WRITE_PATHLast As String     '==== CSV出力先 ====
            Dim XmlSuperPassWord As String          '==== 設定パスワード ====
            Dim XmlMATE As String                   '==== MATE仕様 ====
            ''' <summary>
            ''' Only the exact value "1" enables this. fncStartMain compares against "1" and nothing
            ''' else.
            ''' </summary>
            Dim XmlColorNameType As String          '==== 1:カラー名称は商品マスタ ====
            Dim XmlSizeNameType As String           '==== 1:サイズ名称は商品マスタ ====
            Dim XmlDBHost As String                 '==== DBサーバー ====
            Dim XmlDBName As String                 '==== データベース名 ====
            Dim XmlDBUser As String                 '==== DBユーザー ====
            Dim XmlDBPassWord As String             '==== DBパスワード ====
        End Structure

        ''' <summary>
        ''' Filled by New and written back by psb共通終了, so changes made to this structure while the
        ''' program runs are saved to the same file.
        ''' </summary>
        Public Xml初期設定 As XmlIni                '==== 初期設定データ ====
        ''' <summary>
        ''' Created unopened. fncInitDB sets its connection string and opens it, and the master
        ''' classes and frmToDB all share this one connection.
        ''' </summary>
        Public mcnnMate As New NpgsqlConnection     '==== DB接続 ====

        Private mstrIniPath As String
        ''' <summary>
        ''' Shift_JIS is used both to read and write the settings file and to append Error.log.
        ''' </summary>
        Private mobjEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")

        '******************************************************************************
        '*　処理概要   :　初期設定ファイルの読込
        '*　備考       :　ファイルなし、読込Errorは例外
        '******************************************************************************
        Public Sub New(ByVal strIniPath As String)

            ' The path is kept so that psb共通終了 overwrites the same file that was read.
            mstrIniPath = strIniPath
            Using objReader As New StreamReader(strIniPath, mobjEncoding)
                ' A missing file or malformed XML throws out of the constructor. fncStartMain
                ' catches this and reports it.
                Xml初期設定 = CType(New XmlSerializer(GetType(XmlIni)).Deserialize(objReader), XmlIni)
            End Using

        End Sub

        '******************************************************************************
        '*　処理概要   :　終了処理　初期設定ファイルの書込
        '*　備考       :
        '******************************************************************************
        Public Sub psb共通終了()

            ' Append is False, so the whole file is replaced with the current Xml初期設定.
            Using objWriter As New StreamWriter(mstrIniPath, False, mobjEncoding)
                Call New XmlSerializer(GetType(XmlIni)).Serialize(objWriter, Xml初期設定)
            End Using

        End Sub

        '******************************************************************************
        '*　処理概要   :　エラーログ(Error.log)の出力
        '*　備考       :　objEx は Nothing 可
        '******************************************************************************
        Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strMsg As String, ByVal objEx As Exception)

            ' Builds the line as time, program ID and message, separated by commas. CRLF in the
            ' message becomes a space so each entry stays on one line.
            Dim strLine As String = Format(Now, "yyyy/MM/dd HH:mm:ss") & "," & strPGMID & "," & strMsg.Replace(vbCrLf, " ")

            ' The exception message is added as a fourth field only when an exception is passed.
            If objEx IsNot Nothing Then
                strLine = strLine & "," & objEx.Message.Replace(vbCrLf, " ")
            End If
            ' Appends to Error.log in the folder held in gstrAPL_PATH, which fncStartMain sets.
            My.Computer.FileSystem.WriteAllText(gstrAPL_PATH & "\Error.log", _
                strLine & vbCrLf, True, mobjEncoding)

        End Sub

    End Class

End Namespace
