' Stand-in for FineUI (ASP.NET Web Forms control library): enums, message boxes, and the plain
' controls (buttons, menus, toolbars, panels, fields). Every control is a System.Web.UI WebControl
' that holds what is set on it; containers keep their Items as child controls. Alert and Confirm
' register a plain JavaScript startup script on the current page (no client script library).
Imports System.Collections.ObjectModel
Imports System.Web
Imports System.Web.UI

Namespace FineUI

    Public Enum Icon
        None = 0
        BulletPage
        BuildingKey
        Folder
    End Enum
    Public Enum IconAlign
        Left
        Right
        Top
        Bottom
    End Enum
    Public Enum ButtonSize
        [Default]
        Small
        Medium
        Large
    End Enum
    Public Enum ArrowAlign
        Right
        Bottom
    End Enum
    Public Enum TextAlign
        None
        Left
        Right
        Center
    End Enum
    Public Enum TextMode
        SingleLine
        Password
    End Enum
    Public Enum TriggerIcon
        None
        Search
        Clear
    End Enum
    Public Enum Layout
        [Auto]
        Column
        Fit
    End Enum
    Public Enum Position
        Top
        Bottom
        Left
        Right
        Center
    End Enum
    Public Enum Target
        Self
        Parent
        Top
    End Enum
    Public Enum MessageBoxIcon
        None
        Information
        Warning
        Question
        [Error]
    End Enum

    ''' <summary>Registers a startup script on the page that handles the current request.</summary>
    Friend Module PageScript
        Function JsText(ByVal s As String) As String
            Return HttpUtility.JavaScriptStringEncode(If(s, ""), True)
        End Function

        Sub Register(ByVal script As String)
            Dim pg As Page = Nothing
            If HttpContext.Current IsNot Nothing Then pg = TryCast(HttpContext.Current.Handler, Page)
            If pg Is Nothing Then Throw New InvalidOperationException("FineUI message boxes need a page in the current request.")
            pg.ClientScript.RegisterStartupScript(GetType(Alert), script, script, True)
        End Sub
    End Module

    Public Class Alert
        ''' <summary>
        ''' FineUI shows a styled message box. The browser alert used here can show neither a
        ''' separate title nor an icon. So the title becomes the first line of the text, and the
        ''' icon name appears only in a script comment. Because alert blocks, okScript runs after
        ''' the dialog is closed.
        ''' </summary>
        Public Shared Sub ShowInTop(ByVal message As String, ByVal title As String, ByVal icon As MessageBoxIcon, ByVal okScript As String)
            PageScript.Register("/*" & icon.ToString & "*/ alert(" & JsText(title & vbLf & message) & "); " & okScript)
        End Sub
    End Class

    Public Class Confirm
        ''' <summary>
        ''' The browser confirm replaces FineUI's confirm box, so the title and icon end up as in
        ''' Alert. The OK or Cancel answer decides whether okScript or cancelScript runs.
        ''' </summary>
        Public Shared Sub Show(ByVal message As String, ByVal title As String, ByVal icon As MessageBoxIcon, ByVal okScript As String, ByVal cancelScript As String)
            PageScript.Register("/*" & icon.ToString & "*/ if (confirm(" & JsText(title & vbLf & message) & ")) { " & okScript & " } else { " & cancelScript & " }")
        End Sub
    End Class

    ''' <summary>Common base: a WebControl that can be hidden (then it renders nothing).</summary>
    Public Class ControlBase
        Inherits System.Web.UI.WebControls.WebControl
        Public Property Hidden As Boolean
        Public Property EnableAjax As Boolean = True

        ''' <summary>
        ''' Apart from Hidden, this writes only the bare WebControl tag (a span by default) and any
        ''' child controls. Properties such as Text, Icon or Title never reach the page. FineUI
        ''' instead builds each control as a client-side widget.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If Not Hidden Then MyBase.Render(writer)
        End Sub
    End Class

    ''' <summary>The Items of a container; each item is also a child control of the owner.</summary>
    Public Class ControlItemCollection
        Inherits Collection(Of ControlBase)
        Private ReadOnly Owner As Control

        Public Sub New(ByVal owner As Control)
            Me.Owner = owner
        End Sub
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ControlBase)
            MyBase.InsertItem(index, item)
            Owner.Controls.AddAt(index, item)
        End Sub
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Owner.Controls.Remove(Me(index))
            MyBase.RemoveItem(index)
        End Sub
        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As ControlBase)
            RemoveItem(index)
            InsertItem(index, item)
        End Sub
        Protected Overrides Sub ClearItems()
            For Each c In Me
                Owner.Controls.Remove(c)
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    Public Class ContainerBase
        Inherits ControlBase
        Private mItems As ControlItemCollection
        Public ReadOnly Property Items As ControlItemCollection
            Get
                If mItems Is Nothing Then mItems = New ControlItemCollection(Me)
                Return mItems
            End Get
        End Property
    End Class

    Public Class Menu
        Inherits ContainerBase
    End Class

    ''' <summary>A control that carries a drop-down Menu (created on first use).</summary>
    Public Class MenuOwner
        Inherits ControlBase
        Private mMenu As Menu
        Public ReadOnly Property Menu As Menu
            Get
                If mMenu Is Nothing Then
                    mMenu = New Menu()
                    Controls.Add(mMenu)
                End If
                Return mMenu
            End Get
        End Property
        Public Property Text As String = ""
        Public Property Icon As Icon
        Public Property IconUrl As String = ""
        Public Property EnablePostBack As Boolean = True
        Public Property OnClientClick As String = ""
    End Class

    Public Class Button
        Inherits MenuOwner
        Public Property Size As ButtonSize
        Public Property ArrowAlign As ArrowAlign
        Public Property IconAlign As IconAlign
        Public Property RowSpan As Integer = 1
    End Class

    Public Class SplitButton
        Inherits Button
    End Class

    Public Class MenuButton
        Inherits MenuOwner
    End Class

    Public Class MenuHyperLink
        Inherits MenuOwner
        Public Property Target As String = ""
        Public Property NavigateUrl As String = ""
    End Class

    Public Class MenuSeparator
        Inherits ControlBase
    End Class

    Public Class ToolbarFill
        Inherits ControlBase
    End Class

    Public Class ToolbarSeparator
        Inherits ControlBase
    End Class

    Public Class ToolbarText
        Inherits ControlBase
        Public Property Text As String = ""
    End Class

    Public Class Toolbar
        Inherits ContainerBase
        Public Property IsRibbon As Boolean
    End Class

    Public Class Region
        Inherits ContainerBase
        Public Property ShowBorder As Boolean = True
        Public Property ShowHeader As Boolean = True
        Public Property Margins As String = ""
        Public Property Position As Position
        Public Property EnableBackgroundColor As Boolean
    End Class

    Public Class RegionPanel
        Inherits ContainerBase
    End Class

    Public Class TabStrip
        Inherits ContainerBase
        Public Property ShowBorder As Boolean = True
        Public Property EnableTabCloseMenu As Boolean
        Public Property EnableBackgroundColor As Boolean
    End Class

    Public Class Tab
        Inherits ContainerBase
        Public Property EnableClose As Boolean
        Public Property EnableBackgroundColor As Boolean
        Public Property Icon As Icon
        Public Property IconUrl As String = ""
        Public Property Title As String = ""
    End Class

    Public Class ButtonGroup
        Inherits ContainerBase
        Public Property Columns As Integer = 1
        Public Property Title As String = ""
    End Class

    Public Class ContentPanel
        Inherits ControlBase
        Public Property ShowBorder As Boolean = True
        Public Property Collapsed As Boolean
        Public Property EnableBackgroundColor As Boolean
        Public Property EnableCollapse As Boolean
        Public Property ShowHeader As Boolean = True
        Public Property AutoScroll As Boolean
    End Class

    Public Class Panel
        Inherits ContainerBase
        Public Property ShowBorder As Boolean = True
        Public Property ShowHeader As Boolean = True
        Public Property AutoHeight As Boolean
        Public Property AutoWidth As Boolean
    End Class

    Public Class Form
        Inherits Panel
        Public Property Title As String = ""
        Public Property TableRowspan As Integer
        Public Property TableColspan As Integer
        Public Property BodyPadding As String = ""
        Public Property EnableIFrame As Boolean
        Public Property EnableBackgroundColor As Boolean
        Public Property EnableLargeHeader As Boolean
        Public Property AnchorValue As String = ""
        Public Property LabelWidth As System.Web.UI.WebControls.Unit
        Public Property Layout As Layout
        Public Property AutoScroll As Boolean
    End Class

    Public Class Window
        Inherits ContainerBase
        Public Property Title As String = ""
    End Class

    ''' <summary>Base of the form fields: a label shown beside the field.</summary>
    Public Class Field
        Inherits ControlBase
        Public Property Label As String = ""
        Public Property ShowLabel As Boolean = True
        Public Property ShowRedStar As Boolean
    End Class

    Public Class Label
        Inherits Field
        Public Property Text As String = ""
    End Class

    Public Class Image
        Inherits Field
        Public Property ImageUrl As String = ""
    End Class

    Public Class CheckBox
        Inherits Field
        Public Property Checked As Boolean
    End Class

    Public Class TextBox
        Inherits Field
        Public Property Text As String = ""
        Public Property TextMode As TextMode
        Public Property EmptyText As String = ""
        Public Property Required As Boolean
        Public Property RequiredMessage As String = ""
        Public Property AutoPostBack As Boolean
    End Class

    Public Class TriggerBox
        Inherits TextBox
        Public Property ShowTrigger As Boolean = True
        Public Property EnableEdit As Boolean = True
        Public Property TriggerIcon As TriggerIcon
    End Class

    ''' <summary>The posted file is the request's file field named after the control's ID.</summary>
    Public Class FileUpload
        Inherits Field
        Public Property ButtonIcon As Icon
        Public Property ButtonText As String = ""
        Public Property EmptyText As String = ""
        Public Property AutoPostBack As Boolean
        Public Property ButtonOnly As Boolean
        Public Property ShowEmptyLabel As Boolean
        Public Property LabelStyle As String = ""
        Public Property OffsetRight As Integer

        Public ReadOnly Property PostedFile As HttpPostedFile
            Get
                If HttpContext.Current Is Nothing Then Return Nothing
                Return HttpContext.Current.Request.Files(ID)
            End Get
        End Property
        Public ReadOnly Property HasFile As Boolean
            Get
                Return PostedFile IsNot Nothing AndAlso PostedFile.ContentLength > 0
            End Get
        End Property
        Public ReadOnly Property FileName As String
            Get
                If PostedFile Is Nothing Then Return ""
                Return PostedFile.FileName
            End Get
        End Property
        Public Sub SaveAs(ByVal fileName As String)
            PostedFile.SaveAs(fileName)
        End Sub
    End Class

    Public Class ListItem
        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property Selected As Boolean
        Public Property EnableSelect As Boolean = True
    End Class

    Public Class DropDownList
        Inherits Field
        Public ReadOnly Property Items As New Collection(Of ListItem)
        Public Property AutoPostBack As Boolean
        Public Property EnableEdit As Boolean
        Public Property DataSource As Object

        ''' <summary>Selects the first item with this value and clears the others.</summary>
        Public Property SelectedValue As String
            Get
                For Each it In Items
                    If it.Selected Then Return it.Value
                Next
                Return ""
            End Get
            Set(ByVal value As String)
                Dim found As Boolean = False
                For Each it In Items
                    it.Selected = Not found AndAlso it.Value = value
                    If it.Selected Then found = True
                Next
            End Set
        End Property

        ''' <summary>Appends one item for each element of DataSource (text and value alike).</summary>
        Public Overrides Sub DataBind()
            MyBase.DataBind()
            If DataSource Is Nothing Then Exit Sub
            For Each o In CType(DataSource, IEnumerable)
                Items.Add(New ListItem With {.Text = CStr(o), .Value = CStr(o)})
            Next
        End Sub
    End Class

End Namespace
