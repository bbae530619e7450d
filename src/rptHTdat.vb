'******************************************************************************
'*　処理概要   :　受信データ(ハンディー)一覧　gdtbHTdat の並び順に 1 行ずつ、部署・仕入先・商品(部門)の名称付き
'*　備考       :　原価・売価は gblnUsePriceIn の時、帳合先は gintUseCYOUAI = 1 の時のみ印字
'******************************************************************************
Public Class rptHTdat
    Inherits DataDynamics.ActiveReports.ActiveReport

    Public Sub New()
        ' The plain list passes False, so only rptHT2dat adds the three extra columns.
        Me.New(False)
    End Sub

    '=== blnMATE2: 品番・カラー・サイズも印字 (rptHT2dat) ===
    Protected Sub New(ByVal blnMATE2 As Boolean)

        Title = "ハンディー受信データ一覧"
        ' Columns print in the order they are added. The third argument is the width in half-width
        ' characters, and the second is the source column.
        AddField("区分", "KUBN", 4)
        AddField("部署", "TENPO", 5)
        AddField("部署名", "TENPO_NM", 16)
        AddField("号機", "HT_NUM", 4)
        AddField("汎用", "HANYOU", 11)
        AddField("JAN/部門", "JAN", 13)
        AddField("名称", "JAN_NM", 24)
        If blnMATE2 Then
            AddField("品番", "HINBAN", 12)
            AddField("カラー", "COLOR", 10)
            AddField("サイズ", "SSIZE", 8)
        End If
        AddField("数量", "KOSU", 6)
        AddField("日付", "YYMMDD", 6)
        AddField("時刻", "HHMMSS", 6)
        AddField("担当", "TANTO", 4)
        AddField("仕入先", "SIIRE", 6)
        AddField("仕入先名", "SIIRE_NM", 16)
        ' The optional columns are fixed once, when the report is built, from the settings at that
        ' moment.
        If gintUseCYOUAI = 1 Then
            AddField("帳合先", "CYOUAI", 6)
        End If
        If gblnUsePriceIn Then
            AddField("原価", "GENKA", 8)
            AddField("売価", "BAIKA", 8)
        End If

    End Sub

End Class
