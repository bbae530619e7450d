'******************************************************************************
'*　処理概要   :　リストビューの並びかえ　指定列の昇順(Ascending)・降順(Descending)
'*　備考       :　数値同士は数値で比較、列の無い行は空文字として比較
'******************************************************************************
Public Class ListViewItemComparer

    ''' <summary>
    ''' Compares the chosen column of two ListViewItems. If both texts are numeric, they are
    ''' compared as Decimal, so "9" sorts before "10". Otherwise String.Compare is used, which puts
    ''' "10" before "9". Both arguments must be ListViewItem, or the CType throws.
    ''' </summary>
    Private Shared Function fncCompare(ByVal x As Object, ByVal y As Object, ByVal intColumn As Integer) As Integer

        Dim strX As String = fncText(CType(x, ListViewItem), intColumn)
        Dim strY As String = fncText(CType(y, ListViewItem), intColumn)

        If IsNumeric(strX) AndAlso IsNumeric(strY) Then
            Return Decimal.Compare(CDec(strX), CDec(strY))
        End If
        Return String.Compare(strX, strY)

    End Function

    ''' <summary>
    ''' Returns the trimmed sub-item text, or "" when the row has fewer sub-items than intColumn +
    ''' 1. A short row therefore sorts like an empty cell, ahead of any non-empty text.
    ''' </summary>
    Private Shared Function fncText(ByVal lvwRow As ListViewItem, ByVal intColumn As Integer) As String

        If intColumn < lvwRow.SubItems.Count Then
            Return lvwRow.SubItems(intColumn).Text.Trim
        End If
        Return ""

    End Function

    '=== 昇順 ===
    Public Class Ascending
        Implements IComparer

        ''' <summary>
        ''' The column index is fixed at construction, and Descending reuses it through MyBase.New.
        ''' </summary>
        Private mintColumn As Integer

        Public Sub New(ByVal intColumn As Integer)
            mintColumn = intColumn
        End Sub

        Public Overridable Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return fncCompare(x, y, mintColumn)
        End Function

    End Class

    '=== 降順 ===
    Public Class Descending
        Inherits Ascending

        Public Sub New(ByVal intColumn As Integer)
            MyBase.New(intColumn)
        End Sub

        ''' <summary>
        ''' IComparer.Compare is bound to the Overridable base method, so sorting through the
        ''' interface still reaches this override. It swaps x and y, so comparing 3 with 5 gives a
        ''' positive result and the order is reversed.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
            Return MyBase.Compare(y, x)
        End Function

    End Class

End Class
