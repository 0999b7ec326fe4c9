' Stand-in for FineUI's data grid (FineUI.Grid, its column types, GridRow and event arguments).
' DataBind turns the bound DataTable / DataView / DataSet / list into rows (one cell control per
' column, templates instantiated and bound), the data keys of every record, and the record count.
' With AllowPaging and without IsDatabasePaging, Rows hold the current page only. The grid renders
' as an HTML table of its columns and rows.
Imports System.Collections.ObjectModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace FineUI

    Public Class GridColumn
        Public Property ColumnID As String = ""
        Public Property HeaderText As String = ""
        Public Property Width As Unit
        Public Property Hidden As Boolean
        Public Property SortField As String = ""
        Public Property ExpandUnusedSpace As Boolean
        Public Property TextAlign As TextAlign
        Public Property DataToolTipField As String = ""
        Public Property DataToolTipFormatString As String = ""

        Protected Shared Function Fmt(ByVal format As String, ByVal ParamArray values() As Object) As String
            If String.IsNullOrEmpty(format) Then format = "{0}"
            Return String.Format(format, values)
        End Function

        Protected Shared Function Field(ByVal item As Object, ByVal name As String) As Object
            If String.IsNullOrEmpty(name) Then Return ""
            Return DataBinder.Eval(item, name)
        End Function

        ''' <summary>Fills the cell of one row; returns the cell's state (the check box value, else Nothing).</summary>
        Friend Overridable Function FillCell(ByVal cell As Control, ByVal item As Object) As Object
            Return Nothing
        End Function
    End Class

    Public Class BoundField
        Inherits GridColumn
        Public Property DataField As String = ""
        Public Property DataFormatString As String = ""
        Public Property DataSimulateTreeLevelField As String = ""

        Friend Overrides Function FillCell(ByVal cell As Control, ByVal item As Object) As Object
            cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(Fmt(DataFormatString, Field(item, DataField)))))
            Return Nothing
        End Function
    End Class

    Public Class CheckBoxField
        Inherits GridColumn
        Public Property DataField As String = ""
        Public Property RenderAsStaticField As Boolean
        Public Property AutoPostBack As Boolean
        Public Property CommandName As String = ""

        Friend Overrides Function FillCell(ByVal cell As Control, ByVal item As Object) As Object
            Dim v = Field(item, DataField)
            Dim b As Boolean = Not (v Is Nothing OrElse IsDBNull(v)) AndAlso Convert.ToBoolean(v)
            ' The cell shows the text True or False rather than a check box. The Boolean is also
            ' returned, so DataBind keeps it in the row's States.
            cell.Controls.Add(New LiteralControl(b.ToString))
            Return b
        End Function
    End Class

    Public Class HyperLinkField
        Inherits GridColumn
        Public Property DataTextField As String = ""
        Public Property DataTextFormatString As String = ""
        Public Property DataNavigateUrlFields As String()
        Public Property DataNavigateUrlFormatString As String = ""
        Public Property NavigateUrl As String = ""
        Public Property Target As String = ""
        Public Property Text As String = ""

        Friend Overrides Function FillCell(ByVal cell As Control, ByVal item As Object) As Object
            Dim url As String = NavigateUrl
            Dim names = If(DataNavigateUrlFields, New String() {}).Where(Function(n) n <> "").ToArray()
            If names.Length > 0 Then url = Fmt(DataNavigateUrlFormatString, names.Select(Function(n) Field(item, n)).ToArray())
            Dim txt As String = If(DataTextField <> "", Fmt(DataTextFormatString, Field(item, DataTextField)), Text)
            cell.Controls.Add(New LiteralControl("<a href=""" & HttpUtility.HtmlAttributeEncode(url) & """ target=""" & Target & """>" & HttpUtility.HtmlEncode(txt) & "</a>"))
            Return Nothing
        End Function
    End Class

    Public Class ImageField
        Inherits GridColumn
        Public Property DataImageUrlField As String = ""
        Public Property DataImageUrlFormatString As String = ""

        Friend Overrides Function FillCell(ByVal cell As Control, ByVal item As Object) As Object
            cell.Controls.Add(New LiteralControl("<img src=""" & HttpUtility.HtmlAttributeEncode(Fmt(DataImageUrlFormatString, Field(item, DataImageUrlField))) & """/>"))
            Return Nothing
        End Function
    End Class

    Public Class LinkButtonField
        Inherits GridColumn
        Public Property CommandName As String = ""
        Public Property CommandArgument As String = ""
        Public Property IconUrl As String = ""
        Public Property Icon As Icon
        Public Property ConfirmIcon As MessageBoxIcon
        Public Property ConfirmTarget As Target
        Public Property ConfirmText As String = ""
        Public Property ConfirmTitle As String = ""
        Public Property Text As String = ""
        Public Property EnablePostBack As Boolean = True

        Friend Overrides Function FillCell(ByVal cell As Control, ByVal item As Object) As Object
            ' The link has no href and posts nothing back. So a click raises no command and
            ' ConfirmText is never shown, whereas FineUI's column posts the clicked command back
            ' to the page.
            cell.Controls.Add(New LiteralControl("<a>" & HttpUtility.HtmlEncode(Text) & "</a>"))
            Return Nothing
        End Function
    End Class

    Public Class TemplateField
        Inherits GridColumn
        Public Property ItemTemplate As ITemplate

        Friend Overrides Function FillCell(ByVal cell As Control, ByVal item As Object) As Object
            If ItemTemplate IsNot Nothing Then ItemTemplate.InstantiateIn(cell)
            Return Nothing
        End Function
    End Class

    ''' <summary>One bound row: a naming container whose children are the cells, one per column.</summary>
    Public Class GridRow
        Inherits Control
        Implements INamingContainer, IDataItemContainer

        Private ReadOnly mItem As Object
        Private ReadOnly mIndex As Integer
        Public Property Values As Object()
        Public Property States As Object()

        Public Sub New(ByVal item As Object, ByVal index As Integer)
            mItem = item
            mIndex = index
        End Sub
        Public ReadOnly Property DataItem As Object Implements IDataItemContainer.DataItem
            Get
                Return mItem
            End Get
        End Property
        Public ReadOnly Property DataItemIndex As Integer Implements IDataItemContainer.DataItemIndex
            Get
                Return mIndex
            End Get
        End Property
        Public ReadOnly Property DisplayIndex As Integer Implements IDataItemContainer.DisplayIndex
            Get
                Return mIndex
            End Get
        End Property
    End Class

    Public Class GridSortEventArgs
        Inherits EventArgs
        Public ReadOnly Property SortField As String
        Public ReadOnly Property SortDirection As String
        Public Sub New(ByVal sortField As String, ByVal sortDirection As String)
            Me.SortField = sortField
            Me.SortDirection = sortDirection
        End Sub
    End Class

    Public Class GridCommandEventArgs
        Inherits EventArgs
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColumnIndex As Integer
        Public Sub New(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
            Me.RowIndex = rowIndex
            Me.ColumnIndex = columnIndex
        End Sub
    End Class

    Public Class Grid
        Inherits ControlBase
        Public ReadOnly Property Columns As New Collection(Of GridColumn)
        Public ReadOnly Property Rows As New List(Of GridRow)
        Public ReadOnly Property DataKeys As New List(Of Object())
        Public Property DataSource As Object
        Public Property DataKeyNames As String() = New String() {}
        Public Property SelectedRowIndexArray As Integer() = New Integer() {}
        Public Property AllowPaging As Boolean
        Public Property IsDatabasePaging As Boolean
        Public Property PageIndex As Integer
        Public Property PageSize As Integer = 20
        Public Property RecordCount As Integer
        Public Property AllowSorting As Boolean
        Public Property SortDirection As String = ""
        Public Property SortColumn As String = ""
        Public Property Title As String = ""
        Public Property CssStyle As String = ""
        Public Property ShowBorder As Boolean = True
        Public Property ShowHeader As Boolean = True
        Public Property ShowGridHeader As Boolean = True
        Public Property EnableRowNumber As Boolean
        Public Property ColumnLines As Boolean
        Public Property AutoHeight As Boolean
        Public Property AutoWidth As Boolean
        Public Property AutoPostBack As Boolean
        Public Property EnableCheckBoxSelect As Boolean
        Public Property EnableAlternateRowColor As Boolean
        Public Property EnableCollapse As Boolean
        Public Property EnableMouseOverColor As Boolean
        Public Property EnableMultiSelect As Boolean
        Public Property EnableHeaderMenu As Boolean
        Public Property EnableColumnHide As Boolean

        Public ReadOnly Property PageCount As Integer
            Get
                If PageSize <= 0 OrElse Not AllowPaging Then Return 1
                Return Math.Max(1, CInt(Math.Ceiling(RecordCount / PageSize)))
            End Get
        End Property

        Private Function Records() As IList
            Dim src = DataSource
            If TypeOf src Is DataSet Then src = CType(src, DataSet).Tables(0)
            If TypeOf src Is DataTable Then src = CType(src, DataTable).DefaultView
            If src Is Nothing Then Return New List(Of Object)
            If TypeOf src Is IList Then Return CType(src, IList)
            Return CType(src, IEnumerable).Cast(Of Object).ToList()
        End Function

        Public Overrides Sub DataBind()
            Dim recs = Records()
            Rows.Clear()
            DataKeys.Clear()
            Controls.Clear()
            Dim keys = DataKeyNames.Where(Function(k) Not String.IsNullOrEmpty(k)).ToArray()
            For Each rec In recs
                DataKeys.Add(keys.Select(Function(k) DataBinder.Eval(rec, k)).ToArray())
            Next
            If Not IsDatabasePaging Then RecordCount = recs.Count
            Dim first As Integer = 0, last As Integer = recs.Count - 1
            If AllowPaging AndAlso Not IsDatabasePaging Then
                first = PageIndex * PageSize
                last = Math.Min(last, first + PageSize - 1)
            End If
            For i = first To last
                Dim row As New GridRow(recs(i), i)
                row.ID = "r" & (i - first)
                Controls.Add(row)
                Rows.Add(row)
                Dim states(Columns.Count - 1) As Object
                For c = 0 To Columns.Count - 1
                    Dim cell As New PlaceHolder
                    row.Controls.Add(cell)
                    states(c) = Columns(c).FillCell(cell, recs(i))
                Next
                row.DataBind()
                row.States = states
                row.Values = row.Controls.Cast(Of Control).Select(Function(cell) CObj(RenderText(cell))).ToArray()
            Next
        End Sub

        Private Shared Function RenderText(ByVal ctl As Control) As String
            Using sw As New IO.StringWriter
                Using hw As New HtmlTextWriter(sw)
                    ctl.RenderControl(hw)
                End Using
                Return sw.ToString
            End Using
        End Function

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Table
            End Get
        End Property

        ''' <summary>
        ''' Only header texts and cell contents are written. EnableRowNumber, EnableCheckBoxSelect,
        ''' paging, sorting and Title leave the output unchanged, unlike the FineUI grid, which
        ''' draws these in the browser.
        ''' </summary>
        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            For Each col In Columns
                If col.Hidden Then Continue For
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.WriteEncodedText(col.HeaderText)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            For Each row In Rows
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                For c = 0 To Math.Min(Columns.Count, row.Controls.Count) - 1
                    If Columns(c).Hidden Then Continue For
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    row.Controls(c).RenderControl(writer)
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            Next
        End Sub
    End Class

End Namespace
