Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports OfficeWebUI
Imports OfficeWebUI.Ribbon
Imports OfficeWebUI.Workspace
''' <summary>
''' Holds references to host controls plus three text buffers (MasterHTML, MasterPermissions,
''' Permissions) and per-size arrays that keep every created item reachable; instances carry state
''' between calls, so one instance should build one ribbon in order.
''' </summary>
Public Class clsOfficeRibbon
    ''' <summary>
    ''' Live ribbon searched by every tab, group, zone, context and item lookup; Clear and every
    ''' ribbon Add method dereference it directly, so it must be assigned first.
    ''' </summary>
    Private _MasterRibbon As OfficeWebUI.OfficeRibbon
    ''' <summary>
    ''' Workspace whose Areas collection the area and section methods scan and modify; Clear and
    ''' ShowLeftPanel also require it to be set.
    ''' </summary>
    Private _MasterWorkSpace As OfficeWebUI.OfficeWorkspace
    ''' <summary>
    ''' Used only by ShowTab, which queues a client init script through it.
    ''' </summary>
    Private _MasterManager As OfficeWebUI.Manager
    Private _MasterMsgBox As OfficeWebUI.OfficeMessageBox
    ''' <summary>
    ''' Accumulated markup text; starts empty, grows with each setter and Add call, and is not
    ''' emptied by Clear.
    ''' </summary>
    Private _MasterHTML As String = ""
    ''' <summary>
    ''' The VB literal of four quote marks is a single double-quote character, used by QuoteString
    ''' to wrap attribute values.
    ''' </summary>
    Private Quote As String = """"
    Private _MasterPermissions As String = ""
    ''' <summary>
    ''' Image URLs are built as ImagesFolder &amp; name &amp; ImageSuffix with no separator, so a
    ''' name of "/save" gives "~/images/save.gif" while "save" gives "~/imagessave.gif".
    ''' </summary>
    Public ImagesFolder As String = "~/images"
    Public ImageSuffix As String = ".gif"
    ''' <summary>
    ''' Permissions start switched off, so ButtonEnabled returns True for every button until
    ''' UsePermissions is set.
    ''' </summary>
    Sub New()
        MyClass.AddBackSlash = True
        MyClass.HelpURL = ""
        _UsePermissions = False
        _Permissions = ""
    End Sub
    Public Property MasterRibbon() As OfficeWebUI.OfficeRibbon
        Get
            Return _MasterRibbon
        End Get
        Set(ByVal value As OfficeWebUI.OfficeRibbon)
            _MasterRibbon = value
        End Set
    End Property
    Public Property MasterWorkSpace() As OfficeWebUI.OfficeWorkspace
        Get
            Return _MasterWorkSpace
        End Get
        Set(ByVal value As OfficeWebUI.OfficeWorkspace)
            _MasterWorkSpace = value
        End Set
    End Property
    Public Property MasterManager() As OfficeWebUI.Manager
        Get
            Return _MasterManager
        End Get
        Set(ByVal value As OfficeWebUI.Manager)
            _MasterManager = value
        End Set
    End Property
    Public Property MasterMsgBox() As OfficeWebUI.OfficeMessageBox
        Get
            Return _MasterMsgBox
        End Get
        Set(ByVal value As OfficeWebUI.OfficeMessageBox)
            _MasterMsgBox = value
        End Set
    End Property
    Public Property MasterHTML() As String
        Get
            Return _MasterHTML
        End Get
        Set(ByVal value As String)
            _MasterHTML = value
        End Set
    End Property
    Protected Sub SearchMethod(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    ''' <summary>
    ''' Resets all item counters to 0 and their arrays to a single slot at index 0, which the Add
    ''' helpers never fill because they increment before storing. It then empties the live workspace
    ''' areas, ribbon contexts, backstage pages, menu items and extra controls, and blanks
    ''' Permissions. UsePermissions, MasterHTML and MasterPermissions keep their values.
    ''' MasterWorkSpace and MasterRibbon must already be assigned.
    ''' </summary>
    Public Sub Clear()
        buttonLTotal = 0
        buttonMTotal = 0
        buttonSTotal = 0

        buttonDDLTotal = 0
        buttonDDMTotal = 0
        buttonDDSTotal = 0

        tabTotal = 0
        groupTotal = 0

        ' ReDim x(0) leaves one element, so after Clear the first added item lands at index 1.
        ReDim buttonL(buttonLTotal)
        ReDim buttonM(buttonMTotal)
        ReDim buttonS(buttonSTotal)

        ReDim buttonDDL(buttonDDLTotal)
        ReDim buttonDDM(buttonDDMTotal)
        ReDim buttonDDS(buttonDDSTotal)

        ReDim buttonTab(tabTotal)
        ReDim buttonGroup(groupTotal)
        MasterWorkSpace.Areas.Clear()
        MasterRibbon.Contexts.Clear()
        MasterRibbon.ApplicationMenu.BackstagePages.Clear()
        MasterRibbon.ApplicationMenu.MenuItems.Clear()
        MasterRibbon.ExtraControlsArea.Clear()
        MyClass.Permissions = ""
    End Sub
    ''' <summary>
    ''' Inline-styled asterisk that AddTextBox and AddDropDownList append to a label when
    ''' bShowRedStar is True.
    ''' </summary>
    Private Function RedStar() As String
        Return "<span style=color:red;>*</span>"
    End Function
    ''' <summary>
    ''' Wraps the value unchanged in double quotes, e.g. Save becomes "Save", for use as an
    ''' attribute value in MasterHTML.
    ''' </summary>
    Private Function QuoteString(ByVal Value As String) As String
        Return Quote & Value & Quote
    End Function
    ''' <summary>
    ''' These ribbon setters write the live property and append an attribute to MasterHTML. They
    ''' belong after OfficeRibbonStart and before ApplicationMenuStart, while the ribbon's opening
    ''' tag is still unclosed. Getters read straight from MasterRibbon.
    ''' </summary>
    Public Property HelpButtonClientClick() As String
        Get
            Return MasterRibbon.HelpButtonClientClick
        End Get
        Set(ByVal value As String)
            MasterRibbon.HelpButtonClientClick = value
            ' Each assignment appends again, so setting the property twice writes the attribute
            ' twice in the markup.
            MasterHTML &= " HelpButtonClientClick=" & QuoteString(value)
        End Set
    End Property
    Public Property ExtraText() As String
        Get
            Return MasterRibbon.ExtraText
        End Get
        Set(ByVal value As String)
            MasterRibbon.ExtraText = value
            MasterHTML &= " ExtraText=" & QuoteString(value)
        End Set
    End Property

    Public Property ShowHelpButton() As Boolean
        Get
            Return MasterRibbon.ShowHelpButton
        End Get
        Set(ByVal value As Boolean)
            MasterRibbon.ShowHelpButton = value
            ' Lower-case text is written to match markup style: True becomes
            ' ShowHelpButton="true".
            MasterHTML &= " ShowHelpButton=" & QuoteString(IIf(value = True, "true", "false"))
        End Set
    End Property
    Public Property ApplicationMenuText() As String
        Get
            Return MasterRibbon.ApplicationMenuText
        End Get
        Set(ByVal value As String)
            MasterRibbon.ApplicationMenuText = value
            MasterHTML &= " ApplicationMenuText=" & QuoteString(value)
        End Set
    End Property

    ''' <summary>
    ''' Creates a backstage page bound to a user control path and adds it to the application menu.
    ''' The self-closing tag it writes is meant to sit between BackstagePagesStart and
    ''' BackstagePagesEnd.
    ''' </summary>
    Public Sub AddBackStage(ByVal ID As String, ByVal Text As String, ByVal UserControl As String)
        Dim p As New OfficeWebUI.Ribbon.BackstagePage
        With p
            .ID = ID
            .Text = Text
            .UserControl = UserControl
        End With
        MasterRibbon.ApplicationMenu.BackstagePages.Add(p)
        MasterHTML &= "<OfficeWebUI:BackstagePage ID=" & QuoteString(ID) & " runat=" & QuoteString("server") & " Text=" & QuoteString(Text) & " UserControl=" & QuoteString(UserControl) & "/>" & vbCrLf

    End Sub
    Public Property ApplicationMenuType() As OfficeWebUI.ApplicationMenuType
        Get
            Return MasterRibbon.ApplicationMenuType
        End Get
        Set(ByVal value As OfficeWebUI.ApplicationMenuType)
            MasterRibbon.ApplicationMenuType = value
            ' Enum ToString writes the member name, not its number.
            MasterHTML &= " ApplicationMenuType=" & QuoteString(value.ToString)
        End Set
    End Property


    Public Property EnableViewState() As Boolean
        Get
            Return MasterRibbon.EnableViewState
        End Get
        Set(ByVal value As Boolean)
            MasterRibbon.EnableViewState = value
            MasterHTML &= " EnableViewState=" & QuoteString(IIf(value = True, "true", "false"))
        End Set
    End Property
    Public Property ApplicationMenuColor() As String
        Get
            Return MasterRibbon.ApplicationMenuColor
        End Get
        Set(ByVal value As String)
            MasterRibbon.ApplicationMenuColor = value
            MasterHTML &= " ApplicationMenuColor=" & QuoteString(value)
        End Set
    End Property
    Public Property ShowToggleButton() As Boolean
        Get
            Return MasterRibbon.ShowToggleButton
        End Get
        Set(ByVal value As Boolean)
            MasterRibbon.ShowToggleButton = value
            MasterHTML &= " ShowToggleButton=" & QuoteString(IIf(value = True, "true", "false"))
        End Set
    End Property

    ''' <summary>
    ''' BackstagePagesStart and the other Start and End pairs below only write wrapper tags and
    ''' touch no live control, so they must be paired by the caller.
    ''' </summary>
    Public Sub BackstagePagesStart()
        MasterHTML &= "<BackstagePages>" & vbCrLf
    End Sub
    Public Sub ExtraControlsAreaStart()
        MasterHTML &= "<ExtraControlsArea>" & vbCrLf
    End Sub
    Public Sub ExtraControlsAreaEnd()
        MasterHTML &= "</ExtraControlsArea>" & vbCrLf
    End Sub
    Public Sub BackstagePagesEnd()
        MasterHTML &= "</BackstagePages>" & vbCrLf
    End Sub
    ''' <summary>
    ''' Leaves the opening tag without its closing "&gt;" so the property setters can append
    ''' attributes; ApplicationMenuStart supplies the "&gt;".
    ''' </summary>
    Public Sub OfficeRibbonStart(ByVal RibbonName As String)
        MasterHTML &= "<OfficeWebUI:OfficeRibbon ID=" & QuoteString(RibbonName) & " runat=" & QuoteString("server")
    End Sub
    ''' <summary>
    ''' Writes an unclosed opening tag with a trailing space for the caller to complete; AddGroup
    ''' writes its own full opening tag instead.
    ''' </summary>
    Public Sub RibbonGroupStart()
        MasterHTML &= "<OfficeWebUI:RibbonGroup "
    End Sub
    ''' <summary>
    ''' Closes, in order, the zone's Content and GroupZone, then Zones and the RibbonGroup, which
    ''' matches the four openers AddGroup writes.
    ''' </summary>
    Public Sub RibbonGroupEnd()
        GroupZoneEnd()
        MasterHTML &= "</Zones>" & vbCrLf
        MasterHTML &= "</OfficeWebUI:RibbonGroup>" & vbCrLf
    End Sub

    Public Sub ContextsStart()
        MasterHTML &= "<Contexts>" & vbCrLf
    End Sub
    Public Sub ContextsEnd()
        MasterHTML &= "</Contexts>" & vbCrLf
    End Sub

    Public Sub OfficeRibbonEnd()
        MasterHTML &= "</OfficeWebUI:OfficeRibbon>"
    End Sub

    ''' <summary>
    ''' The leading "&gt;" closes the ribbon's opening tag begun by OfficeRibbonStart, so it must be
    ''' called once, after the last ribbon attribute setter.
    ''' </summary>
    Public Sub ApplicationMenuStart()
        MasterHTML &= ">" & vbCrLf
        MasterHTML &= "<ApplicationMenu>" & vbCrLf
    End Sub

    Public Sub MenuItemsStart()
        MasterHTML &= "<MenuItems>" & vbCrLf
    End Sub
    Public Sub MenuItemsEnd()
        MasterHTML &= "</MenuItems>" & vbCrLf
    End Sub
    Public Sub ApplicationMenuEnd()
        MasterHTML &= "</ApplicationMenu>" & vbCrLf
    End Sub

    ''' <summary>
    ''' Image URL and client click are set only when their strings are non-empty, so defaults leave
    ''' the library's own values.
    ''' </summary>
    Public Sub AddApplicationMenuItem(ByVal MenuID As String, ByVal MenuText As String, Optional ByVal MenuImage As String = "", Optional ByVal MenuClickEvent As String = "")
        Dim p As New OfficeWebUI.Ribbon.AppMenuItem
        With p
            .ID = MenuID
            If Len(MenuImage) > 0 Then .ImageUrl = ImagesFolder & MenuImage & ImageSuffix
            .Text = MenuText
            If Len(MenuClickEvent) > 0 Then .ClientClick = MenuClickEvent
        End With
        MasterRibbon.ApplicationMenu.MenuItems.Add(p)
        MasterHTML &= "<OfficeWebUI:AppMenuItem runat=" & QuoteString("server") & " Text=" & QuoteString(MenuText) & " ImageUrl=" & QuoteString(p.ImageUrl) & "/>" & vbCrLf
    End Sub
    ''' <summary>
    ''' Adds the area only to the live workspace; no markup is written for workspace changes.
    ''' </summary>
    Public Sub AddWorkSpaceArea(ByVal AreaID As String, ByVal AreaText As String, Optional ByVal AreaImage As String = "")
        Dim p As New OfficeWebUI.Workspace.Area
        With p
            .ID = AreaID
            If Len(AreaImage) > 0 Then .ImageUrl = ImagesFolder & AreaImage & ImageSuffix
            .Text = AreaText
        End With

        MasterWorkSpace.Areas.Add(p)


    End Sub
    ''' <summary>
    ''' Relies on getWorkSpaceArea setting the shared areaFound flag; an unknown ID leaves the
    ''' workspace unchanged.
    ''' </summary>
    Public Sub RemoveWorkSpaceArea(ByVal AreaID As String)
        Dim p As New OfficeWebUI.Workspace.Area
        p = getWorkSpaceArea(AreaID)
        If areaFound = True Then
            MasterWorkSpace.Areas.Remove(p)
        End If
    End Sub
    Public ReadOnly Property ApplicationMenu() As OfficeWebUI.Ribbon.RibbonMenu
        Get
            Return MasterRibbon.ApplicationMenu
        End Get
    End Property
    ''' <summary>
    ''' GetTab and the following Get functions pass the ID straight to the ribbon's lookups. GetZone
    ''' therefore needs the full zone ID including the "zone_" prefix that AddGroup and AddZone add.
    ''' </summary>
    Public Function GetTab(ByVal tabID As String) As OfficeWebUI.Ribbon.RibbonTab
        Return MasterRibbon.getRibbonTab(tabID)
    End Function
    Public Function GetGroup(ByVal groupID As String) As OfficeWebUI.Ribbon.RibbonGroup
        Return MasterRibbon.getRibbonGroup(groupID)
    End Function
    Public Function GetZone(ByVal zoneID As String) As OfficeWebUI.Ribbon.GroupZone
        Return MasterRibbon.getGroupZone(zoneID)

    End Function
    Public Function GetContext(ByVal contextID As String) As OfficeWebUI.Ribbon.RibbonContext
        Return MasterRibbon.getRibbonContext(contextID)

    End Function
    Public Function GetGallery(ByVal galleryID As String) As OfficeWebUI.Ribbon.Gallery
        Return MasterRibbon.getRibbonItem(Of OfficeWebUI.Ribbon.Gallery)(galleryID)
    End Function
    Public Function GetGalleryItem(ByVal galleryItemID As String) As OfficeWebUI.Ribbon.GalleryItem
        Return MasterRibbon.getRibbonItem(Of OfficeWebUI.Ribbon.GalleryItem)(galleryItemID)
    End Function

    ''' <summary>
    ''' Matches IDs case-insensitively and returns the first hit. It sets areaFound to True only on
    ''' a match, so callers check the flag rather than the return value, which is Nothing when no
    ''' area matches.
    ''' </summary>
    Public Function getWorkSpaceArea(ByVal AreaID As String) As Area
        areaFound = False
        For Each p As Area In MasterWorkSpace.Areas

            If LCase(p.ID) = LCase(AreaID) Then
                areaFound = True
                Return p

            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Scans every section of every area and returns the first case-insensitive ID match, setting
    ''' sectionFound. A section with the same ID in a later area is never reached.
    ''' </summary>
    Public Function getAreaSection(ByVal SectionID As String) As Section
        sectionFound = False
        For Each p As Area In MasterWorkSpace.Areas
            For Each q As Section In p.Sections

                If LCase(q.ID) = LCase(SectionID) Then
                    sectionFound = True
                    Return q

                End If

            Next
            If sectionFound = True Then Exit For
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the item fully before looking up its section; if getAreaSection finds no match,
    ''' sectionFound stays False and the item is discarded without error.
    ''' </summary>
    Public Sub AddWorkSpaceAreaSectionItem(ByVal SectionID As String, ByVal ItemID As String, ByVal ItemText As String, Optional ByVal ItemImage As String = "", _
        Optional ByVal ClientClick As String = "", Optional ByVal NavigateTo As String = "")

        Dim se As New OfficeWebUI.Workspace.Section
        Dim i As New OfficeWebUI.Workspace.Item
        With i
            .ID = ItemID
            .Text = ItemText
            ' The item records its section ID as given, not the matched section's casing.
            .SectionID = SectionID
            If Len(ClientClick) > 0 Then .ClientClick = ClientClick
            If Len(ItemImage) > 0 Then .ImageUrl = ImagesFolder & ItemImage & ImageSuffix
            If Len(NavigateTo) > 0 Then .NavigateUrl = NavigateTo
        End With
        se = getAreaSection(SectionID)
        If sectionFound = True Then
            se.Items.Add(i)
        End If
        
    End Sub
    ''' <summary>
    ''' Returns the ribbon's SelectTabID as held on the server side.
    ''' </summary>
    Public Function ActiveTab() As String
        Return MasterRibbon.SelectTabID
    End Function

    ''' <summary>
    ''' The section is attached only when getWorkSpaceArea finds the area; otherwise nothing is
    ''' added.
    ''' </summary>
    Public Sub AddWorkSpaceAreaSection(ByVal AreaID As String, ByVal SectionID As String, ByVal SectionText As String)
        Dim a As New OfficeWebUI.Workspace.Area
        Dim s As New OfficeWebUI.Workspace.Section
        With s
            .Text = SectionText
            .ID = SectionID
            .AreaID = AreaID
        End With
        a = getWorkSpaceArea(AreaID)
        If areaFound = True Then
            a.Sections.Add(s)
        End If
    End Sub
    ''' <summary>
    ''' Places a gallery in the zone that AddGroup names "zone_" &amp; GroupID, e.g. GroupID
    ''' "styles" looks up "zone_styles".
    ''' </summary>
    Public Sub AddGallery(ByVal GroupID As String, ByVal GalleryID As String, Optional ByVal GalleryItemsPerLine As Integer = 4, Optional ByVal GalleryItemsToShow As Integer = 3)
        Dim g As New OfficeWebUI.Ribbon.Gallery
        Dim gz As New OfficeWebUI.Ribbon.GroupZone
        gz = MasterRibbon.getGroupZone("zone_" & GroupID)
        ' TypeName of Nothing returns the string "Nothing", which is how a failed lookup is
        ' detected here and in the other Add methods.
        If TypeName(gz) = "Nothing" Then Exit Sub

        With g
            .ID = GalleryID
            .ItemsPerLine = GalleryItemsPerLine
            .ItemsToShow = GalleryItemsToShow
            .Visible = True
        End With

        gz.Content.Add(g)
        ' The opening tag is left open with its defaults shown as ItemsPerLine="4" and
        ' ItemsToShow="3"; GalleryItemsStart/End and GalleryExtraItemsStart/End wrap the children
        ' written next.
        MasterHTML &= "<OfficeWebUI:Gallery ID=" & QuoteString(g.ID) & " runat=" & QuoteString("server") & " ItemsPerLine=" & QuoteString(g.ItemsPerLine) _
                                & " Visible=" & QuoteString(g.Visible.ToString.ToLower) & " ItemsToShow=" & QuoteString(g.ItemsToShow) & ">" & vbCrLf
    End Sub
    Public Sub GalleryItemsStart()
        MasterHTML &= "<Items>" & vbCrLf
    End Sub
    Public Sub GalleryItemsEnd()
        MasterHTML &= "</Items>" & vbCrLf
    End Sub

    Public Sub GalleryExtraItemsStart()
        MasterHTML &= "<ExtraItems>" & vbCrLf
    End Sub
    Public Sub GalleryExtraItemsEnd()
        MasterHTML &= "</ExtraItems>" & vbCrLf
    End Sub
    Public Sub AddGalleryItem(ByVal GalleryID As String, ByVal GalleryItemID As String, ByVal GalleryItemText As String, _
                              ByVal GalleryItemImage As String, Optional ByVal GalleryItemToolTip As String = "", _
                              Optional ByVal GalleryItemNavigateTo As String = "", Optional ByVal GalleryItemSelected As Boolean = False, _
                              Optional ByVal GalleryClickEvent As String = "")

        ' Adds one item to the Gallery
        Dim gi As New OfficeWebUI.Ribbon.GalleryItem
        Dim g As New OfficeWebUI.Ribbon.Gallery
        ' The gallery is found by ID anywhere in the ribbon, so AddGallery must have run first; an
        ' unknown ID ends the call.
        g = MasterRibbon.getRibbonItem(Of OfficeWebUI.Ribbon.Gallery)(GalleryID)
        If TypeName(g) = "Nothing" Then Exit Sub

        With gi
            .ID = GalleryItemID
            If Len(GalleryItemImage) > 0 Then .ImageUrl = ImagesFolder & GalleryItemImage & ImageSuffix

            If Len(GalleryItemNavigateTo) > 0 Then .NavigateUrl = GalleryItemNavigateTo
            .Selected = GalleryItemSelected
            .Text = GalleryItemText
            ' The tooltip is built as bold text, a line break and the extra text: Text "Red" with
            ' tooltip "Fill" gives "<b>Red</b><br>Fill".
            .Tooltip = "<b>" & .Text & "</b><br>" & GalleryItemToolTip
            .Visible = True
            If Len(GalleryClickEvent) > 0 Then .ClientClick = GalleryClickEvent
        End With
        
        g.Items.Add(gi)
        ' Every attribute is written even when unset, in which case the unset value is rendered as
        ' an empty quoted string.
        MasterHTML &= "<OfficeWebUI:GalleryItem ID=" & QuoteString(gi.ID) & " Text=" & QuoteString(gi.Text) & " runat=" & QuoteString("server") _
                            & " Visible=" & QuoteString(gi.Visible.ToString.ToLower) & " ImageURL=" & QuoteString(gi.ImageUrl) & " NavigateUrl=" & QuoteString(gi.NavigateUrl) _
                            & " ClientClick=" & QuoteString(gi.ClientClick) & " Selected=" & QuoteString(gi.Selected.ToString.ToLower) & " Tooltip=" & QuoteString(gi.Tooltip) & "/>" & vbCrLf

    End Sub
    ''' <summary>
    ''' Queues a client script that runs at page init: TabID "home" yields
    ''' OfficeWebUI.Ribbon.ShowTab('home');. The ID is placed inside single quotes unchanged.
    ''' </summary>
    Public Sub ShowTab(ByVal TabID As String)
        MasterManager.AddInitScript("OfficeWebUI.Ribbon.ShowTab('" & TabID & "');")

    End Sub
    Public Sub GroupsStart()
        MasterHTML &= "<Groups>" & vbCrLf
    End Sub
    Public Sub GroupsEnd()
        MasterHTML &= "</Groups>" & vbCrLf
    End Sub
    Public Sub RibbonTabStart()
        MasterHTML &= "<OfficeWebUI:RibbonTab "
    End Sub
    Public Sub RibbonTabEnd()
        MasterHTML &= "</OfficeWebUI:RibbonTab>" & vbCrLf
    End Sub
    ''' <summary>
    ''' Hides the tab instead of removing it; any exception, such as the lookup yielding Nothing for
    ''' an unknown ID, is swallowed, so the call has no effect then.
    ''' </summary>
    Public Sub RemoveTab(ByVal TabID As String)
        Try
            MasterRibbon.getRibbonTab(TabID).Visible = False
        Catch ex As Exception

        End Try

    End Sub

  
    ''' <summary>
    ''' Requires an existing context, normally created by AddRibbonContext; otherwise it returns
    ''' without adding anything.
    ''' </summary>
    Public Sub AddTab(ByVal ContextID As String, ByVal TabID As String, ByVal TabText As String, Optional ByVal TabImage As String = "", Optional ByVal TabVisible As Boolean = True, Optional ByVal TabURL As String = "", Optional ByVal TabClickEvent As String = "")
        Dim c As New OfficeWebUI.Ribbon.RibbonContext
        c = MasterRibbon.getRibbonContext(ContextID)
        If TypeName(c) = "Nothing" Then Exit Sub

        ' The counter is incremented before storing, so the first tab after Clear goes into index
        ' 1 and index 0 stays empty.
        tabTotal = tabTotal + 1
        ReDim Preserve buttonTab(tabTotal)

        buttonTab(tabTotal) = New OfficeWebUI.Ribbon.RibbonTab
        With buttonTab(tabTotal)
            .ID = TabID
            .Text = TabText
            If Len(TabImage) > 0 Then .ImageUrl = ImagesFolder & TabImage & ImageSuffix
            .Visible = TabVisible
            ' ClientClick and NavigateUrl are assigned even when empty, unlike the image, which is
            ' set only when a name is given.
            .ClientClick = TabClickEvent
            .NavigateUrl = TabURL


        End With

        c.Tabs.Add(buttonTab(tabTotal))
        ' Server clicks on the tab go to TbClick, which re-raises them as TabClick with the tab's
        ' ID and text.
        AddHandler buttonTab(tabTotal).Click, AddressOf TbClick

        MasterHTML &= "<OfficeWebUI:RibbonTab ID=" & QuoteString(TabID) & " runat=" & QuoteString("server") & " Text=" & QuoteString(TabText) _
        & " ImageUrl=" & QuoteString(buttonTab(tabTotal).ImageUrl) & " Visible=" & QuoteString(TabVisible.ToString.ToLower) & " ClientClick=" & QuoteString(TabClickEvent) _
        & " NavigateUrl=" & QuoteString(TabURL) & ">" & vbCrLf
        ' Opens Groups for the groups AddGroup writes next; GroupsEnd and RibbonTabEnd close the
        ' tab.
        MasterHTML &= "<Groups>" & vbCrLf

        ' Appends a top-level permissions tree node per tab, keyed by TabID; AddGroup adds child
        ' nodes under that key and AddButton adds its own under GroupID.
        MasterPermissions &= "clsFineUI.TreeView.AddItem(treePermissions, " & clsDL.QuoteString(TabID) & ", " & clsDL.QuoteString(TabText) & ", FineUI.Icon.Folder, True, True, True)" & vbCrLf

    End Sub
    Public Sub AddRibbonContext(ByVal ContextID As String, Optional ByVal ContextText As String = "", Optional ByVal ContextVisible As Boolean = False, Optional ByVal ContextColor As String = "transparent")
        ' This is for context tabs (special Tabs like the ones that add information to tables etc)

        Dim t As New OfficeWebUI.Ribbon.RibbonContext
        t = MasterRibbon.getRibbonContext(ContextID)
        ' An existing context with this ID is reused and overwritten; otherwise a new one is
        ' created.
        If TypeName(t) = "Nothing" Then t = New OfficeWebUI.Ribbon.RibbonContext
        With t
            .ID = ContextID
            .Text = ContextText
            .ContextColor = ContextColor
            .Visible = ContextVisible
            ' A hidden context gets empty text, and since the markup reads t.Text, the written
            ' Text attribute is empty too.
            If ContextVisible = False Then .Text = ""
        End With
        MasterRibbon.Contexts.Add(t)
        MasterHTML &= "<OfficeWebUI:RibbonContext ID=" & QuoteString(ContextID) & " runat=" & QuoteString("server") _
          & " ContextColor=" & QuoteString(t.ContextColor) & " Text=" & QuoteString(t.Text) & " Visible=" & QuoteString(t.Visible.ToString.ToLower) & ">" & vbCrLf
        ' Opens Tabs for the AddTab calls that follow; TabsEnd and RibbonContextEnd close it.
        MasterHTML &= "<Tabs>" & vbCrLf


    End Sub
    Public Sub RibbonContextStart()
        MasterHTML &= "<OfficeWebUI:RibbonContext "
    End Sub
    Public Sub TabsStart()
        MasterHTML &= "<Tabs>" & vbCrLf
    End Sub
    Public Sub TabsEnd()
        MasterHTML &= "</Tabs>" & vbCrLf
    End Sub
    Public Sub RibbonContextEnd()
        MasterHTML &= "</OfficeWebUI:RibbonContext>" & vbCrLf
    End Sub
    ''' <summary>
    ''' Creates a drop-down ribbon item of the chosen size in the group's zone, stores it in that
    ''' size's array, writes a self-closing tag and returns the control.
    ''' </summary>
    Public Function AddDropDownButton(ByVal ButtonID As String, ByVal GroupID As String, ByVal ButtonText As String, Optional ByVal ButtonImage As String = "", Optional ByVal ButtonToolTip As String = "", Optional ByVal ButtonSize As ButtonSizeEnum = ButtonSizeEnum.Medium, Optional ByVal ButtonClickEvent As String = "") As Object
        'Adds a menu button. When these buttons are clicked they open up a new menu
        Dim gz As New OfficeWebUI.Ribbon.GroupZone
        gz = MasterRibbon.getGroupZone("zone_" & GroupID)
        ' Returns Nothing when the group has no "zone_" zone.
        If TypeName(gz) = "Nothing" Then Return Nothing
        ' A size outside the three enum values matches Case Else and the function returns Nothing
        ' without adding anything.
        Select Case ButtonSize
            Case ButtonSizeEnum.Large
                buttonDDLTotal += 1

                ReDim Preserve buttonDDL(buttonDDLTotal)

                buttonDDL(buttonDDLTotal) = New OfficeWebUI.Ribbon.LargeItemDropDown

                With buttonDDL(buttonDDLTotal)
                    .ID = ButtonID
                    .Text = ButtonText
                    .Visible = True

                    If Len(ButtonImage) > 0 Then .ImageUrl = ImagesFolder & ButtonImage & ImageSuffix
                    .Tooltip = ButtonToolTip
                End With
                gz.Content.Add(buttonDDL(buttonDDLTotal))
                MasterHTML &= "<OfficeWebUI:LargeItemDropDown ID=" & QuoteString(buttonDDL(buttonDDLTotal).ID) & " Text=" & QuoteString(buttonDDL(buttonDDLTotal).Text) & " runat=" & QuoteString("server") & " Visible=" & QuoteString(buttonDDL(buttonDDLTotal).Visible.ToString.ToLower) & " ImageURL=" & QuoteString(buttonDDL(buttonDDLTotal).ImageUrl) & " Tooltip=" & QuoteString(buttonDDL(buttonDDLTotal).Tooltip) & "/>" & vbCrLf
                Return buttonDDL(buttonDDLTotal)
            Case ButtonSizeEnum.Medium
                'Medium 
                buttonDDMTotal += 1

                ReDim Preserve buttonDDM(buttonDDMTotal)

                buttonDDM(buttonDDMTotal) = New OfficeWebUI.Ribbon.MediumItemDropDown

                With buttonDDM(buttonDDMTotal)
                    .ID = ButtonID
                    .Text = ButtonText
                    .Visible = True

                    If Len(ButtonImage) > 0 Then .ImageUrl = ImagesFolder & ButtonImage & ImageSuffix
                    .Tooltip = ButtonToolTip
                End With
                gz.Content.Add(buttonDDM(buttonDDMTotal))
                MasterHTML &= "<OfficeWebUI:MediumItemDropDown ID=" & QuoteString(buttonDDM(buttonDDMTotal).ID) & " Text=" & QuoteString(buttonDDM(buttonDDMTotal).Text) & " runat=" & QuoteString("server") & " Visible=" & QuoteString(buttonDDM(buttonDDMTotal).Visible.ToString.ToLower) & " ImageURL=" & QuoteString(buttonDDM(buttonDDMTotal).ImageUrl) & " Tooltip=" & QuoteString(buttonDDM(buttonDDMTotal).Tooltip) & "/>" & vbCrLf
                Return buttonDDM(buttonDDMTotal)
            Case ButtonSizeEnum.Small
                'small
                buttonDDSTotal += 1

                ReDim Preserve buttonDDS(buttonDDSTotal)

                buttonDDS(buttonDDSTotal) = New OfficeWebUI.Ribbon.SmallItemDropDown

                With buttonDDS(buttonDDSTotal)
                    .ID = ButtonID
                    .Text = ButtonText
                    .Visible = True

                    If Len(ButtonImage) > 0 Then .ImageUrl = ImagesFolder & ButtonImage & ImageSuffix
                    .Tooltip = ButtonToolTip
                End With
                gz.Content.Add(buttonDDS(buttonDDSTotal))
                MasterHTML &= "<OfficeWebUI:SmallItemDropDown ID=" & QuoteString(buttonDDS(buttonDDSTotal).ID) & " Text=" & QuoteString(buttonDDS(buttonDDSTotal).Text) & " runat=" & QuoteString("server") & " Visible=" & QuoteString(buttonDDS(buttonDDSTotal).Visible.ToString.ToLower) & " ImageURL=" & QuoteString(buttonDDS(buttonDDSTotal).ImageUrl) & " Tooltip=" & QuoteString(buttonDDS(buttonDDSTotal).Tooltip) & "/>" & vbCrLf
                Return buttonDDS(buttonDDSTotal)
            Case Else
                'Nothing


        End Select

    End Function
    ''' <summary>
    ''' Adds a plain button of the given size to the group's zone, or a drop-down button when
    ''' ButtonMore is True, and returns the created control as Object.
    ''' </summary>
    Public Function AddButton(ByVal GroupID As String, ByVal ButtonID As String, ByVal ButtonText As String, Optional ByVal ButtonImage As String = "", Optional ByVal ButtonMore As Boolean = False, Optional ByVal ButtonToolTip As String = "", Optional ByVal ButtonNavigateTo As String = "", Optional ByVal ButtonSize As ButtonSizeEnum = ButtonSizeEnum.Medium, Optional ByVal ButtonClickEvent As String = "") As Object
        'medium button has a max. text of 8 for single line (for the extra small tab) .
        If ButtonMore = True Then ' This is for a button with a dropdown list
            ' Note the argument order here: AddDropDownButton takes ButtonID before GroupID.
            Return AddDropDownButton(ButtonID, GroupID, ButtonText, ButtonImage, ButtonToolTip, ButtonSize)
        Else
            Dim gz As New OfficeWebUI.Ribbon.GroupZone
            gz = MasterRibbon.getGroupZone("zone_" & GroupID)
            If TypeName(gz) = "Nothing" Then Return Nothing
            ' One permissions child node is appended under GroupID as soon as the zone is found,
            ' before the size is examined.
            MasterPermissions &= "clsFineUI.TreeView.AddChildItem(treePermissions, " & clsDL.QuoteString(GroupID) & ", " & clsDL.QuoteString(ButtonID) & ", " & clsDL.QuoteString(ButtonText) & ", " & clsDL.QuoteString(ButtonImage) & ", " & clsDL.QuoteString("") & ", False, True, True)" & vbCrLf
            Select Case ButtonSize
                Case ButtonSizeEnum.Large
                    Dim p As OfficeWebUI.Ribbon.LargeItem
                    ' The helper creates, registers and writes markup for the item; only attaching
                    ' it to the zone happens here.
                    p = AddLargeItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)

                    gz.Content.Add(p)
                    Return p
                Case ButtonSizeEnum.Medium
                    Dim p As OfficeWebUI.Ribbon.MediumItem
                    p = AddMediumItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)

                    gz.Content.Add(p)
                    Return p
                Case ButtonSizeEnum.Small
                    'small
                    Dim p As OfficeWebUI.Ribbon.SmallItem
                    p = AddSmallItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)

                    gz.Content.Add(p)
                    Return p


                Case Else
                    'Nothing

            End Select
        End If
    End Function
    ''' <summary>
    ''' Inserts a literal line break into the live zone only; no markup text is written.
    ''' </summary>
    Public Sub AddLineBreak(ByVal GroupID As String)
        Dim gz As New OfficeWebUI.Ribbon.GroupZone
        gz = MasterRibbon.getGroupZone("zone_" & GroupID)
        If TypeName(gz) = "Nothing" Then Exit Sub

        Dim lt As New LiteralControl
        lt = New LiteralControl("<br />")
        gz.Content.Add(lt)
    End Sub
    ''' <summary>
    ''' Same as AddLineBreak but inserts a horizontal rule.
    ''' </summary>
    Public Sub AddHeader(ByVal GroupID As String)
        Dim gz As New OfficeWebUI.Ribbon.GroupZone
        gz = MasterRibbon.getGroupZone("zone_" & GroupID)
        If TypeName(gz) = "Nothing" Then Exit Sub

        Dim lt As New LiteralControl
        lt = New LiteralControl("<hr />")
        gz.Content.Add(lt)
    End Sub
    ''' <summary>
    ''' Puts a one-row table into the group's zone with an optional label cell of LabelWidth pixels
    ''' and a cell holding the text box. It returns the text box so the caller can read or bind it;
    ''' nothing is written to MasterHTML.
    ''' </summary>
    Public Function AddTextBox(ByVal TxtBoxName As String, ByVal GroupID As String, ByVal TxtBoxWidth As Int32, Optional ByVal TxtBoxToolTip As String = "",
                               Optional ByVal TxtIsPassword As Boolean = False, Optional ByVal LabelText As String = "", Optional ByVal ShowLabel As Boolean = True,
                               Optional ByVal TxtBoxHeight As Int32 = 16, Optional ByVal bShowRedStar As Boolean = False, Optional ByVal LabelWidth As Integer = 60) As TextBox
        'sets a standard textbox

        Dim gz As New OfficeWebUI.Ribbon.GroupZone
        gz = MasterRibbon.getGroupZone("zone_" & GroupID)
        If TypeName(gz) = "Nothing" Then Return Nothing
        ' LabelText "Name" with the star becomes "Name " plus the red asterisk span; this must
        ' happen before the label text is set below.
        If bShowRedStar Then LabelText = LabelText & " " & RedStar()
        Dim txtbox As New TextBox

        With txtbox
            .Width = TxtBoxWidth
            .Height = TxtBoxHeight
            .Visible = True
            .ID = TxtBoxName
            .ToolTip = TxtBoxToolTip
            If TxtIsPassword Then .TextMode = TextBoxMode.Password

        End With
        Dim tb As New Table
        Dim tc As TableCell
        Dim tr As New TableRow
        If ShowLabel Then
            Dim lbl As New Label
            With lbl
                ' Trims the label text and pads it with one space on each side.
                .Text = " " & LabelText.Trim & " "
                .EnableTheming = True
                .Visible = True
            End With
            tc = New TableCell

            tc.Width = LabelWidth

            tc.Controls.Add(lbl)
            tr.Cells.Add(tc)
        End If
        tc = New TableCell
        tc.Controls.Add(txtbox)
        tr.Cells.Add(tc)
        tb.Rows.Add(tr)
        gz.Content.Add(tb)

        Return txtbox

    End Function
    ''' <summary>
    ''' Same table layout as AddTextBox but with a drop-down list in the second cell and no password
    ''' option.
    ''' </summary>
    Public Function AddDropDownList(ByVal TxtBoxName As String, ByVal GroupID As String, ByVal TxtBoxWidth As Int32, Optional ByVal TxtBoxToolTip As String = "",
                               Optional ByVal LabelText As String = "", Optional ByVal ShowLabel As Boolean = True,
                               Optional ByVal TxtBoxHeight As Int32 = 16, Optional ByVal bShowRedStar As Boolean = False, Optional ByVal LabelWidth As Integer = 60) As System.Web.UI.WebControls.DropDownList
        'sets a standard dropdown list

        Dim gz As New OfficeWebUI.Ribbon.GroupZone
        gz = MasterRibbon.getGroupZone("zone_" & GroupID)
        If TypeName(gz) = "Nothing" Then Return Nothing
        If bShowRedStar Then LabelText = LabelText & " " & RedStar()
        Dim ddl As New System.Web.UI.WebControls.DropDownList

        With ddl
            .Width = TxtBoxWidth
            .Height = TxtBoxHeight
            .Visible = True
            .ID = TxtBoxName
            .ToolTip = TxtBoxToolTip


        End With
        Dim tb As New Table
        Dim tc As TableCell
        Dim tr As New TableRow
        If ShowLabel Then
            Dim lbl As New Label
            With lbl
                .Text = " " & LabelText.Trim & " "
                .EnableTheming = True
                .Visible = True
            End With
            tc = New TableCell

            tc.Width = LabelWidth

            tc.Controls.Add(lbl)
            tr.Cells.Add(tc)
        End If
        tc = New TableCell
        tc.Controls.Add(ddl)
        tr.Cells.Add(tc)
        tb.Rows.Add(tr)
        gz.Content.Add(tb)

        Return ddl

    End Function
    ''' <summary>
    ''' Adds a label and a text box to the ribbon's extra controls area and writes markup for both.
    ''' Their IDs come from the caption with spaces removed: "User Name" gives lblUserName and
    ''' txtUserName.
    ''' </summary>
    Public Function ExtraControlsAreaAddTextBox(ByVal ID As String, ByVal Width As Int32, Optional ByVal ToolTip As String = "",
                                    Optional ByVal IsPassword As Boolean = False) As TextBox
        'It adds it straight into extra controls in the top right of the ribbon.

        Dim txt As New TextBox
        Dim myLabel As New Label
        With myLabel
            .ID = "lbl" & Replace(ID, " ", "")
            .Text = ID
            ' The label shows the raw caption, and its tooltip bolds that caption.
            .ToolTip = "<b>" & .Text & "</b><br>" & ToolTip
            .Visible = True
        End With
        MasterRibbon.ExtraControlsArea.Add(myLabel)

        MasterHTML &= "<asp:Label ID=" & QuoteString("lbl" & Replace(ID, " ", "")) & " Text=" & QuoteString(ID) & " Visible=" & QuoteString("true") & " runat=" & QuoteString("server") & " Tooltip=" & QuoteString(ToolTip) & "></asp:Label>" & vbCrLf


        txt = New TextBox
        With txt
            .Width = Width
            .Visible = True
            .ID = "txt" & Replace(ID, " ", "")
            ' The text box tooltip bolds its prefixed ID (e.g. txtUserName), not the caption.
            .ToolTip = "<b>" & .ID & "</b><br>" & ToolTip
            If IsPassword Then .TextMode = TextBoxMode.Password
        End With
        MasterRibbon.ExtraControlsArea.Add(txt)
        ' Width is written in pixels and textmode as the enum name, so it reads SingleLine or
        ' Password.
        MasterHTML &= "<asp:TextBox ID=" & QuoteString("txt" & Replace(ID, " ", "")) & " runat=" & QuoteString("server") & " visible=" & QuoteString("true") & " width=" & QuoteString(Width.ToString & "px") & " textmode=" & QuoteString(txt.TextMode.ToString) & " Tooltip=" & QuoteString(ToolTip) & "></asp:TextBox>" & vbCrLf
        Return txt

    End Function
    ''' <summary>
    ''' Creates a button through the size helpers and adds it to the Items of a parent item found by
    ''' ID.
    ''' </summary>
    Public Sub AddButtonMenu(ByVal ButtonID As String, ByVal ParentButtonID As String, ByVal ButtonText As String, Optional ByVal ButtonImage As String = "", Optional ByVal ButtonMore As Boolean = False, Optional ByVal ButtonToolTip As String = "", Optional ByVal ButtonNavigateTo As String = "", Optional ByVal ButtonSize As ButtonSizeEnum = ButtonSizeEnum.Medium, Optional ByVal ButtonClickEvent As String = "")

        Dim b As Object
        ' The parent is searched as a LargeItem and held as Object, so the Items.Add calls below
        ' are bound at run time and need the lookup to have returned an object.
        b = MasterRibbon.getRibbonItem(Of OfficeWebUI.Ribbon.LargeItem)(ParentButtonID)

        Select Case ButtonSize
            Case ButtonSizeEnum.Large
                Dim p As OfficeWebUI.Ribbon.LargeItem
                p = AddLargeItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)
                b.Items.Add(p)

            Case ButtonSizeEnum.Medium
                'Medium 
                Dim p As OfficeWebUI.Ribbon.MediumItem
                p = AddMediumItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)
                b.Items.Add(p)


            Case ButtonSizeEnum.Small
                Dim p As OfficeWebUI.Ribbon.SmallItem
                p = AddSmallItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)
                b.Items.Add(p)



        End Select


    End Sub
    ''' <summary>
    ''' Sizes map to the Large, Medium and Small item classes chosen in AddButton,
    ''' AddDropDownButton, AddButtonMenu and AddGalleryExtraItem.
    ''' </summary>
    Public Enum ButtonSizeEnum As Int32
        'Uses ribbon derived clases
        Small = 0
        Medium = 1
        Large = 2


    End Enum
    ''' <summary>
    ''' Raised from ButtClick, GrpClick and TbClick with the sender's ID and text, so the host
    ''' handles clicks without knowing the individual controls.
    ''' </summary>
    Public Event ButtonClick(ByVal ButtonID As String, ByVal ButtonText As String)
    Public Event GroupClick(ByVal GroupID As String, ByVal GroupText As String)
    Public Event TabClick(ByVal TabID As String, ByVal TabText As String)
    ''' <summary>
    ''' Renders the live ribbon control tree to HTML through an HtmlTextWriter; this reflects the
    ''' controls themselves and is independent of the MasterHTML text.
    ''' </summary>
    Public ReadOnly Property RibbonHTML() As String
        Get
            Dim sb As New System.Text.StringBuilder
            Dim sw As New System.IO.StringWriter(sb)
            Dim hw As New System.Web.UI.HtmlTextWriter(sw)
            MasterRibbon.RenderControl(hw)
            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Counts of plain items per size; each equals the highest filled index in its array, since
    ''' index 0 is left empty.
    ''' </summary>
    Private buttonLTotal, buttonMTotal, buttonSTotal As Integer
    Private buttonL() As OfficeWebUI.Ribbon.LargeItem
    Private buttonM() As OfficeWebUI.Ribbon.MediumItem
    Private buttonS() As OfficeWebUI.Ribbon.SmallItem

    'Ribbon menu buttons
    Private buttonDDLTotal, buttonDDMTotal, buttonDDSTotal As Integer
    ''' <summary>
    ''' Drop-down items per size, grown one slot at a time by AddDropDownButton with the same
    ''' indexing as the plain arrays.
    ''' </summary>
    Private buttonDDL() As OfficeWebUI.Ribbon.LargeItemDropDown
    Private buttonDDM() As OfficeWebUI.Ribbon.MediumItemDropDown
    Private buttonDDS() As OfficeWebUI.Ribbon.SmallItemDropDown



    ''' <summary>
    ''' Set by getWorkSpaceArea and getAreaSection and read right after those calls by the area and
    ''' section methods; they hold only the result of the most recent lookup.
    ''' </summary>
    Private areaFound As Boolean
    Private sectionFound As Boolean

    ''' <summary>
    ''' Tab count and array grown by AddTab; both are reset by Clear.
    ''' </summary>
    Private tabTotal As Integer
    Private buttonTab() As OfficeWebUI.Ribbon.RibbonTab
    Private groupTotal As Integer
    Private buttonGroup() As OfficeWebUI.Ribbon.RibbonGroup
    Public Property UsePermissions() As Boolean
        Get
            Return _UsePermissions
        End Get
        Set(ByVal value As Boolean)
            _UsePermissions = value
        End Set
    End Property
    Private _UsePermissions As Boolean

    ''' <summary>
    ''' Accumulated lines of tree-building code that name a treePermissions tree: one AddItem line
    ''' per tab and AddChildItem lines for groups and plain buttons.
    ''' </summary>
    Public Property MasterPermissions() As String
        Get
            Return _MasterPermissions
        End Get
        Set(ByVal value As String)
            _MasterPermissions = value
        End Set
    End Property
    ''' <summary>
    ''' Delimited list searched by ButtonEnabled with ";" as separator; only consulted when
    ''' UsePermissions is True.
    ''' </summary>
    Public Property Permissions() As String
        Get
            Return _Permissions
        End Get
        Set(ByVal value As String)
            _Permissions = value
        End Set
    End Property
    Private _Permissions As String

    ''' <summary>
    ''' With permissions off every button is enabled; otherwise the button is enabled only when
    ''' clsDL.MvSearch finds btnID in Permissions.
    ''' </summary>
    Private Function ButtonEnabled(ByVal btnID As String) As Boolean
        If UsePermissions = False Then Return True
        Dim iPos As Int32 = clsDL.MvSearch(Permissions, btnID, ";")
        ' A position of 0 from clsDL.MvSearch is taken as not listed, so the button is created but
        ' disabled.
        If iPos = 0 Then Return False
        Return True

    End Function
    ''' <summary>
    ''' Creates a large item, stores it at the next index of buttonL, applies the permission check,
    ''' wires its click and writes a self-closing tag. The caller attaches the returned control to a
    ''' zone, gallery or parent item.
    ''' </summary>
    Private Function AddLargeItem(ByVal ButtonID As String, ByVal ButtonText As String, Optional ByVal ButtonImage As String = "", Optional ByVal ButtonMore As Boolean = False, Optional ByVal ButtonToolTip As String = "", Optional ByVal ButtonNavigateTo As String = "", Optional ByVal ButtonClickEvent As String = "") As OfficeWebUI.Ribbon.LargeItem

        buttonLTotal += 1
        ReDim Preserve buttonL(buttonLTotal)
        buttonL(buttonLTotal) = New OfficeWebUI.Ribbon.LargeItem
        With buttonL(buttonLTotal)
            .ID = ButtonID
            .Text = ButtonText
            .Visible = True
            ' Enabled is decided here at creation, so Permissions and UsePermissions must be set
            ' before buttons are added.
            .Enabled = ButtonEnabled(ButtonID)
            If Len(ButtonImage) > 0 Then .ImageUrl = ImagesFolder & ButtonImage & ImageSuffix

            If Len(ButtonNavigateTo) > 0 Then .NavigateUrl = ButtonNavigateTo
            ' Tooltip is the bold button text, a line break and the tooltip text, e.g.
            ' "<b>Save</b><br>Save the file".
            .Tooltip = "<b>" & .Text & "</b><br>" & ButtonToolTip
            If Len(ButtonClickEvent) > 0 Then .ClientClick = ButtonClickEvent

        End With
        ' Server clicks reach ButtClick, which raises ButtonClick with this item's ID and text.
        AddHandler buttonL(buttonLTotal).Click, AddressOf ButtClick
        MasterHTML &= "<OfficeWebUI:LargeItem ID=" & QuoteString(buttonL(buttonLTotal).ID) & " Text=" & QuoteString(buttonL(buttonLTotal).Text) & " runat=" & QuoteString("server") & " Enabled=" & QuoteString(buttonL(buttonLTotal).Enabled.ToString.ToLower) & " Visible=" & QuoteString(buttonL(buttonLTotal).Visible.ToString.ToLower) & " ImageURL=" & QuoteString(buttonL(buttonLTotal).ImageUrl) & " NavigateUrl=" & QuoteString(buttonL(buttonLTotal).NavigateUrl) & " Tooltip=" & QuoteString(buttonL(buttonLTotal).Tooltip) & " ClientClick=" & QuoteString(buttonL(buttonLTotal).ClientClick) & "/>" & vbCrLf
        Return buttonL(buttonLTotal)
    End Function
    ''' <summary>
    ''' Same steps as AddLargeItem, for medium items stored in buttonM.
    ''' </summary>
    Private Function AddMediumItem(ByVal ButtonID As String, ByVal ButtonText As String, Optional ByVal ButtonImage As String = "", Optional ByVal ButtonMore As Boolean = False, Optional ByVal ButtonToolTip As String = "", Optional ByVal ButtonNavigateTo As String = "", Optional ByVal ButtonClickEvent As String = "") As OfficeWebUI.Ribbon.MediumItem

        buttonMTotal += 1
        ReDim Preserve buttonM(buttonMTotal)
        buttonM(buttonMTotal) = New OfficeWebUI.Ribbon.MediumItem
        With buttonM(buttonMTotal)
            .ID = ButtonID
            .Text = ButtonText
            .Visible = True
            .Enabled = ButtonEnabled(ButtonID)
            If Len(ButtonImage) > 0 Then .ImageUrl = ImagesFolder & ButtonImage & ImageSuffix

            If Len(ButtonNavigateTo) > 0 Then .NavigateUrl = ButtonNavigateTo
            .Tooltip = "<b>" & .Text & "</b><br>" & ButtonToolTip
            If Len(ButtonClickEvent) > 0 Then .ClientClick = ButtonClickEvent

        End With
        AddHandler buttonM(buttonMTotal).Click, AddressOf ButtClick
        MasterHTML &= "<OfficeWebUI:MediumItem ID=" & QuoteString(buttonM(buttonMTotal).ID) & " Text=" & QuoteString(buttonM(buttonMTotal).Text) & " runat=" & QuoteString("server") & " Enabled=" & QuoteString(buttonM(buttonMTotal).Enabled.ToString.ToLower) & " Visible=" & QuoteString(buttonM(buttonMTotal).Visible.ToString.ToLower) & " ImageURL=" & QuoteString(buttonM(buttonMTotal).ImageUrl) & " NavigateUrl=" & QuoteString(buttonM(buttonMTotal).NavigateUrl) & " Tooltip=" & QuoteString(buttonM(buttonMTotal).Tooltip) & " ClientClick=" & QuoteString(buttonM(buttonMTotal).ClientClick) & "/>" & vbCrLf
        Return buttonM(buttonMTotal)
    End Function
    ''' <summary>
    ''' Same steps as AddLargeItem, for small items stored in buttonS.
    ''' </summary>
    Private Function AddSmallItem(ByVal ButtonID As String, ByVal ButtonText As String, Optional ByVal ButtonImage As String = "", Optional ByVal ButtonMore As Boolean = False, Optional ByVal ButtonToolTip As String = "", Optional ByVal ButtonNavigateTo As String = "", Optional ByVal ButtonClickEvent As String = "") As OfficeWebUI.Ribbon.SmallItem

        buttonSTotal += 1
        ReDim Preserve buttonS(buttonSTotal)
        buttonS(buttonSTotal) = New OfficeWebUI.Ribbon.SmallItem
        With buttonS(buttonSTotal)
            .ID = ButtonID
            .Text = ButtonText
            .Visible = True
            .Enabled = ButtonEnabled(ButtonID)
            If Len(ButtonImage) > 0 Then .ImageUrl = ImagesFolder & ButtonImage & ImageSuffix

            If Len(ButtonNavigateTo) > 0 Then .NavigateUrl = ButtonNavigateTo
            .Tooltip = "<b>" & .Text & "</b><br>" & ButtonToolTip
            If Len(ButtonClickEvent) > 0 Then .ClientClick = ButtonClickEvent

        End With
        AddHandler buttonS(buttonSTotal).Click, AddressOf ButtClick

        MasterHTML &= "<OfficeWebUI:SmallItem ID=" & QuoteString(buttonS(buttonSTotal).ID) & " Text=" & QuoteString(buttonS(buttonSTotal).Text) & " runat=" & QuoteString("server") & " Enabled=" & QuoteString(buttonS(buttonSTotal).Enabled.ToString.ToLower) & " Visible=" & QuoteString(buttonS(buttonSTotal).Visible.ToString.ToLower) & " ImageURL=" & QuoteString(buttonS(buttonSTotal).ImageUrl) & " NavigateUrl=" & QuoteString(buttonS(buttonSTotal).NavigateUrl) & " Tooltip=" & QuoteString(buttonS(buttonSTotal).Tooltip) & " ClientClick=" & QuoteString(buttonS(buttonSTotal).ClientClick) & "/>" & vbCrLf

        Return buttonS(buttonSTotal)
    End Function
    ''' <summary>
    ''' The gallery is found by ID anywhere in the ribbon; an unknown ID ends the call. Unlike
    ''' AddButton, no permissions line is appended for these items.
    ''' </summary>
    Public Sub AddGalleryExtraItem(ByVal ButtonID As String, ByVal GalleryID As String, ByVal ButtonText As String, Optional ByVal ButtonImage As String = "", Optional ByVal ButtonMore As Boolean = False, Optional ByVal ButtonToolTip As String = "", Optional ByVal ButtonNavigateTo As String = "", Optional ByVal ButtonSize As ButtonSizeEnum = ButtonSizeEnum.Medium, Optional ByVal ButtonClickEvent As String = "")
        ' this function creates a button and then adds it to Gallery extra Items.

        Dim g As New OfficeWebUI.Ribbon.Gallery
        g = MasterRibbon.getRibbonItem(Of OfficeWebUI.Ribbon.Gallery)(GalleryID)
        If TypeName(g) = "Nothing" Then Exit Sub


        Select Case ButtonSize
            Case ButtonSizeEnum.Large
                Dim p As OfficeWebUI.Ribbon.LargeItem
                p = AddLargeItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)
                g.ExtraItems.Add(p)

            Case ButtonSizeEnum.Medium
                'Medium 
                Dim p As OfficeWebUI.Ribbon.MediumItem
                p = AddMediumItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)
                g.ExtraItems.Add(p)

            Case ButtonSizeEnum.Small
                Dim p As OfficeWebUI.Ribbon.SmallItem
                p = AddSmallItem(ButtonID, ButtonText, ButtonImage, ButtonMore, ButtonToolTip, ButtonNavigateTo, ButtonClickEvent)
                g.ExtraItems.Add(p)

        End Select
    End Sub
    ''' <summary>
    ''' The sender is late bound, so any control with id and text members can be routed here.
    ''' </summary>
    Public Sub ButtClick(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent ButtonClick(sender.id, sender.text)

    End Sub

    Public Sub GrpClick(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent GroupClick(sender.id, sender.text)

    End Sub
    Public Sub TbClick(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TabClick(sender.id, sender.text)

    End Sub
    
    '-------------------------------------------
    Public Property AddBackSlash() As Boolean
        Get
            Return _AddBackSlash
        End Get
        Set(ByVal value As Boolean)
            _AddBackSlash = value
        End Set
    End Property
    Private _AddBackSlash As Boolean
    '-------------------------------------------
    Public Property HelpURL() As String
        Get
            Return _HelpURL
        End Get
        Set(ByVal value As String)
            _HelpURL = value
        End Set
    End Property
    Private _HelpURL As String

    ''' <summary>
    ''' Takes GroupID before TabID and always closes the previously open group, passing GroupEnd as
    ''' True to AddGroup.
    ''' </summary>
    Public Sub AddCat(ByVal GroupID As String, ByVal TabID As String, ByVal GroupText As String, Optional ByVal GroupShowExpander As Boolean = False, Optional ByVal GroupToolTip As String = "", Optional ByVal GroupVisible As Boolean = True, Optional ByVal GroupClickEvent As String = Nothing)
        ' this is used when you a aButtonGroup that has no group zone . Note: Instead of used AddBUtton Group you use addButton
        AddGroup(TabID, GroupID, GroupText, GroupShowExpander, GroupToolTip, GroupVisible, GroupClickEvent, True)

    End Sub
    ''' <summary>
    ''' Adds a group to an existing tab, wires its click, appends a permissions node, writes the
    ''' group markup and creates the group's single zone named "zone_" &amp; GroupID.
    ''' </summary>
    Public Sub AddGroup(ByVal TabID As String, ByVal GroupID As String, ByVal GroupText As String, Optional ByVal GroupShowExpander As Boolean = False, Optional ByVal GroupToolTip As String = "", Optional ByVal GroupVisible As Boolean = True, Optional ByVal GroupClickEvent As String = Nothing, Optional ByVal GroupEnd As Boolean = True)

        Dim t As New OfficeWebUI.Ribbon.RibbonTab
        Dim g As New OfficeWebUI.Ribbon.RibbonGroup
        ' An unknown tab ends the call before anything is written.
        t = MasterRibbon.getRibbonTab(TabID)
        If TypeName(t) = "Nothing" Then Exit Sub

        With g
            .ID = GroupID

            ' Len of Nothing is 0, so the default Nothing leaves OnExpanderClick unset.
            If Len(GroupClickEvent) > 0 Then .OnExpanderClick = GroupClickEvent
            .ShowExpander = GroupShowExpander
            .Text = GroupText
            .Visible = GroupVisible

        End With

        t.Groups.Add(g)
        ' Server clicks on the group reach GrpClick, which raises GroupClick.
        AddHandler g.Click, AddressOf GrpClick
        ' Adds the group as a child of its tab's node, matching the parent key written by AddTab.
        MasterPermissions &= "clsFineUI.TreeView.AddChildItem(treePermissions, " & clsDL.QuoteString(TabID) & ", " & clsDL.QuoteString(GroupID) & ", " & clsDL.QuoteString(GroupText) & ", FineUI.Icon.Folder, Expanded:=True, EnableCheckBox:=True, EnablePostBack:=True, AutoPostBack:=True)" & vbCrLf
        ' With GroupEnd True, the closing tags of the previously opened group are written before
        ' this group's opening tags. For the first group after AddTab no group is open yet, and
        ' passing False keeps the tags balanced.
        If GroupEnd = True Then RibbonGroupEnd()
        ' A Nothing click event is written as an empty OnExpanderClick attribute, since Nothing
        ' concatenates as an empty string.
        MasterHTML &= "<OfficeWebUI:RibbonGroup ID=" & QuoteString(GroupID) & " OnExpanderClick=" & QuoteString(GroupClickEvent) & " ShowExpander=" & QuoteString(GroupShowExpander.ToString.ToLower) & " runat=" & QuoteString("server") & " Text=" & QuoteString(GroupText) & " Visible=" & QuoteString(GroupVisible.ToString.ToLower) & ">" & vbCrLf
        MasterHTML &= "<Zones>" & vbCrLf
        Dim gz As New OfficeWebUI.Ribbon.GroupZone
        With gz
            .Text = GroupText
            ' GroupID "edit" yields zone "zone_edit", which AddButton, AddGallery, AddTextBox and
            ' the other zone methods find from the same GroupID.
            .ID = "zone_" & GroupID
            .Visible = GroupVisible
        End With
        g.Zones.Add(gz)
        MasterHTML &= "<OfficeWebUI:GroupZone ID=" & QuoteString(gz.ID) & " runat=" & QuoteString("server") & " Text=" & QuoteString(GroupText) & " Visible=" & QuoteString(GroupVisible.ToString.ToLower) & ">" & vbCrLf
        ' The group's Content is left open so the item tags written by later Add calls land inside
        ' it; RibbonGroupEnd or AddZone closes it.
        MasterHTML &= "<Content>" & vbCrLf

    End Sub
  
    Public Sub ContentStart()
        MasterHTML &= "<Content>" & vbCrLf
    End Sub
    Public Sub GroupZoneStart()
        MasterHTML &= "<OfficeWebUI:GroupZone "
    End Sub
    ''' <summary>
    ''' Closes one zone's Content and GroupZone; RibbonGroupEnd calls it, and AddZone calls it when
    ''' EndZone is True.
    ''' </summary>
    Public Sub GroupZoneEnd()
        MasterHTML &= "</Content>" & vbCrLf
        MasterHTML &= "</OfficeWebUI:GroupZone>" & vbCrLf


    End Sub
    ''' <summary>
    ''' Adds an extra zone to an existing group. Its ID is "zone_" &amp; ZoneID, so buttons reach it
    ''' by passing ZoneID where a GroupID is expected.
    ''' </summary>
    Public Sub AddZone(ByVal GroupID As String, ByVal ZoneID As String, Optional ByVal ZoneText As String = "", Optional ByVal EndZone As Boolean = True)
        Dim g As New OfficeWebUI.Ribbon.RibbonGroup
        Dim gz As New GroupZone
        g = MasterRibbon.getRibbonGroup(GroupID)
        If TypeName(g) = "Nothing" Then Exit Sub
        With gz
            .Text = ZoneText
            .ID = "zone_" & ZoneID
            .Visible = True
        End With
        g.Zones.Add(gz)

        ' a new GroupZone must be created after this too
        If EndZone Then GroupZoneEnd()
        ' The new zone's opening tags follow, leaving its Content open for the items added next.
        MasterHTML &= "<OfficeWebUI:GroupZone ID=" & QuoteString(gz.ID) & " runat=" & QuoteString("server") & " Text=" & QuoteString(ZoneText) & " Visible=" & QuoteString(gz.Visible.ToString.ToLower) & ">" & vbCrLf
        MasterHTML &= "<Content>" & vbCrLf
    End Sub

    ''' <summary>
    ''' Passes the flag straight to the workspace; defaults to showing the panel.
    ''' </summary>
    Public Sub ShowLeftPanel(Optional ByVal Value As Boolean = True)
        MasterWorkSpace.ShowLeftPanel = Value
    End Sub
End Class
