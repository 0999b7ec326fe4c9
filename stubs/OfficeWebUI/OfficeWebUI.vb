' Stand-in for OfficeWebUI (namespace OfficeWebUI): the ribbon and workspace controls, the script
' manager and the message box, as Web Forms controls that hold what the caller sets. Child items sit
' in plain lists and join the control tree (Controls) when child controls are created or rendered.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace OfficeWebUI

    Public Enum ApplicationMenuType
        Menu
        Backstage
    End Enum

    ''' <summary>Common base of the stand-in's controls: a text, a Click event and child items.</summary>
    Public MustInherit Class OfficeWebControl
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Property Text As String = ""
        Public Event Click As EventHandler

        Protected Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
            CssClass = Me.GetType().Name
        End Sub

        ''' <summary>The child items, in render order.</summary>
        Friend Overridable Function Children() As IEnumerable(Of Control)
            Return New Control() {}
        End Function

        ''' <summary>Every item below this one, depth first.</summary>
        Friend Iterator Function Descendants() As IEnumerable(Of Control)
            For Each c As Control In Children()
                Yield c
                If TypeOf c Is OfficeWebControl Then
                    For Each d As Control In CType(c, OfficeWebControl).Descendants()
                        Yield d
                    Next
                End If
            Next
        End Function

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            For Each c As Control In Children()
                Controls.Add(c)
                If TypeOf c Is OfficeWebControl Then CType(c, OfficeWebControl).EnsureChildControls()
            Next
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            ' Items may have been added since the tree was last built.
            ChildControlsCreated = False
            EnsureChildControls()
            MyBase.Render(writer)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If Len(Text) > 0 Then writer.WriteEncodedText(Text)
            RenderChildren(writer)
        End Sub
    End Class

    ''' <summary>Base of the clickable items: an image, a link and a client-side click script.</summary>
    Public MustInherit Class OfficeItem
        Inherits OfficeWebControl

        Public Property ImageUrl As String = ""
        Public Property NavigateUrl As String = ""
        Public Property ClientClick As String = ""

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                If Len(NavigateUrl) > 0 Then Return HtmlTextWriterTag.A
                Return If(Children().Any(), HtmlTextWriterTag.Div, HtmlTextWriterTag.Span)
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If Len(NavigateUrl) > 0 Then writer.AddAttribute(HtmlTextWriterAttribute.Href, AppUrl(NavigateUrl))
            If Len(ClientClick) > 0 Then writer.AddAttribute(HtmlTextWriterAttribute.Onclick, ClientClick)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If Len(ImageUrl) > 0 Then
                writer.AddAttribute(HtmlTextWriterAttribute.Src, AppUrl(ImageUrl))
                writer.AddAttribute(HtmlTextWriterAttribute.Alt, Text)
                writer.RenderBeginTag(HtmlTextWriterTag.Img)
                writer.RenderEndTag()
            End If
            MyBase.RenderContents(writer)
        End Sub

        ''' <summary>"~/x" becomes an absolute path inside a web application, other URLs stay.</summary>
        Private Shared Function AppUrl(ByVal url As String) As String
            If url.StartsWith("~/") AndAlso HttpRuntime.AppDomainAppVirtualPath IsNot Nothing Then Return VirtualPathUtility.ToAbsolute(url)
            Return url
        End Function
    End Class

    Public Class OfficeRibbon
        Inherits OfficeWebControl
        Implements INamingContainer

        Public ReadOnly Property ApplicationMenu As New Ribbon.RibbonMenu
        Public ReadOnly Property Contexts As New List(Of Ribbon.RibbonContext)
        Public ReadOnly Property ExtraControlsArea As New List(Of Control)
        Public Property HelpButtonClientClick As String = ""
        Public Property ExtraText As String = ""
        Public Property ShowHelpButton As Boolean = True
        Public Property ApplicationMenuText As String = ""
        Public Property ApplicationMenuType As ApplicationMenuType
        Public Property ApplicationMenuColor As String = ""
        Public Property ShowToggleButton As Boolean = True

        Private _SelectTabID As String = ""
        ''' <summary>The selected tab; until one is chosen, the first visible tab.</summary>
        Public Property SelectTabID As String
            Get
                If Len(_SelectTabID) > 0 Then Return _SelectTabID
                For Each c In Contexts
                    For Each t In c.Tabs
                        If t.Visible Then Return t.ID
                    Next
                Next
                Return ""
            End Get
            Set(ByVal value As String)
                _SelectTabID = value
            End Set
        End Property

        Friend Overrides Function Children() As IEnumerable(Of Control)
            Dim l As New List(Of Control) From {ApplicationMenu}
            l.AddRange(Contexts)
            l.AddRange(ExtraControlsArea)
            Return l
        End Function

        ''' <summary>The first item of type T with this ID (case-insensitive), or Nothing.</summary>
        Public Function getRibbonItem(Of T As Class)(ByVal id As String) As T
            For Each c As Control In Descendants()
                If TypeOf c Is T AndAlso String.Equals(c.ID, id, StringComparison.OrdinalIgnoreCase) Then Return TryCast(c, T)
            Next
            Return Nothing
        End Function

        Public Function getRibbonContext(ByVal id As String) As Ribbon.RibbonContext
            Return getRibbonItem(Of Ribbon.RibbonContext)(id)
        End Function

        Public Function getRibbonTab(ByVal id As String) As Ribbon.RibbonTab
            Return getRibbonItem(Of Ribbon.RibbonTab)(id)
        End Function

        Public Function getRibbonGroup(ByVal id As String) As Ribbon.RibbonGroup
            Return getRibbonItem(Of Ribbon.RibbonGroup)(id)
        End Function

        Public Function getGroupZone(ByVal id As String) As Ribbon.GroupZone
            Return getRibbonItem(Of Ribbon.GroupZone)(id)
        End Function

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If Len(ExtraText) > 0 Then writer.WriteEncodedText(ExtraText)
            MyBase.RenderContents(writer)
        End Sub
    End Class

    Public Class OfficeWorkspace
        Inherits OfficeWebControl
        Implements INamingContainer

        Public ReadOnly Property Areas As New List(Of Workspace.Area)
        ''' <summary>The left panel shows the areas; without it they are not rendered.</summary>
        Public Property ShowLeftPanel As Boolean = True

        Friend Overrides Function Children() As IEnumerable(Of Control)
            If Not ShowLeftPanel Then Return New Control() {}
            Return Areas.Cast(Of Control)()
        End Function
    End Class

    ''' <summary>Keeps the scripts to run when the page loads and renders them as one script block.</summary>
    Public Class Manager
        Inherits WebControl

        Public ReadOnly Property InitScripts As New List(Of String)

        Public Sub AddInitScript(ByVal script As String)
            InitScripts.Add(script)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If InitScripts.Count = 0 Then Exit Sub
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text/javascript")
            writer.RenderBeginTag(HtmlTextWriterTag.Script)
            writer.Write(String.Join(vbLf, InitScripts))
            writer.RenderEndTag()
        End Sub
    End Class

    Public Class OfficeMessageBox
        Inherits WebControl
    End Class

End Namespace
