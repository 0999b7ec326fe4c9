' Stand-in for OfficeWebUI.Ribbon: the parts of an OfficeWebUI ribbon (application menu, backstage
' pages, contexts, tabs, groups, zones, galleries and items) as Web Forms controls holding what the
' caller sets. Nesting: context > tab > group > zone > content (items, galleries, other controls);
' a large drop-down button holds its menu items.
Imports System.Web.UI

Namespace OfficeWebUI.Ribbon

    Public Class RibbonMenu
        Inherits OfficeWebControl

        Public ReadOnly Property MenuItems As New List(Of AppMenuItem)
        Public ReadOnly Property BackstagePages As New List(Of BackstagePage)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return MenuItems.Cast(Of Control)().Concat(BackstagePages)
        End Function
    End Class

    Public Class AppMenuItem
        Inherits OfficeItem
    End Class

    ''' <summary>A backstage page names the user control (.ascx) it shows.</summary>
    Public Class BackstagePage
        Inherits OfficeWebControl

        Public Property UserControl As String = ""

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            ' This stub only writes the user control's path as a data-usercontrol attribute and
            ' loads no control, whereas OfficeWebUI shows that control on the backstage page.
            If Len(UserControl) > 0 Then writer.AddAttribute("data-usercontrol", UserControl)
        End Sub
    End Class

    Public Class RibbonContext
        Inherits OfficeWebControl

        Public Property ContextColor As String = ""
        Public ReadOnly Property Tabs As New List(Of RibbonTab)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Tabs
        End Function

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If Len(ContextColor) > 0 Then writer.AddStyleAttribute(HtmlTextWriterStyle.BackgroundColor, ContextColor)
        End Sub
    End Class

    Public Class RibbonTab
        Inherits OfficeItem

        Public ReadOnly Property Groups As New List(Of RibbonGroup)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Groups
        End Function
    End Class

    Public Class RibbonGroup
        Inherits OfficeWebControl

        Public Property OnExpanderClick As String = ""
        Public Property ShowExpander As Boolean
        Public ReadOnly Property Zones As New List(Of GroupZone)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Zones
        End Function

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            MyBase.RenderContents(writer)
            If ShowExpander Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "Expander")
                If Len(OnExpanderClick) > 0 Then writer.AddAttribute(HtmlTextWriterAttribute.Onclick, OnExpanderClick)
                writer.RenderBeginTag(HtmlTextWriterTag.Span)
                writer.RenderEndTag()
            End If
        End Sub
    End Class

    Public Class GroupZone
        Inherits OfficeWebControl

        Public ReadOnly Property Content As New List(Of Control)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Content
        End Function
    End Class

    Public Class Gallery
        Inherits OfficeWebControl

        Public Property ItemsPerLine As Integer = 4
        Public Property ItemsToShow As Integer = 3
        Public ReadOnly Property Items As New List(Of GalleryItem)
        Public ReadOnly Property ExtraItems As New List(Of Control)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Items.Cast(Of Control)().Concat(ExtraItems)
        End Function
    End Class

    Public Class GalleryItem
        Inherits OfficeItem

        Public Property Selected As Boolean

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If Selected Then writer.AddAttribute("data-selected", "true")
        End Sub
    End Class

    Public Class LargeItem
        Inherits OfficeItem
    End Class

    Public Class MediumItem
        Inherits OfficeItem
    End Class

    Public Class SmallItem
        Inherits OfficeItem
    End Class

    ''' <summary>A large button with a menu: the items placed under it render inside it.</summary>
    Public Class LargeItemDropDown
        Inherits LargeItem

        Public ReadOnly Property Items As New List(Of Control)

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Return Items
        End Function
    End Class

    Public Class MediumItemDropDown
        Inherits OfficeItem
    End Class

    Public Class SmallItemDropDown
        Inherits OfficeItem
    End Class

End Namespace
