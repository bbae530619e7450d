Namespace cntHaedPanel

    '******************************************************************************
    '*　処理概要   :　フォームのヘッダエリア (1020×100)
    '*　備考       :　0 タイトル, 1 会社名称, 2 バージョン, 3～8 部署番号・端末番号・担当者
    '******************************************************************************
    Public Class cntHeadPanel
        Inherits System.Windows.Forms.UserControl

        ''' <summary>
        ''' The text for the nine labels, indexed as in the header. Assigning here changes nothing
        ''' on screen until mcntHP_Disp copies it to the labels.
        ''' </summary>
        Public mcntHP_NAME(8) As String                 '==== 表示する文字 ====
        Private mlblName(8) As Label

        Public Sub New()

            ' Paired coordinates: label i is placed at (intX(i), intY(i)). Index 0 sits at the top
            ' left, index 2 at the top right, and indexes 1 and 3 to 8 along y = 64.
            Dim intX() As Integer = {12, 16, 880, 560, 640, 700, 780, 840, 910}
            Dim intY() As Integer = {12, 64, 16, 64, 64, 64, 64, 64, 64}
            Dim intPos As Integer

            Me.Size = New Size(1020, 100)
            Me.BackColor = Color.FromArgb(192, 192, 255)
            For intPos = 0 To 8
                mlblName(intPos) = New Label
                mlblName(intPos).AutoSize = True
                mlblName(intPos).Location = New Point(intX(intPos), intY(intPos))
                mlblName(intPos).Font = New Font("MS UI Gothic", 12.0!, FontStyle.Bold)
                Me.Controls.Add(mlblName(intPos))
            Next
            ' Runs after the loop so the title's larger font replaces the 12pt font the loop gave
            ' it.
            mlblName(0).Font = New Font("MS UI Gothic", 20.25!, FontStyle.Bold)

        End Sub

        '******************************************************************************
        '*　処理概要   :　表示文字の初期化
        '******************************************************************************
        Public Sub mcntHP_Init()

            ' Clears all nine strings. The labels keep showing their old text until mcntHP_Disp is
            ' called.
            For intPos As Integer = 0 To 8
                mcntHP_NAME(intPos) = ""
            Next

        End Sub

        '******************************************************************************
        '*　処理概要   :　表示文字の表示
        '******************************************************************************
        Public Sub mcntHP_Disp()

            For intPos As Integer = 0 To 8
                ' An entry never assigned is Nothing, which a Label shows as empty text.
                mlblName(intPos).Text = mcntHP_NAME(intPos)
            Next

        End Sub

    End Class

End Namespace
