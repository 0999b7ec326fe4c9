' Stand-in for OfficeWebUI.Workspace: the areas of an OfficeWebUI workspace's left panel, their
' sections and the sections' items, as Web Forms controls holding what the caller sets.
Imports System.Web.UI

Namespace OfficeWebUI.Workspace

    Public Class Area
        Inherits OfficeItem

        Public ReadOnly Property Sections As New List(Of Section)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Sections
        End Function
    End Class

    Public Class Section
        Inherits OfficeWebControl

        Public Property AreaID As String = ""
        Public ReadOnly Property Items As New List(Of Item)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Items
        End Function
    End Class

    Public Class Item
        Inherits OfficeItem

        Public Property SectionID As String = ""
    End Class

End Namespace
