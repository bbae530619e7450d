Imports Microsoft.VisualBasic.FileIO

'******************************************************************************
'*　処理概要   :　売上データ一覧　U<受信日時>.dat を Handy_B.xml の桁数で読む
'*　備考       :　桁数に合わない行は そのまま区分の欄に印字
'******************************************************************************
Public Class rptURIdat
    Inherits DataDynamics.ActiveReports.ActiveReport

    Public Sub New(ByVal strFileName As String)

        ' All columns are strings, so fixed-width text stays exactly as read, leading zeros
        ' included.
        Dim dtbUri As New DataTable

        For Each strName As String In {"KUBN", "TENPO", "HT_NUM", "HANYOU", "JAN", "KOSU", "YYMMDD", _
                                       "HHMMSS", "TANTO", "SIIRE", "CYOUAI", "GENKA", "BAIKA", "BUMON_FLG"}
            dtbUri.Columns.Add(strName, GetType(String))
        Next

        Using MyReader As New TextFieldParser(strFileName)
            MyReader.TextFieldType = FieldType.FixedWidth
            ' ReadFields fills the columns by position, so the widths from fncFieldWidths must
            ' follow the fourteen names above, in order.
            MyReader.SetFieldWidths(fncFieldWidths())
            While Not MyReader.EndOfData
                Try
                    dtbUri.Rows.Add(MyReader.ReadFields())
                Catch ex As MalformedLineException
                    ' A line that does not fit the widths becomes a single value in KUBN, and the
                    ' other columns stay empty.
                    dtbUri.Rows.Add(MyReader.ErrorLine)
                End Try
            End While
        End Using

        Title = "売上データ一覧"
        ' Only nine of the fourteen columns read are printed.
        AddField("区分", "KUBN", 4)
        AddField("部署", "TENPO", 5)
        AddField("号機", "HT_NUM", 4)
        AddField("JAN", "JAN", 13)
        AddField("数量", "KOSU", 6)
        AddField("日付", "YYMMDD", 6)
        AddField("時刻", "HHMMSS", 6)
        AddField("担当", "TANTO", 4)
        AddField("売価", "BAIKA", 8)
        DataSource = dtbUri

    End Sub

End Class
