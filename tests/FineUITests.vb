Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

''' <summary>
''' Tests for the clsFineUI and clsDL helpers. Helpers that need a live request are written as
''' Shared Subs and passed to WebHost.Run, and the tests check the returned body and
''' WebHost.Headers. Several helpers keep Shared state: Grid settings, ParentPath, UseSQLCompact,
''' TopMenuVisible and the tree's check keys. Tests that change a flag reset it in a Finally block
''' so the next test starts from the default.
''' </summary>
Public Class FineUITests

    ''' <summary>A page with a server form; Work runs in its Load and the startup scripts render with the form.</summary>
    Public Class TestPage
        Inherits Page
        ''' <summary>
        ''' Shared, so there is one slot for every TestPage. RunPage must assign it before
        ''' ProcessRequest, and a second page started meanwhile would replace it.
        ''' </summary>
        Public Shared Work As Action
        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            ' The form is added in OnInit so it is in the control tree before Load runs Work.
            ' Startup scripts that Work registers render only where a server form exists.
            Controls.Add(New HtmlForm With {.ID = "form1"})
        End Sub
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ' Runs after the base Load, with the form already in place, so any script registered
            ' here is emitted when the form renders.
            Work.Invoke()
        End Sub
    End Class

    ''' <summary>Runs Work inside a page of the current request (which becomes the request's handler).</summary>
    Public Shared Sub RunPage(ByVal work As Action)
        Dim pg As New TestPage
        TestPage.Work = work
        ' Setting Handler first lets code inside Work reach the page through
        ' HttpContext.Current.Handler, as MailAndPageHelpers does with CType.
        HttpContext.Current.Handler = pg
        ' Runs the whole page life cycle synchronously on the current context, so the rendered
        ' page goes into the response that WebHost.Run returns.
        pg.ProcessRequest(HttpContext.Current)
    End Sub

    Public Shared Sub Messages()
        ' Each message helper registers a client script; the assertions below check how the title,
        ' text and extra script are combined.
        RunPage(Sub()
                    clsFineUI.MyMsgBox("Saved", "Record 'one' saved")
                    clsFineUI.MyAlert("Careful", "Disk full", "next();")
                    clsFineUI.MyConfirmation("Delete", "Sure?", "yes();", "no();")
                    clsFineUI.MyInfoBox("Info", "Done", "home.aspx")
                End Sub)
    End Sub

    <Fact>
    Public Sub MessagesRegisterScriptsOnThePage()
        Dim body = WebHost.Run(AddressOf Messages)
        Assert.Contains("/*Information*/ alert(""Saved\nRecord \u0027one\u0027 saved""); ", body)
        Assert.Contains("/*Warning*/ alert(""Careful\nDisk full""); next();", body)
        Assert.Contains("/*Question*/ if (confirm(""Delete\nSure?"")) { yes(); } else { no(); }", body)
        ' MyInfoBox's third argument becomes a client-side redirect.
        Assert.Contains("window.location.href='home.aspx';", body)
    End Sub

    Public Shared Sub Navigation()
        ' The Write on the next line still reaches the body, as the assertions expect, so the
        ' request keeps running after this redirect call.
        clsFineUI.GotoPage("frmList.aspx?id=7", False)
        ' The query holds "name" in lower case, yet "Name" finds it, since QueryString lookups
        ' ignore case. An absent key gives Nothing, which is written as True.
        HttpContext.Current.Response.Write("q=" & clsFineUI.GetQueryValue("Name") & ";missing=" & (clsFineUI.GetQueryValue("none") Is Nothing))
    End Sub

    <Fact>
    Public Sub NavigationRedirectsUnderTheSiteAndReadsTheQuery()
        ' The second argument is the query string that Navigation reads through GetQueryValue.
        Dim body = WebHost.Run(AddressOf Navigation, "name=Ann")
        Assert.Contains("q=Ann;missing=True", body)
        ' The Location header may be absolute or rooted. Either way the page sits directly under
        ' the site root.
        Assert.Matches("Location: (http://[^/]*)?/frmList.aspx\?id=7", WebHost.Headers)

        ' This part needs no request. The window starts hidden, so the first assertion shows that
        ' MessageBox is what makes it visible.
        Dim win As New FineUI.Window With {.Hidden = True}, lbl As New FineUI.Label, img As New FineUI.Image
        Dim yes As New FineUI.Button, no As New FineUI.Button
        ' The AlertIcon value is expected to map to "~/images/alertIcon.gif"; the title and text
        ' go to the window and the label.
        clsFineUI.MessageBox(win, lbl, img, yes, no, "Delete?", "Remove the row", clsFineUI.MessageBoxIcon.AlertIcon, "Go", "Stop")
        Assert.False(win.Hidden)
        Assert.Equal("Delete?", win.Title)
        Assert.Equal("Remove the row", lbl.Text)
        Assert.Equal("~/images/alertIcon.gif", img.ImageUrl)
    End Sub

    ''' <summary>A POST of one file field "upload" (multipart), for a request context of its own.</summary>
    Private Class UploadRequest
        Inherits System.Web.Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' Built once in the constructor and served by several overrides, so Content-Length, total
        ''' length and the preloaded bytes always agree.
        ''' </summary>
        Private ReadOnly Body As Byte()
        ''' <summary>
        ''' Must match both the Content-Type header and the delimiters written into Body, or the
        ''' multipart parser finds no parts.
        ''' </summary>
        Private Const Boundary As String = "XyZ123"
        Public Sub New(ByVal clientName As String, ByVal content As String)
            ' Output goes to a throwaway StringWriter, so nothing written under this context
            ' reaches the response that WebHost returns.
            MyBase.New("run.axd", "", New StringWriter)
            ' Layout: opening delimiter, part headers carrying the client file name exactly as
            ' given (it may be a full path), a blank line, the content, then the closing delimiter
            ' ending in "--".
            Body = Text.Encoding.UTF8.GetBytes("--" & Boundary & vbCrLf &
                "Content-Disposition: form-data; name=""upload""; filename=""" & clientName & """" & vbCrLf &
                "Content-Type: text/plain" & vbCrLf & vbCrLf & content & vbCrLf & "--" & Boundary & "--" & vbCrLf)
        End Sub
        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            ' Only these two known headers are overridden; every other header index falls through
            ' to the base request.
            If index = HeaderContentType Then Return "multipart/form-data; boundary=" & Boundary
            If index = HeaderContentLength Then Return Body.Length.ToString
            Return MyBase.GetKnownRequestHeader(index)
        End Function
        ''' <summary>
        ''' With the whole body preloaded and IsEntireEntityBodyIsPreloaded returning True, the
        ''' runtime builds Request.Files from this array.
        ''' </summary>
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
        Public Overrides Function GetTotalEntityBodyLength() As Integer
            Return Body.Length
        End Function
    End Class

    Public Shared Sub Upload()
        ' The outer context is kept because HttpContext.Current is swapped for each fake upload.
        ' It is restored before writing, so the result lands in the real response.
        Dim outer = HttpContext.Current
        ' MapPath goes through the outer context, and the folder is created up front for
        ' File_Upload to save into.
        Directory.CreateDirectory(outer.Server.MapPath("~/uploads"))
        ' The ID equals the multipart field name "upload", which is how File_Upload finds the
        ' posted part.
        Dim fu As New FineUI.FileUpload With {.ID = "upload"}
        Dim result As New Text.StringBuilder
        ' The client sends a full Windows path. The expected result "/uploads/notes.txt" shows
        ' that only the file-name part is kept.
        HttpContext.Current = New HttpContext(New UploadRequest("C:\Users\ann\notes.txt", "hello upload"))
        result.Append(clsFineUI.File_Upload(fu, "~/uploads") & "|" & clsFineUI.File_Data(fu) & "|")
        ' A file name of ".." is expected to yield an empty result.
        HttpContext.Current = New HttpContext(New UploadRequest("..", "x"))
        result.Append(clsFineUI.File_Upload(fu, "~/uploads") & "|")
        ' An ".ASPX" name in upper case is expected to be refused: the result is empty and
        ' File.Exists is False, so the extension test ignores case.
        HttpContext.Current = New HttpContext(New UploadRequest("page.ASPX", "x"))
        result.Append(clsFineUI.File_Upload(fu, "~/uploads") & File.Exists(outer.Server.MapPath("~/uploads/page.ASPX")) & "|")
        ' An upload with no content is expected to return an empty result and write no file.
        HttpContext.Current = New HttpContext(New UploadRequest("empty.txt", ""))
        result.Append(clsFineUI.File_Upload(fu, "~/uploads") & "|" & File.Exists(outer.Server.MapPath("~/uploads/empty.txt")))
        HttpContext.Current = outer
        outer.Response.Write(result.ToString)
    End Sub

    <Fact>
    Public Sub UploadSavesThePostedFileUnderTheMappedFolder()
        Dim body = WebHost.Run(AddressOf Upload)
        ' Tracing the four appends gives "/uploads/notes.txt|hello upload|" + "|" + "False|" +
        ' "|False", which is the expected string.
        Assert.Equal("/uploads/notes.txt|hello upload||False||False", body)
        ' The saved file sits under WebHost.Folder, so "~" maps to that folder.
        Assert.Equal("hello upload", File.ReadAllText(Path.Combine(WebHost.Folder, "uploads", "notes.txt")))
        ' Full URLs and rooted paths come back from ResolveUrl unchanged.
        Assert.Equal("http://h/x?y", clsFineUI.ResolveUrl("http://h/x?y"))
        Assert.Equal("/abs", clsFineUI.ResolveUrl("/abs"))
    End Sub

    <Fact>
    Public Sub DropDownListsFillSelectAndFind()
        Dim ddl As New FineUI.DropDownList
        ' With no separator given, the items are split on commas.
        clsFineUI.ComboBox.AddItems(ddl, "Red,Green,Blue")
        ' The True argument selects the new item, so SelectedValue becomes its value "C".
        clsFineUI.ComboBox.AddItem(ddl, "Cyan", "C", True)
        Assert.Equal("Red;Green;Blue;Cyan", String.Join(";", ddl.Items.Select(Function(i) i.Text)))
        Assert.Equal("C", ddl.SelectedValue)
        ' Both lookups compare item text without regard to case and return -1 when nothing
        ' matches.
        Assert.Equal(1, clsFineUI.DropListIndex(ddl, "GREEN"))
        Assert.Equal(-1, clsFineUI.DropListIndex(ddl, "Pink"))
        Assert.Equal(2, clsFineUI.ComboBox.FindItem(ddl, "blue"))
        Assert.Equal(-1, clsFineUI.ComboBox.FindItem(ddl, "Pink"))

        ' With separator ";" and False, the four existing items stay, so the count goes from 4 to
        ' 5.
        clsFineUI.ComboBox.AddItems(ddl, "Black", ";", False)
        Assert.Equal(5, ddl.Items.Count)
        ' This overload leaves only the given values, so the earlier five items are gone.
        clsFineUI.ComboBox.AddItems(ddl, True, "x", "y")
        Assert.Equal("x;y", String.Join(";", ddl.Items.Select(Function(i) i.Value)))

        ' AddList replaces the items and appends a "---Select---" entry by default. With False,
        ' the count of 1 shows the list was cleared and no entry added.
        clsFineUI.ComboBox.AddList(ddl, New List(Of String) From {"a", "b"})
        Assert.Equal("a;b;---Select---", String.Join(";", ddl.Items.Select(Function(i) i.Text)))
        clsFineUI.ComboBox.AddList(ddl, New List(Of String) From {"c"}, False)
        Assert.Equal(1, ddl.Items.Count)
        ' BindToList and BindToMV also replace the items and add the placeholder; BindToMV splits
        ' its string on ";".
        clsFineUI.ComboBox.BindToList(ddl, New List(Of String) From {"d"})
        Assert.Equal("d;---Select---", String.Join(";", ddl.Items.Select(Function(i) i.Text)))
        clsFineUI.ComboBox.BindToMV(ddl, "p;q")
        Assert.Equal("p;q;---Select---", String.Join(";", ddl.Items.Select(Function(i) i.Text)))

        clsFineUI.ComboBox.Clear(ddl)
        Assert.Equal(0, ddl.Items.Count)
        ' On an empty list FindItem still returns -1 rather than failing.
        Assert.Equal(-1, clsFineUI.ComboBox.FindItem(ddl, "p"))
    End Sub

    <Fact>
    Public Sub ToolbarsCarryButtonsMenusAndFields()
        Dim tb As New FineUI.Toolbar
        ' Passing True marks the toolbar as a ribbon.
        clsFineUI.ToolBar.Clear(tb, True)
        Assert.True(tb.IsRibbon)
        ' With Icon None, the icon URL is used. Because a target page is given, postback is turned
        ' off and the click navigates and then returns false.
        Dim bt = clsFineUI.ToolBar.AddButton(tb, "save", "Save", FineUI.Icon.None, "save.gif", "Save it", "frmSave.aspx")
        Assert.Equal("save.gif", bt.IconUrl)
        Assert.False(bt.EnablePostBack)
        Assert.Equal("window.location.href = 'frmSave.aspx'; return false", bt.OnClientClick)
        ' A real Icon wins, so the icon URL argument is dropped. With no page but a script,
        ' postback stays on and the script becomes OnClientClick.
        Dim sb = clsFineUI.ToolBar.AddSplitButton(tb, "reports", "Reports", FineUI.Icon.Folder, "ignored.gif", "", "", "go();")
        Assert.Equal(FineUI.Icon.Folder, sb.Icon)
        Assert.Equal("", sb.IconUrl)
        Assert.Equal("go();", sb.OnClientClick)
        Assert.True(sb.EnablePostBack)

        ' Each list entry becomes a MenuHyperLink with ID "menu-" plus the entry, pointing to
        ' frmReports.aspx with the title lower-cased as report and the entry as id.
        clsFineUI.AddSplitButtonMenus(sb, New List(Of String) From {"Jan", "Feb"}, "Sales")
        clsFineUI.ToolBar.AddSubMenuSeparator(sb)
        clsFineUI.ToolBar.AddSubMenu(sb, "new", "New", "frmNew.aspx")
        ' The False argument makes this menu button disabled.
        Dim more = clsFineUI.ToolBar.AddSplitButtonMenuButton(sb, "more", "More", False)
        Dim deep = clsFineUI.ToolBar.AddMenuButtonMenuButton(more, "deep", "Deep", True, FineUI.Icon.None, "", "", "deep();")
        Dim items = sb.Menu.Items
        ' Five items: two report links, the separator, "New" and "More". The nested "Deep" button
        ' sits in "More"'s own menu.
        Assert.Equal(5, items.Count)
        Dim jan = CType(items(0), FineUI.MenuHyperLink)
        Assert.Equal("menu-Jan", jan.ID)
        Assert.Equal("frmReports.aspx?report=sales&id=Jan", jan.NavigateUrl)
        Assert.Equal("window.location.href = 'frmNew.aspx'; return false", CType(items(3), FineUI.MenuButton).OnClientClick)
        Assert.False(more.Enabled)
        Assert.Same(deep, more.Menu.Items(0))
        Assert.Equal("deep();", deep.OnClientClick)

        ' ParentPath is a Shared prefix added to navigation URLs. It is reset in the Finally block
        ' so later tests see "".
        clsFineUI.ParentPath = "~/app/"
        Try
            Dim link = clsFineUI.ToolBar.AddButtonMenuHyperLink(bt, "h1", "Help", "help.aspx")
            clsFineUI.AddMenuHyperLinkButtonMenus(link, New List(Of String) From {"A"}, "Docs")
            Assert.Equal("h1", link.ID)
            ' "~/app/" plus "help.aspx". The report links below get the same prefix.
            Assert.Equal("~/app/help.aspx", link.NavigateUrl)
            Dim sub1 = CType(link.Menu.Items(0), FineUI.MenuHyperLink)
            Assert.Equal("menu-A", sub1.ID)
            Assert.Equal("~/app/frmReports.aspx?report=docs&id=A", sub1.NavigateUrl)
        Finally
            clsFineUI.ParentPath = ""
        End Try

        clsFineUI.ToolBar.AddFill(tb)
        clsFineUI.ToolBar.AddSeparator(tb)
        Assert.Equal("Hello", clsFineUI.ToolBar.AddText(tb, "t1", "Hello").Text)
        clsFineUI.ToolBar.AddDropDownList(tb, "ddl", "Pick", True, 120)
        clsFineUI.ToolBar.AddGroup(tb, "g", "Group", 2)
        Dim txt = clsFineUI.ToolBar.AddTextBox(tb, "name", "Name", "Ann", 150, True, "", FineUI.TextMode.Password, True, "Needed")
        Assert.Equal("Ann", txt.Text)
        Assert.Equal(FineUI.TextMode.Password, txt.TextMode)
        clsFineUI.ToolBar.AddTriggerBox(tb, "find", "Find")
        ' A width of 100 is expected to become 103 on both the upload and the FineUI.Form that
        ' wraps it.
        Dim fu = clsFineUI.ToolBar.AddFileUpload(tb, "fu", "Choose", FineUI.Icon.BulletPage, "none", True, 100, True)
        Assert.Equal(103, CInt(fu.Width.Value))
        Assert.Equal(103, CInt(CType(fu.Parent, FineUI.Form).Width.Value))
        ' The Web_ helpers place plain ASP.NET controls on the toolbar; the file input ends up
        ' inside a ContentPanel.
        Dim wfu = clsFineUI.ToolBar.Web_AddFileUpload(tb, "wfu", "Pick a file")
        Assert.IsType(Of FineUI.ContentPanel)(wfu.Parent)
        Dim wtx = clsFineUI.ToolBar.Web_AddTextBox(tb, "wtx", "Type", 80, WebControls.TextBoxMode.MultiLine)
        Assert.Equal(WebControls.TextBoxMode.MultiLine, wtx.TextMode)
        Assert.Equal(12, tb.Items.Count)

        ' False hides the toolbar. RegionVisible with no flag argument shows a region that starts
        ' hidden.
        clsFineUI.ToolBarVisible(tb, False)
        Assert.True(tb.Hidden)
        Dim rg As New FineUI.Region With {.Hidden = True}
        clsFineUI.RegionVisible(rg)
        Assert.False(rg.Hidden)
    End Sub

    <Fact>
    Public Sub TreesBuildFindEditAndCheckNodes()
        Dim tv As New FineUI.Tree
        ' The Clear calls before and after the test also reset the Shared check-key state, which
        ' is why CheckedKeysValidate is False at the end.
        clsFineUI.TreeView.Clear(tv)
        Try
            ' Keys listed here are checked as matching nodes are added: the Sales node is checked
            ' and HR is not. The unmatched key "x" does nothing.
            clsFineUI.TreeView.SetKeysToCheck("Sales;x")
            ' Node IDs are stored in lower case, so "Sales" becomes "sales".
            Dim root = clsFineUI.TreeView.AddItem(tv, "Sales", "Sales", FineUI.Icon.Folder, True, True, False)
            Assert.Equal("sales", root.NodeID)
            Assert.True(root.Checked)
            ' A string icon name becomes "~/images/<name>.gif".
            Dim hr = clsFineUI.TreeView.AddItem(tv, "HR", "Human", "people", "hr.aspx", False)
            Assert.Equal("~/images/people.gif", hr.IconUrl)
            Assert.Equal("hr.aspx", hr.NavigateUrl)
            Assert.False(hr.Checked)
            ' The parent is found without regard to case, and "jan" is found under the root, so
            ' the search covers every depth.
            Dim jan = clsFineUI.TreeView.AddChildItem(tv, "SALES", "Jan", "January", "cal")
            Assert.Equal("~/images/cal.gif", jan.IconUrl)
            ' With no icon given, the child gets Icon.BuildingKey.
            Dim w1 = clsFineUI.TreeView.AddChildItem(tv, "jan", "W1", "Week 1")
            Assert.Equal(FineUI.Icon.BuildingKey, w1.Icon)
            Assert.Same(w1, jan.Nodes(0))
            ' An unknown parent key adds nothing and returns Nothing.
            Assert.Null(clsFineUI.TreeView.AddChildItem(tv, "nope", "W9", "Week 9"))
            ' This overload takes the parent node itself, so no lookup is done.
            Dim w2 = clsFineUI.TreeView.AddChildItem(jan, "W2", "Week 2", FineUI.Icon.None, "wk")
            Assert.Equal("~/images/wk.gif", w2.IconUrl)

            Assert.True(clsFineUI.TreeView.NodeExists(tv, "W2"))
            Assert.False(clsFineUI.TreeView.NodeExists(tv, "W9"))
            Assert.Equal("Week 1", clsFineUI.TreeView.NodeText(tv, "W1"))
            ' NodeText returns "" for a missing key, and NodeRename returns False for one.
            Assert.Equal("", clsFineUI.TreeView.NodeText(tv, "W9"))
            Assert.True(clsFineUI.TreeView.NodeRename(tv, "W1", "First", "w1.aspx"))
            Assert.Equal("First|w1.aspx", w1.Text & "|" & w1.NavigateUrl)
            Assert.False(clsFineUI.TreeView.NodeRename(tv, "W9", "x"))
            Assert.Same(jan, clsFineUI.TreeView.NodeFind(tv, "JAN"))
            clsFineUI.TreeView.NodeExpand(tv, "Jan")
            Assert.True(jan.Expanded)

            clsFineUI.TreeView.NodeSelect(tv, "Jan")
            ' Selecting a missing key leaves the earlier selection in place.
            clsFineUI.TreeView.NodeSelect(tv, "W9")
            Assert.Equal({"jan"}, tv.SelectedNodeIDArray)

            ' HR and W1 are added to the checked set. Sales is still checked from when it was
            ' added, and GetCheckedKeys lists keys in tree order: sales, w1 (under sales/jan),
            ' then hr.
            clsFineUI.TreeView.SetCheckIDsFromMV(tv, "HR;W1;W9")
            Assert.Equal("sales;w1;hr", clsFineUI.TreeView.GetCheckedKeys(tv))
            ' Checking the root through the event args checks its whole subtree (jan, w1, w2), and
            ' hr stays checked.
            clsFineUI.TreeView.CheckChildren(tv, New FineUI.TreeCheckEventArgs(root, True))
            Assert.Equal({"sales", "jan", "w1", "w2", "hr"}, clsFineUI.TreeView.CheckedIDs(tv))
            ' The collection overload unchecks the root's descendants but not the root itself.
            clsFineUI.TreeView.CheckChildren(root.Nodes, False)
            Assert.Equal({"sales", "hr"}, clsFineUI.TreeView.GetCheckedIDs(tv))

            ' NodeDelete works at any depth: a top-level node and a grandchild are both removed.
            clsFineUI.TreeView.NodeDelete(tv, "HR")
            Assert.False(clsFineUI.TreeView.NodeExists(tv, "hr"))
            clsFineUI.TreeView.NodeDelete(tv, "W1")
            Assert.False(clsFineUI.TreeView.NodeExists(tv, "w1"))
            Assert.Same(w2, jan.Nodes.Single())
        Finally
            clsFineUI.TreeView.Clear(tv)
        End Try
        Assert.Equal(0, tv.Nodes.Count)
        Assert.False(clsFineUI.TreeView.CheckedKeysValidate)
    End Sub

    <Fact>
    Public Sub RibbonOfTabsGroupsAndButtons()
        Dim panel As New FineUI.RegionPanel
        ' This placeholder region must be gone after Initialize, which leaves topRegion as the
        ' only item.
        panel.Items.Add(New FineUI.Region With {.ID = "old"})
        clsFineUI.Ribbon.ParentPanel = panel
        ' TopMenuVisible adds topMenu and is expected to make the region 150 high. It is reset in
        ' the Finally block because it is Shared.
        clsFineUI.Ribbon.TopMenuVisible = True
        Try
            clsFineUI.Ribbon.Initialize()
        Finally
            clsFineUI.Ribbon.TopMenuVisible = False
        End Try
        Dim top = CType(panel.Items.Single, FineUI.Region)
        Assert.Equal("topRegion", top.ID)
        Assert.Equal(150, CInt(top.Height.Value))
        Assert.Equal({"topMenu", "topTabStrip"}, top.Items.Select(Function(i) i.ID))

        ' The tab is appended to TopTabStrip, False disables it, and the tab gets a ribbon Toolbar
        ' with ID "<tab id>_Menu".
        Dim tab = clsFineUI.Ribbon.AddTab("home", "Home", FineUI.Icon.None, "home.png", False)
        Assert.Same(tab, clsFineUI.Ribbon.TopTabStrip.Items.Single)
        Assert.False(tab.Enabled)
        Dim menu = CType(tab.Items.Single, FineUI.Toolbar)
        Assert.Equal("home_Menu", menu.ID)
        Assert.True(menu.IsRibbon)

        ' The 3 is the group's row count, which large buttons span.
        Dim grp = clsFineUI.Ribbon.AddGroup(tab, "edit", "Edit", 3)
        Assert.Same(grp, menu.Items.Single)
        ' For a large button, the row span and icon alignment are expected to come from the group
        ' (3 rows, icon on top), not from the arguments 1 and Left. The page URL becomes a
        ' client-side navigation.
        Dim big = clsFineUI.Ribbon.AddButton(grp, "paste", "Paste", FineUI.ButtonSize.Large, FineUI.Icon.Folder, "", "", FineUI.IconAlign.Left, FineUI.ArrowAlign.Right, 1, "paste.aspx")
        Assert.Equal(3, big.RowSpan)
        Assert.Equal(FineUI.IconAlign.Top, big.IconAlign)
        Assert.Equal("window.location.href = 'paste.aspx'; return false", big.OnClientClick)
        ' A default-size button keeps the passed row span 2 and left icon alignment, and uses the
        ' icon URL and script it is given.
        Dim small = clsFineUI.Ribbon.AddButton(grp, "cut", "Cut", FineUI.ButtonSize.Default, , "cut.gif", "Cut it", , , 2, , "cut();")
        Assert.Equal(2, small.RowSpan)
        Assert.Equal(FineUI.IconAlign.Left, small.IconAlign)
        Assert.Equal("cut.gif|cut();", small.IconUrl & "|" & small.OnClientClick)
    End Sub

    ''' <summary>
    ''' Three rows with IDs 1, 2 and 3. Only ID 2 is inactive.
    ''' </summary>
    Private Shared Function People() As DataTable
        Dim dt As New DataTable("People")
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Columns.Add("Email")
        dt.Columns.Add("Active", GetType(Boolean))
        dt.Columns.Add("Pic")
        dt.Rows.Add(1, "Ann", "ann@x.org", True, "a")
        dt.Rows.Add(2, "Bob", "bob@x.org", False, "b")
        dt.Rows.Add(3, "Cy", "cy@x.org", True, "c")
        Return dt
    End Function

    ''' <summary>A grid of People keyed by ID: bound, check box, e-mail, image-text-link and edit/clone/delete columns.</summary>
    Private Shared Function PeopleGrid(ByVal Optional paging As Boolean = False) As FineUI.Grid
        Dim grd As New FineUI.Grid With {.AllowPaging = paging}
        ' clsFineUI.Grid keeps Shared state. Clear ties it to this grid, the table and the key
        ' column "ID", so every setting below must follow Clear.
        clsFineUI.Grid.Clear(grd, "People", "ID")
        ' Paging is done in memory with two rows per page.
        clsFineUI.Grid.IsDatabasePaging = False
        clsFineUI.Grid.PageSize = 2
        ' The format wraps the value, and the cell shows it HTML-encoded as "&lt;...&gt;".
        clsFineUI.Grid.AddColumn("Name", "Name", "<{0}>")
        ' The trailing True gives this column the sort field "ID", and it is right-aligned.
        clsFineUI.Grid.AddColumn("ID", "No", "#{0}", , , , , FineUI.TextAlign.Right, True)
        clsFineUI.Grid.AddCheckBox("Active", "On")
        clsFineUI.Grid.AddEmail("Email", "Mail")
        ' This column reads the Pic, Name and Email fields, which is why they appear again at the
        ' end of the select list.
        clsFineUI.Grid.AddImageTextHyperLink("Pic", "Name", "Email", "Who")
        ' Adds three LinkButtonFields, the first with the edit16 icon. They have empty column
        ' names.
        clsFineUI.Grid.AddEditCloneDelete()
        clsFineUI.Grid.Filter = "Active = @on"
        clsFineUI.Grid.OrderBy = "Name"
        clsFineUI.Grid.BuildSelectCommand()
        ' Binding a DataTable directly skips the filter: all 3 rows appear, the inactive one
        ' included.
        clsFineUI.Grid.Update(People())
        Return grd
    End Function

    <Fact>
    Public Sub GridColumnsSelectCommandAndBinding()
        Dim grd = PeopleGrid()
        ' Fields are listed in column order, repeats included, each in brackets. The filter and
        ' order follow.
        Assert.Equal("select [Name],[ID],[Active],[Email],[Pic],[Name],[Email] from [People] where Active = @on order by Name", clsFineUI.Grid.SelectCommand)

        Assert.Equal({"Name", "No", "On", "Mail", "Who", "", "", ""}, clsFineUI.Grid.ColumnNames)
        Assert.Equal("Left;Right", String.Join(";", clsFineUI.Grid.ColumnAlignment.Take(2)))
        Assert.Equal({"BoundField", "BoundField", "CheckBoxField", "HyperLinkField", "TemplateField", "LinkButtonField", "LinkButtonField", "LinkButtonField"},
                     grd.Columns.Select(Function(c) c.GetType.Name))
        Assert.Equal("", grd.Columns(0).SortField)
        Assert.Equal("ID", grd.Columns(1).SortField)
        Assert.Equal("~/images/edit16.gif", CType(grd.Columns(5), FineUI.LinkButtonField).IconUrl)
        Assert.Equal({"ID"}, grd.DataKeyNames)
        Assert.Equal(3, grd.Rows.Count)
        ' GetRow joins the encoded cell texts with the given separator.
        Assert.StartsWith("&lt;Ann&gt;|#1|True|", clsFineUI.Grid.GetRow(grd, 0, "|"))
        ' Passing False returns raw cell HTML. The default returns text only, as the last line
        ' shows for the image-text column.
        Dim cells = clsFineUI.Grid.GetRowList(grd, 1, False)
        Assert.Equal("<a href=""mailto:bob@x.org"" target=""_self"">bob@x.org</a>", cells(3))
        Assert.Contains("src=""~/images/b.gif""", cells(4))
        Assert.Contains("> Bob</span>", cells(4))
        Assert.Equal(" Bob", clsFineUI.Grid.GetRowList(grd, 1)(4))

        ' Edit and delete buttons go to the parent form with the row's key.
        clsFineUI.Grid.Clear(grd, "People", "ID")
        clsFineUI.Grid.ParentForm = "frmPerson"
        ' With ParentForm set, the template's delete action links to
        ' "<form>.aspx?Action=delete&id=<key>". The markup comes out HTML-encoded.
        clsFineUI.Grid.AddTemplateField("Act", "ID", "Act", clsFineUI.Grid.ColumnTypeEnum.TypeEditCancel)
        clsFineUI.Grid.Update(People())
        clsFineUI.Grid.ParentForm = ""
        Assert.Contains("window.location.href=&#39;frmPerson.aspx?Action=delete&amp;id=2&#39;; return false;", clsFineUI.Grid.GetRowList(grd, 1, False)(0))

        ' A "]" in a name is doubled inside the brackets: "My]Table" becomes [My]]Table] and
        ' "a[b]" becomes [a[b]]]. Top200 adds "TOP 200".
        clsFineUI.Grid.Clear(grd, "My]Table")
        clsFineUI.Grid.Top200 = True
        clsFineUI.Grid.AddColumn("a[b]", "A")
        clsFineUI.Grid.BuildSelectCommand()
        Assert.Equal("select TOP 200 [a[b]]] from [My]]Table]", clsFineUI.Grid.SelectCommand)
        clsFineUI.Grid.Clear(grd)
    End Sub

    <Fact>
    Public Sub GridReadingSortSelectionKeysAndPages()
        Dim grd = PeopleGrid(True)
        ' 3 records with a page size of 2 give ceiling(3/2) = 2 pages, and the first page shows 2
        ' rows.
        Assert.Equal(2, grd.Rows.Count)
        Assert.Equal(3, clsFineUI.Grid.RecordCount)
        Assert.Equal(2, clsFineUI.Grid.PageCount)
        ' Clearing DataSource mimics a postback, so the helpers below must work without the
        ' original table.
        grd.DataSource = Nothing ' after postback
        ' Column 2 is the Active check box: true for the first row, false for the row with ID 2.
        Assert.True(clsFineUI.Grid.Checked(grd, New FineUI.GridCommandEventArgs(0, 2)))
        Assert.False(clsFineUI.Grid.Checked(grd, New FineUI.GridCommandEventArgs(1, 2)))
        Assert.Equal("2", clsFineUI.Grid.RowID(grd, New FineUI.GridCommandEventArgs(1, 0)))

        ' Sort binds the grid again. Name descending puts the row with ID 3 first.
        clsFineUI.Grid.Sort(grd, New FineUI.GridSortEventArgs("Name", "DESC"))
        Assert.Equal("&lt;Cy&gt;", clsFineUI.Grid.GetRowList(grd, 0)(0))
        clsFineUI.Grid.Sort(grd, New FineUI.GridSortEventArgs("ID", "ASC"))
        Assert.Equal("1", clsFineUI.Grid.RowID(grd, 0))

        ' Page 1 holds only the third row. Page-relative index 0 maps to absolute index 1×2+0 = 2,
        ' and that row's key is "3".
        grd.PageIndex = 1
        grd.DataBind()
        grd.SelectedRowIndexArray = {0}
        Assert.Equal(1, clsFineUI.Grid.NoOfSelectedRows(grd))
        Assert.Equal({2}, clsFineUI.Grid.SelectedRowsIndexes(grd))
        Assert.Equal({"2"}, clsFineUI.Grid.SelectedRowsNumbers(grd))
        Assert.Equal({"3"}, clsFineUI.Grid.SelectedRowID(grd))
        grd.SelectedRowIndexArray = {}
        Assert.Equal(0, clsFineUI.Grid.NoOfSelectedRows(grd))
        clsFineUI.Grid.Clear(grd)
    End Sub

    Public Shared Sub Export()
        Dim grd = PeopleGrid()
        Try
            ' If the export ends the response, the ThreadAbortException that follows is caught and
            ' ResetAbort cancels it, so the run returns normally.
            clsFineUI.Grid.ExportToExcel(grd, "people.xls")
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
    End Sub

    <Fact>
    Public Sub GridExportSendsTheTableAsAnExcelAttachment()
        Dim body = WebHost.Run(AddressOf Export)
        Assert.Contains("attachment; filename=people.xls", WebHost.Headers)
        Assert.Contains("application/excel", WebHost.Headers)
        ' The body is the table itself, with column titles as headers and cell values
        ' HTML-encoded.
        Assert.StartsWith("<table", body)
        Assert.Contains("<th>Mail</th>", body)
        Assert.Contains("<td>&lt;Cy&gt;</td>", body)
    End Sub

    Public Shared Sub MailAndPageHelpers()
        RunPage(Sub()
                    ' The subject comes from the query so the test can pick this run's message out
                    ' of the stored mail.
                    Dim subject = HttpContext.Current.Request.QueryString("s")
                    clsDL.Email_Send("ann@x.org", "bob@y.org", "cy@z.org", subject, "Body line", "127.0.0.1")
                    ' An empty CC is expected to make the send fail. The failure is reported as an
                    ' "Email Error" warning script rather than thrown.
                    clsDL.Email_Send("ann@x.org", "bob@y.org", "", subject & " no cc", "x", "127.0.0.1")
                    Dim pg = CType(HttpContext.Current.Handler, Page)
                    clsDL.MyAlert(pg, "Say ""hi""")
                    ' Only the first alert is expected in the output; "second" must not appear.
                    clsDL.MyAlert(pg, "second")
                    ' A whitespace-only FineUI TextBox counts as blank and registers a "Required"
                    ' warning. A filled TextBox and a Label do not count as blank.
                    HttpContext.Current.Response.Write(String.Join(",", clsDL.IsBlank(New FineUI.TextBox With {.Text = "  "}, "Name"),
                        clsDL.IsBlank(New WebControls.TextBox With {.Text = "x"}, "City"), clsDL.IsBlank(New FineUI.Label, "Note")) & "|")
                End Sub)
    End Sub

    <Fact>
    Public Sub MailGoesThroughTheSmtpServerAndPageHelpersAlert()
        ' A new GUID makes the subject unique to this run.
        Dim subject = "Report " & Guid.NewGuid.ToString("N")
        Dim body = WebHost.Run(AddressOf MailAndPageHelpers, "s=" & subject)
        Assert.StartsWith("True,False,False|", body)
        Assert.Contains("/*Warning*/ alert(""Required\nThe Name should be specified.""); ", body)
        Assert.Contains("/*Warning*/ alert(""Email Error\nThe parameter \u0027addresses\u0027 cannot be an empty string.", body)
        Assert.Contains("<script language=JavaScript>alert(""Say \""hi\"""");</script>", body)
        Assert.DoesNotContain("second", body)

        ' Mail is read from the "new" subfolder of a directory named by an environment variable,
        ' with a fixed fallback path.
        Dim dir = If(Environment.GetEnvironmentVariable("SELDETO_MAIL_DIR"), "/tmp/seldeto-mail")
        Dim mails = Directory.GetFiles(Path.Combine(dir, "new")).Select(Function(f) File.ReadAllText(f)).Where(Function(t) t.Contains(subject)).ToList()
        ' The failed send's subject also contains this text, so a count of one shows it was not
        ' delivered.
        Assert.Equal(1, mails.Count)
        Assert.Matches("(?m)^From: ann@x\.org\r?$", mails(0))
        Assert.Matches("(?m)^To: bob@y\.org\r?$", mails(0))
        Assert.Matches("(?m)^Cc: cy@z\.org\r?$", mails(0))
        Assert.Matches("(?m)^Subject: " & subject & "\r?$", mails(0))
        Assert.Matches("(?m)^Body line\r?$", mails(0))
    End Sub

    <Fact>
    Public Sub GridBindsFromSqlServerCompact()
        ' Each run creates a new database file.
        Dim dir = Path.Combine(Path.GetTempPath(), "seldeto-ce")
        Directory.CreateDirectory(dir)
        Dim f = Path.Combine(dir, Guid.NewGuid.ToString("N") & ".sdf")
        SQLCompact.UseDataFolder = False
        Assert.True(SQLCompact.DatabaseCreate(f, "Secret1"))
        SQLCompact.OpenConnection(f, "sa", "Secret1")
        SQLCompact.RunQuery("CREATE TABLE [Stock] ([ID] INT NOT NULL, [Item] NVARCHAR(50) NULL, [Qty] INT NULL)")
        SQLCompact.RunQuery("INSERT INTO [Stock] VALUES (1, 'Pen', 5)")
        SQLCompact.RunQuery("INSERT INTO [Stock] VALUES (2, 'Ink', 0)")
        SQLCompact.RunQuery("INSERT INTO [Stock] VALUES (3, 'Pad', 2)")
        Dim grd As New FineUI.Grid
        clsFineUI.Grid.Clear(grd, "Stock", "ID")
        clsFineUI.Grid.UseSQLCompact = True
        Try
            clsFineUI.Grid.AddColumn("ID", "No")
            clsFineUI.Grid.AddColumn("Item", "Item")
            clsFineUI.Grid.AddColumn("Qty", "Qty", "{0} pcs")
            clsFineUI.Grid.Filter = "Qty >= @min"
            ' With min = 3, only the row with quantity 5 passes; the rows with 0 and 2 are
            ' filtered out.
            clsFineUI.Grid.AddParameter("min", "3")
            clsFineUI.Grid.BuildSelectCommand()
            ' Update with no table runs the built command against the database.
            clsFineUI.Grid.Update()
        Finally
            ' UseSQLCompact is Shared, so it is reset for the other grid tests.
            clsFineUI.Grid.UseSQLCompact = False
        End Try
        Assert.Equal(1, grd.Rows.Count)
        Assert.Equal("1|Pen|5 pcs|", clsFineUI.Grid.GetRow(grd, 0, "|"))
        Assert.Equal("1", clsFineUI.Grid.RowID(grd, 0))
    End Sub

    <Fact>
    Public Sub GridBindsFromSqlServerWithParameters()
        ' Server, user and password come from the environment, with local fallbacks.
        SQL.HostName = If(Environment.GetEnvironmentVariable("SELDETO_SQL_HOST"), "127.0.0.1,14330")
        SQL.UserName = If(Environment.GetEnvironmentVariable("SELDETO_SQL_USER"), "sa")
        SQL.PassWord = If(Environment.GetEnvironmentVariable("SELDETO_SQL_PASSWORD"), "Secret1")
        SQL.IsExpress = False : SQL.TrustedConnection = False : SQL.Database = "master" : SQL.DatabaseEngine = SQL.DbEngineEnum.SQLDB
        Try
            ' An SqlException from dropping a database that does not exist is ignored, so every
            ' run starts from a new database.
            SQL.RunQuery("DROP DATABASE SeldetoGrid")
        Catch ex As SqlClient.SqlException
        End Try
        SQL.RunQuery("CREATE DATABASE SeldetoGrid")
        SQL.Database = "SeldetoGrid"
        SQL.RunQuery("CREATE TABLE Stock (ID INT PRIMARY KEY, Item NVARCHAR(50), Qty INT)")
        SQL.RunQuery("INSERT INTO Stock VALUES (1, 'Pen', 5); INSERT INTO Stock VALUES (2, 'Ink', 0); INSERT INTO Stock VALUES (3, 'Pad', 9)")
        Dim grd As New FineUI.Grid
        clsFineUI.Grid.Clear(grd, "Stock", "ID")
        clsFineUI.Grid.AddColumn("Item", "Item")
        clsFineUI.Grid.AddColumn("ID", "No")
        clsFineUI.Grid.Filter = "Qty >= @min"
        clsFineUI.Grid.OrderBy = "Item DESC"
        ' With min = 5, the rows with quantities 5 and 9 pass. Item descending lists "Pen" before
        ' "Pad".
        clsFineUI.Grid.AddParameter("min", "5")
        clsFineUI.Grid.BuildSelectCommand()
        clsFineUI.Grid.Update()
        Assert.Equal({"Pen|1|", "Pad|3|"}, Enumerable.Range(0, grd.Rows.Count).Select(Function(i) clsFineUI.Grid.GetRow(grd, i, "|")))
        Assert.Equal("3", clsFineUI.Grid.RowID(grd, 1))
        ' After the DataSource is cleared, Sort queries again, in ascending order, so "Pad" comes
        ' first.
        grd.DataSource = Nothing ' after postback
        clsFineUI.Grid.Sort(grd, New FineUI.GridSortEventArgs("Item", "ASC"))
        Assert.Equal("Pad|3|", clsFineUI.Grid.GetRow(grd, 0, "|"))
    End Sub

End Class
