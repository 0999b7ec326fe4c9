Imports Microsoft.VisualBasic.CompilerServices
Imports Size = Seldeto.clsOfficeRibbon.ButtonSizeEnum

''' <summary>
''' clsOfficeRibbon builds three things side by side: a live OfficeWebUI ribbon, its markup in
''' MasterHTML, and permission-tree calls in MasterPermissions. These tests check all three.
''' </summary>
Public Class OfficeRibbonTests

    ''' <summary>
    ''' The ribbon, workspace and manager are assigned before Clear, which empties them.
    ''' </summary>
    Private Shared Function NewRibbon() As clsOfficeRibbon
        Dim r As New clsOfficeRibbon
        r.MasterRibbon = New OfficeWebUI.OfficeRibbon With {.ID = "ribbon"}
        r.MasterWorkSpace = New OfficeWebUI.OfficeWorkspace
        r.MasterManager = New OfficeWebUI.Manager
        r.Clear()
        Return r
    End Function

    ''' <summary>A page's ribbon: application menu, a context with two tabs, groups with buttons,
    ''' a drop-down, a text box and a gallery, in the nesting order of the markup.</summary>
    Private Shared Function PageRibbon() As clsOfficeRibbon
        ' The Start and End calls nest like the markup they write, and the tag counts checked
        ' later depend on that pairing.
        Dim r = NewRibbon()
        r.OfficeRibbonStart("ribbon")
        r.ApplicationMenuText = "File"
        r.ShowHelpButton = False
        r.ApplicationMenuStart()
        r.MenuItemsStart()
        r.AddApplicationMenuItem("mnuOpen", "Open", "/open", "openFile();")
        r.MenuItemsEnd()
        r.BackstagePagesStart()
        r.AddBackStage("bsInfo", "Info", "~/Info.ascx")
        r.BackstagePagesEnd()
        r.ApplicationMenuEnd()
        r.ContextsStart()
        r.AddRibbonContext("ctxMain", "Main", True)
        r.AddTab("ctxMain", "tabHome", "Home", "/home")
        ' GroupEnd:=False keeps the group open for the buttons that follow.
        r.AddGroup("tabHome", "grpEdit", "Edit", GroupEnd:=False)
        ' A large size gives a LargeItem. The tooltip becomes the bold text, a line break, then
        ' the tooltip text.
        r.AddButton("grpEdit", "btnSave", "Save", "/save", ButtonToolTip:="Store the file", ButtonSize:=Size.Large)
        ' The default size gives a MediumItem; the click script is rendered as onclick.
        r.AddButton("grpEdit", "btnPrint", "Print", ButtonClickEvent:="window.print();")
        ' A small size with ButtonMore gives a SmallItemDropDown.
        r.AddButton("grpEdit", "btnExport", "Export", "/export", ButtonMore:=True, ButtonSize:=Size.Small)
        ' The text box is placed in the zone as a Table.
        r.AddTextBox("txtFind", "grpEdit", 120, LabelText:="Find")
        r.AddGroup("tabHome", "grpStyle", "Styles")
        r.AddGallery("grpStyle", "galStyles")
        r.GalleryItemsStart()
        r.AddGalleryItem("galStyles", "giBold", "Bold", "/bold", "Heavy text", GalleryItemSelected:=True)
        r.GalleryItemsEnd()
        r.RibbonGroupEnd()
        r.GroupsEnd()
        r.RibbonTabEnd()
        r.AddTab("ctxMain", "tabView", "View")
        r.AddGroup("tabView", "grpZoom", "Zoom", GroupEnd:=False)
        r.AddButton("grpZoom", "btnZoom", "Zoom", ButtonSize:=Size.Small)
        r.RibbonGroupEnd()
        r.GroupsEnd()
        r.RibbonTabEnd()
        r.TabsEnd()
        r.RibbonContextEnd()
        r.ContextsEnd()
        r.OfficeRibbonEnd()
        Return r
    End Function

    <Fact>
    Public Sub RibbonIsBuiltLiveAndAsMarkup()
        Dim r = PageRibbon()
        Assert.Equal("Open", r.ApplicationMenu.MenuItems(0).Text)
        ' An image given as "/open" is expected to resolve to "~/images/open.gif".
        Assert.Equal("~/images/open.gif", r.ApplicationMenu.MenuItems(0).ImageUrl)
        Assert.Equal("~/Info.ascx", r.ApplicationMenu.BackstagePages(0).UserControl)
        Assert.Equal({"tabHome", "tabView"}, r.GetContext("ctxMain").Tabs.Select(Function(t) t.ID))
        Assert.Equal({"grpEdit", "grpStyle"}, r.GetTab("tabHome").Groups.Select(Function(g) g.ID))
        ' Each group's zone has the ID "zone_" plus the group ID.
        Dim content = r.GetZone("zone_grpEdit").Content
        Assert.IsType(Of OfficeWebUI.Ribbon.LargeItem)(content(0))
        Assert.IsType(Of OfficeWebUI.Ribbon.MediumItem)(content(1))
        Assert.IsType(Of OfficeWebUI.Ribbon.SmallItemDropDown)(content(2))
        Assert.IsType(Of System.Web.UI.WebControls.Table)(content(3))
        Assert.Equal("<b>Save</b><br>Store the file", CType(content(0), OfficeWebUI.Ribbon.LargeItem).ToolTip)
        Assert.True(r.GetGalleryItem("giBold").Selected)
        Assert.Same(r.GetGallery("galStyles"), r.GetZone("zone_grpStyle").Content(0))
        ' ActiveTab is expected to return the first tab.
        Assert.Equal("tabHome", r.ActiveTab())
        Dim html = r.MasterHTML
        Assert.StartsWith("<OfficeWebUI:OfficeRibbon ID=""ribbon"" runat=""server"" ApplicationMenuText=""File"" ShowHelpButton=""false"">", html)
        Assert.Contains("<OfficeWebUI:LargeItem ID=""btnSave"" Text=""Save"" runat=""server"" Enabled=""true""", html)
        Assert.Contains("<OfficeWebUI:SmallItemDropDown ID=""btnExport""", html)
        Assert.Contains("<OfficeWebUI:GalleryItem ID=""giBold""", html)
        ' Each group's tags are closed once, and the nesting ends where it began.
        Assert.Equal(3, CountOf(html, "<OfficeWebUI:RibbonGroup "))
        Assert.Equal(3, CountOf(html, "</OfficeWebUI:RibbonGroup>"))
        Assert.Equal(CountOf(html, "<Content>"), CountOf(html, "</Content>"))
        Assert.EndsWith("</Contexts>" & vbCrLf & "</OfficeWebUI:OfficeRibbon>", html)
        ' A large drop-down button holds its menu items in the live ribbon.
        r.AddButton("grpStyle", "btnShare", "Share", ButtonMore:=True, ButtonSize:=Size.Large)
        r.AddButtonMenu("mnuPdf", "btnShare", "PDF")
        r.AddButtonMenu("mnuXls", "btnShare", "Excel")
        Assert.Matches("<div id=""ribbon_btnShare""[^>]*>\s*Share<span id=""ribbon_mnuPdf"".*?>PDF</span><span id=""ribbon_mnuXls"".*?>Excel</span>\s*</div>", r.RibbonHTML)
    End Sub

    Private Shared Function CountOf(ByVal text As String, ByVal part As String) As Integer
        ' Counts non-overlapping matches by removed length. For a 10-character part found 3 times,
        ' 30 characters vanish and 30 \ 10 = 3. The part must not be empty, since its length is
        ' the divisor.
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub WorkspaceHoldsAreasSectionsAndItems()
        Dim r = NewRibbon()
        ' "/mail" becomes "~/images/mail.gif". The section below finds its area as "ARMAIL", so
        ' the lookup ignores case.
        r.AddWorkSpaceArea("arMail", "Mail", "/mail")
        r.AddWorkSpaceAreaSection("ARMAIL", "secBox", "Boxes")
        r.AddWorkSpaceAreaSectionItem("secBox", "itInbox", "Inbox", ClientClick:="open('in');", NavigateTo:="~/Inbox.aspx")
        ' The area "arNone" does not exist, so the section and its item are not added and
        ' getAreaSection returns Nothing.
        r.AddWorkSpaceAreaSection("arNone", "secLost", "Lost")
        r.AddWorkSpaceAreaSectionItem("secLost", "itLost", "Lost")
        r.ShowLeftPanel(False)
        Dim area = r.getWorkSpaceArea("arMail")
        Assert.Equal("~/images/mail.gif", area.ImageUrl)
        Dim item = area.Sections.Single().Items.Single()
        Assert.Equal({"itInbox", "secBox", "open('in');", "~/Inbox.aspx"}, {item.ID, item.SectionID, item.ClientClick, item.NavigateUrl})
        Assert.Null(r.getAreaSection("secLost"))
        Assert.False(r.MasterWorkSpace.ShowLeftPanel)
        ' Removing an unknown area does nothing, and removal also ignores case.
        r.RemoveWorkSpaceArea("nothing")
        r.RemoveWorkSpaceArea("ARMAIL")
        Assert.Empty(r.MasterWorkSpace.Areas)
    End Sub

    Public Shared Sub RenderPageRibbon()
        Dim r = PageRibbon()
        ' RemoveTab hides the tab, and RibbonHTML leaves hidden tabs out.
        r.RemoveTab("tabView")
        HttpContext.Current.Response.Write(r.RibbonHTML)
    End Sub

    <Fact>
    Public Sub RibbonHtmlRendersTheVisibleLiveRibbon()
        ' Run under WebHost so "~/images/save.gif" renders as "/images/save.gif".
        Dim html = WebHost.Run(AddressOf RenderPageRibbon)
        Assert.Contains("id=""ribbon_btnSave""", html)
        Assert.Contains("src=""/images/save.gif""", html)
        Assert.Contains("onclick=""window.print();""", html)
        Assert.Contains(">Bold</span>", html)
        Assert.Contains("id=""ribbon_txtFind""", html)
        Assert.DoesNotContain("btnZoom", html)
        Assert.DoesNotContain("tabView", html)
    End Sub

    <Fact>
    Public Sub ZonesGalleryExtrasAndExtraControls()
        Dim r = PageRibbon()
        ' The markup length is saved so Substring can isolate what the new zone adds.
        Dim html = r.MasterHTML.Length
        ' A new zone first closes the open zone's Content and GroupZone tags, as the StartsWith
        ' check shows.
        r.AddZone("grpStyle", "fonts", "Fonts")
        r.AddButton("fonts", "btnFont", "Font", ButtonSize:=Size.Small)
        ' bShowRedStar puts a red asterisk after the label text.
        r.AddDropDownList("cboSize", "fonts", 40, LabelText:="Size", bShowRedStar:=True)
        r.AddGalleryExtraItem("btnMore", "galStyles", "More", ButtonSize:=Size.Large)
        ' IDs come from the label with spaces removed ("Pass Word" gives lblPassWord and
        ' txtPassWord). True selects password mode, and "Secret" becomes the tooltip.
        Dim pwd = r.ExtraControlsAreaAddTextBox("Pass Word", 80, "Secret", True)
        Assert.Equal({"zone_grpStyle", "zone_fonts"}, r.GetGroup("grpStyle").Zones.Select(Function(z) z.ID))
        Assert.Equal("btnFont", r.GetZone("zone_fonts").Content(0).ID)
        Assert.Contains("Size <span style=color:red;>*</span>", r.RibbonHTML)
        Assert.IsType(Of OfficeWebUI.Ribbon.LargeItem)(r.GetGallery("galStyles").ExtraItems.Single())
        Assert.Equal({"lblPassWord", "txtPassWord"}, r.MasterRibbon.ExtraControlsArea.Select(Function(c) c.ID))
        Assert.Equal(System.Web.UI.WebControls.TextBoxMode.Password, pwd.TextMode)
        Assert.StartsWith("</Content>" & vbCrLf & "</OfficeWebUI:GroupZone>" & vbCrLf & "<OfficeWebUI:GroupZone ID=""zone_fonts""", r.MasterHTML.Substring(html))
        Assert.Contains("<asp:TextBox ID=""txtPassWord"" runat=""server"" visible=""true"" width=""80px"" textmode=""Password"" Tooltip=""Secret"">", r.MasterHTML)
    End Sub

    <Fact>
    Public Sub PermissionsTurnButtonsOff()
        Dim r = NewRibbon()
        ' With permissions on, only buttons named in the ";" list stay enabled. This is visible in
        ' the live item, the markup and the rendered span.
        r.UsePermissions = True
        r.Permissions = "btnOpen;btnSave"
        r.AddRibbonContext("ctx", "", True)
        r.AddTab("ctx", "tab", "Tab")
        r.AddGroup("tab", "grp", "Group", GroupEnd:=False)
        Dim save As OfficeWebUI.Ribbon.MediumItem = r.AddButton("grp", "btnSave", "Save")
        Dim del As OfficeWebUI.Ribbon.MediumItem = r.AddButton("grp", "btnDelete", "Delete")
        Assert.True(save.Enabled)
        Assert.False(del.Enabled)
        Assert.Contains("ID=""btnDelete"" Text=""Delete"" runat=""server"" Enabled=""false""", r.MasterHTML)
        Assert.Contains("disabled", r.RibbonHTML.Split({"<span"}, StringSplitOptions.None).Single(Function(s) s.Contains("btnDelete")))
    End Sub

    ''' <summary>The lines in MasterPermissions, run as an application runs them, build the
    ''' permissions tree: tab, group, button.</summary>
    <Fact>
    Public Sub PermissionLinesBuildTheTree()
        Dim r = NewRibbon()
        r.AddRibbonContext("ctx", "", True)
        r.AddTab("ctx", "tabHome", "Home")
        ' AddCat creates the group under the tab, as GetGroup confirms.
        r.AddCat("grpEdit", "tabHome", "Edit")
        r.AddButton("grpEdit", "btnSave", "Save")
        Assert.NotNull(r.GetGroup("grpEdit"))
        Dim tree As New FineUI.Tree
        ' Each line of MasterPermissions is a VB call; RunLine replays it against the tree.
        For Each line In Split(r.MasterPermissions.Trim, vbCrLf)
            RunLine(line, tree)
        Next
        Dim tab = tree.Nodes.Cast(Of FineUI.TreeNode).Single()
        Assert.Equal("Home", tab.Text)
        Dim grp = tab.Nodes.Cast(Of FineUI.TreeNode).Single()
        Assert.Equal({"grpedit", "Edit"}, {grp.NodeID, grp.Text})
        ' And, not AndAlso: all three flags are evaluated and must all be True.
        Assert.True(grp.Expanded And grp.EnableCheckBox And grp.AutoPostBack)
        Assert.Equal("btnsave", grp.Nodes.Cast(Of FineUI.TreeNode).Single().NodeID)
    End Sub

    ''' <summary>Calls "clsFineUI.TreeView.Method(treePermissions, args)" late-bound, the way
    ''' VB binds it, with named arguments first as VB passes them.</summary>
    Private Shared Sub RunLine(ByVal line As String, ByVal tree As FineUI.Tree)
        ' Takes the method name and the raw argument text of one call line. Arguments are split on
        ' ", ", so a quoted value containing ", " would split.
        Dim m = Text.RegularExpressions.Regex.Match(line, "^clsFineUI\.TreeView\.(\w+)\((.*)\)$")
        Assert.True(m.Success, line)
        Dim named As New List(Of Object), names As New List(Of String), positional As New List(Of Object)
        For Each part In Split(m.Groups(2).Value, ", ")
            Dim name As String = Nothing
            ' For a named argument, the name is the text before ":", and the Substring drops the
            ' name and ":=".
            If part.Contains(":=") Then name = part.Split(":"c)(0) : part = part.Substring(name.Length + 2)
            Dim value As Object
            If part = "treePermissions" Then
                value = tree
            ElseIf part.StartsWith("""") Then
                value = part.Trim(""""c)
            ElseIf part.StartsWith("FineUI.Icon.") Then
                ' "FineUI.Icon." is 12 characters, so Substring(12) leaves the enum member name.
                value = [Enum].Parse(GetType(FineUI.Icon), part.Substring(12))
            Else
                ' Any other text must be True or False; Boolean.Parse throws otherwise.
                value = Boolean.Parse(part)
            End If
            If name Is Nothing Then positional.Add(value) Else named.Add(value) : names.Add(name)
        Next
        ' Calls the Shared method with no instance. Named values go first because the names array
        ' matches the leading arguments. The return value is ignored.
        NewLateBinding.LateCall(Nothing, GetType(clsFineUI.TreeView), m.Groups(1).Value, named.Concat(positional).ToArray, names.ToArray, Nothing, Nothing, True)
    End Sub

    <Fact>
    Public Sub ShowTabScriptsAndRemoveTabHides()
        Dim r = PageRibbon()
        ' ShowTab adds one init script to the manager.
        r.ShowTab("tabView")
        Assert.Equal("OfficeWebUI.Ribbon.ShowTab('tabView');", r.MasterManager.InitScripts.Single())
        r.RemoveTab("tabHome")
        ' An unknown tab is ignored, and the known tab is hidden rather than removed.
        r.RemoveTab("tabNone")
        Assert.False(r.GetTab("tabHome").Visible)
    End Sub

    <Fact>
    Public Sub UnknownIdsAddNothing()
        Dim r = PageRibbon()
        ' The snapshots show that calls with unknown parent IDs change neither the markup nor the
        ' permission lines.
        Dim html = r.MasterHTML, permissions = r.MasterPermissions
        Assert.Null(r.GetTab("tabNone"))
        Assert.Null(r.GetGallery("giBold"))
        Assert.Null(r.AddButton("grpNone", "btnX", "X"))
        Assert.Null(r.AddTextBox("txtX", "grpNone", 10))
        r.AddTab("ctxNone", "tabX", "X")
        r.AddGroup("tabNone", "grpX", "X")
        r.AddGalleryItem("galNone", "giX", "X", "")
        Assert.Equal(html, r.MasterHTML)
        Assert.Equal(permissions, r.MasterPermissions)
        Assert.Null(r.GetTab("tabX"))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheRibbonButKeepsMarkup()
        Dim r = PageRibbon()
        Dim html = r.MasterHTML, permissions = r.MasterPermissions
        r.Permissions = "btnSave"
        r.AddWorkSpaceArea("ar", "Area")
        r.ExtraControlsAreaAddTextBox("User Name", 80)
        ' Clear empties the live ribbon, menus, extra controls, areas and permissions. MasterHTML
        ' keeps everything written before, and MasterPermissions is unchanged.
        r.Clear()
        Assert.Empty(r.MasterRibbon.Contexts)
        Assert.Empty(r.ApplicationMenu.MenuItems)
        Assert.Empty(r.MasterRibbon.ExtraControlsArea)
        Assert.Empty(r.MasterWorkSpace.Areas)
        Assert.Equal("", r.Permissions)
        Assert.Null(r.GetTab("tabHome"))
        Assert.StartsWith(html, r.MasterHTML)
        Assert.Equal(permissions, r.MasterPermissions)
    End Sub

    <Fact>
    Public Sub ClicksRaiseTheRibbonsEvents()
        Dim r = PageRibbon()
        Dim clicked As New List(Of String)
        AddHandler r.ButtonClick, Sub(id, text) clicked.Add(id & "=" & text)
        AddHandler r.TabClick, Sub(id, text) clicked.Add(id & "=" & text)
        AddHandler r.GroupClick, Sub(id, text) clicked.Add(id & "=" & text)
        For Each id In {"btnZoom", "tabHome", "grpStyle"}
            ' getRibbonItem returns the control, and raising its postback event stands in for a
            ' click. Each handler receives the item's ID and text, in click order.
            CType(r.MasterRibbon.getRibbonItem(Of System.Web.UI.Control)(id), System.Web.UI.IPostBackEventHandler).RaisePostBackEvent("")
        Next
        Assert.Equal({"btnZoom=Zoom", "tabHome=Home", "grpStyle=Styles"}, clicked)
    End Sub
End Class
