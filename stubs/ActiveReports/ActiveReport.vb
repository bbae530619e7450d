' 代役 (stand-in) for DataDynamics.ActiveReports, a report renderer that is not rebuilt here and that no
' registry serves. Only what this program calls: a report lays its heading and one text line per
' record of its DataSource into pages (Run); the Viewer control shows those pages.
Imports System.ComponentModel
Imports System.Text

Public Class ActiveReport

    Private Class Field
        Public Caption As String
        Public DataField As String
        Public Width As Integer
    End Class

    Private mlstFields As New List(Of Field)

    Public DataSource As Object                     ' records: a DataView, DataTable or other list
    Public ReadOnly Document As New Document.Document
    Protected Title As String = ""                  ' the heading's first line

    ' A column: its caption in the heading, the record's member it prints and its width in half-width
    ' characters (a full-width character counts two).
    Protected Sub AddField(ByVal strCaption As String, ByVal strDataField As String, ByVal intWidth As Integer)
        mlstFields.Add(New Field With {.Caption = strCaption, .DataField = strDataField, .Width = intWidth})
    End Sub

    Public Sub Run()

        Dim objPage As Document.Page = Nothing
        Dim lstHeading As New List(Of String) From {Title, fncLine(Function(f) f.Caption), ""}

        Document.Pages.Clear()
        For Each objRecord As Object In fncRecords()
            If objPage Is Nothing OrElse objPage.Lines.Count >= Document.Printer.LinesPerPage Then
                objPage = New Document.Page
                objPage.Lines.AddRange(lstHeading)
                Document.Pages.Add(objPage)
            End If
            objPage.Lines.Add(fncLine(Function(f) fncValue(objRecord, f.DataField)))
        Next
        If Document.Pages.Count = 0 Then
            objPage = New Document.Page
            objPage.Lines.AddRange(lstHeading)
            Document.Pages.Add(objPage)
        End If

    End Sub

    Private Function fncRecords() As IEnumerable
        If TypeOf DataSource Is IListSource Then
            Return CType(DataSource, IListSource).GetList()
        End If
        Return If(CType(DataSource, IEnumerable), New Object() {})
    End Function

    Private Shared Function fncValue(ByVal objRecord As Object, ByVal strDataField As String) As String
        Dim objProperty As PropertyDescriptor = TypeDescriptor.GetProperties(objRecord)(strDataField)
        Return If(objProperty Is Nothing, "", Convert.ToString(objProperty.GetValue(objRecord)))
    End Function

    Private Function fncLine(ByVal objText As Func(Of Field, String)) As String
        Dim objEnc As Encoding = Encoding.GetEncoding("Shift_JIS")
        Dim strLine As New StringBuilder
        For Each objField As Field In mlstFields
            Dim strText As String = objText(objField)
            strLine.Append(strText).Append(" "c, Math.Max(1, objField.Width + 1 - objEnc.GetByteCount(strText)))
        Next
        Return strLine.ToString.TrimEnd
    End Function

End Class

Namespace Document

    Public Class Document
        Public ReadOnly Printer As New Printer
        Public ReadOnly Pages As New PagesCollection
    End Class

    Public Class Printer
        Public Landscape As Boolean

        Public ReadOnly Property LinesPerPage As Integer
            Get
                Return If(Landscape, 40, 60)
            End Get
        End Property
    End Class

    Public Class PagesCollection
        Inherits List(Of Page)
    End Class

    Public Class Page
        Public ReadOnly Lines As New List(Of String)
    End Class

End Namespace

' Shows the pages of a document one after another, each under its page number.
Public Class Viewer
    Inherits UserControl

    Private mtxtPages As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .TabStop = False,
                                           .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Drawing.Font("IPAGothic", 10)}
    Private mobjDocument As Document.Document

    Public Sub New()
        Controls.Add(mtxtPages)
    End Sub

    Public Property Document As Document.Document
        Get
            Return mobjDocument
        End Get
        Set(ByVal value As Document.Document)
            mobjDocument = value
            Dim strText As New StringBuilder
            For intPage As Integer = 0 To value.Pages.Count - 1
                strText.Append("---- " & (intPage + 1) & " / " & value.Pages.Count & " ----" & vbCrLf)
                value.Pages(intPage).Lines.ForEach(Sub(l) strText.Append(l & vbCrLf))
            Next
            mtxtPages.Text = strText.ToString
            mtxtPages.Select(0, 0)
        End Set
    End Property

End Class
