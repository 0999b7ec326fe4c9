' Builds an ASP.NET server-side Table from shared state. Reset attaches the target Table and
' empties the header list, and AddHeader appends column definitions. Prepare then writes the
' header row and applies the caption, grid lines, font and padding, and AddRow appends data rows,
' formatting each value with the header at the same position. Every member except AddHeader is
' Shared, and AddHeader also writes to the shared list, so only one table is built at a time and
' calls must follow that order.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class clsDL
    Class HTMLTable
        Class Header
            Property Id() As String = ""
            Property Title() As String = ""
            Property OutputFormat() As String = ""
            Property Align() As System.Web.UI.WebControls.HorizontalAlign = HorizontalAlign.Left

        End Class

        Public Shared Property Caption As String = ""
        Public Shared Property HeaderBold() As Boolean = True

        ''' <summary>
        ''' This has no initializer, so AddHeader, AddRow and Prepare fail until Reset has created
        ''' the list.
        ''' </summary>
        Public Shared Property Headers() As List(Of Header)

        Public Shared Property ShowGridLines() As Boolean = True

        Public Shared Property FontName As String = "Tahoma"
        Public Shared Property FontSize As Integer = 9
        Public Shared Property CellPadding As Integer = 2
        Public Shared Property PageTitle As String

        Public Shared Property TheTable() As System.Web.UI.WebControls.Table


        Public Shared Sub Reset(ByVal tbl As Table)
            Headers = New List(Of Header)
            TheTable = tbl

        End Sub

        ''' <summary>
        ''' Although this is an instance method, it appends to the shared Headers list, so column
        ''' order follows the order of the AddHeader calls.
        ''' </summary>
        Public Sub AddHeader(ByVal hID As String, ByVal hTitle As String, Optional ByVal hOutputFormat As String = "{0}", Optional ByVal hAlignment As HorizontalAlign = HorizontalAlign.Left)
            Dim Hdr As New Header

            With Hdr
                .Id = hID
                .Title = hTitle
                .OutputFormat = hOutputFormat
                .Align = hAlignment
            End With
            Headers.Add(Hdr)

        End Sub

        Public Shared Sub AddRow(ParamArray Values() As String)

            Dim hIndex As Integer = 0
            Dim sFormat As String = ""
            Dim Cell As TableCell
            Dim Row As New TableRow
            For Each strItem In Values
                Cell = New TableCell
                Row.Cells.Add(Cell)
                ' Value i uses header i, so passing more values than there are headers throws
                ' ArgumentOutOfRangeException. An OutputFormat of "{0} %" shows the value "45" as
                ' "45 %".
                sFormat = Headers.Item(hIndex).OutputFormat
                Cell.Text = String.Format(sFormat, strItem.ToString)
                Cell.HorizontalAlign = Headers.Item(hIndex).Align
                Cell = Nothing
                hIndex += 1
            Next

            TheTable.Rows.Add(Row)
            Row = Nothing

        End Sub

        Public Shared Sub Prepare()

            Dim Counter As Integer
            Dim Cell As TableCell
            Dim Row As New TableRow
            For Counter = 0 To Headers.Count - 1
                Cell = New TableCell
                Row.Cells.Add(Cell)
                Row.Cells(Counter).Text = Headers.Item(Counter).Title
                Row.Cells.Item(Counter).HorizontalAlign = Headers.Item(Counter).Align
                Cell = Nothing
            Next
            Row.Font.Bold = HeaderBold
            ' The header row is added after any rows TheTable already has, so Prepare must run
            ' before the first AddRow for the header to stay on top. Style properties changed
            ' after Prepare are not applied.
            TheTable.Rows.Add(Row)
            Row = Nothing

            If ShowGridLines Then
                TheTable.GridLines = GridLines.Both
            Else
                TheTable.GridLines = GridLines.None
            End If
            TheTable.Caption = Caption

            TheTable.Font.Name = FontName
            TheTable.Font.Size = Val(FontSize)
            TheTable.CellPadding = CellPadding
        End Sub

    End Class


End Class
