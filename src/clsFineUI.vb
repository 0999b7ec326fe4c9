Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.IO
Imports FineUI

''' <summary>
''' Shared helpers that create, fill and query FineUI controls from page code-behind, with nested
''' classes for toolbars, trees, ribbons and grids. Every member is Shared, so fields such as
''' ParentPath, the tree's pre-check list and the grid's column list hold one value for the whole
''' application, not one per page or request. A page must set them before calling the builders that
''' read them.
''' </summary>
Public Class clsFineUI
    ''' <summary>
    ''' Tree node icon names are wrapped as ImagesFolder &amp; name &amp; ImageSuffix, so an icon
    ''' name "folder" becomes "~/images/folder.gif".
    ''' </summary>
    Public Shared ImagesFolder As String = "~/images/"
    Public Shared ImageSuffix As String = ".gif"
    ''' <summary>
    ''' Declared without an As clause, so this is an Object holding a Boolean, and the builders
    ''' compare it with True. When it is on, ParentPath is put in front of the navigation URLs made
    ''' by the menu, button, ribbon and root tree-node builders and by GotoPage.
    ''' </summary>
    Public Shared UseParentPath = True
    ''' <summary>
    ''' Joined by plain concatenation, so the prefix must carry its own trailing separator: "../"
    ''' with "frmA.aspx" gives "../frmA.aspx".
    ''' </summary>
    Public Shared ParentPath As String = ""

    ''' <summary>
    ''' Returns the whole uploaded stream decoded as text. StreamReader honours a byte-order mark
    ''' and otherwise reads UTF-8, so binary uploads do not come back byte for byte. Reading starts
    ''' at the posted stream's current position.
    ''' </summary>
    Public Shared Function File_Data(ByVal fu As FineUI.FileUpload) As String
        Dim sr As StreamReader = New StreamReader(fu.PostedFile.InputStream)
        Return sr.ReadToEnd
    End Function

    ''' <summary>
    ''' Adds one hyperlink item under the split button for each string in lstRecords, each pointing
    ''' at the reports page with the lower-cased report name and the URL-encoded entry. For example,
    ''' rptName "Sales" and entry "Q1" give "frmReports.aspx?report=sales&amp;id=Q1" and the item ID
    ''' "menu-Q1". An empty list adds nothing. Entries need to be distinct, because each one becomes
    ''' part of a control ID.
    ''' </summary>
    Public Shared Sub AddSplitButtonMenus(ByVal btParent As SplitButton, ByVal lstRecords As List(Of String), ByVal rptName As String)
        Dim Counter As Integer
        Dim id As String = ""

        For Counter = 0 To lstRecords.Count - 1
            id = lstRecords.Item(Counter)
            ' Every report link gets the same fixed icon value and the "_self" target. ParentPath
            ' is added later, inside AddSplitButtonMenuHyperLink, when UseParentPath is on.
            ToolBar.AddSplitButtonMenuHyperLink(btParent, "menu-" & id, id, "frmReports.aspx?report=" & rptName.ToLower & "&id=" & WebSite.URLEncode(id), True, CType(1320, Icon), "", "_self")
        Next

    End Sub

    ''' <summary>
    ''' Single-item form of the report link above. The caption is both the item's text and its id
    ''' query value.
    ''' </summary>
    Public Shared Sub AddSplitButtonMenu(ByVal btParent As SplitButton, ByVal rptName As String, ByVal menuCaption As String)
        ToolBar.AddSplitButtonMenuHyperLink(btParent, "menu-" & menuCaption, menuCaption, "frmReports.aspx?report=" & rptName.ToLower & "&id=" & WebSite.URLEncode(menuCaption), True, CType(1320, Icon), "", "_self")
    End Sub

    ''' <summary>
    ''' Generic variant: the link targets strForm &amp; ".aspx", with QueryField carrying the
    ''' lower-cased action. For example, strForm "frmUser", strAction "Edit" and entry "7" give
    ''' "frmUser.aspx?action=edit&amp;id=7", the item ID "action-7" and the caption PrefixCaption
    ''' &amp; "7". QueryField is also used as the item ID prefix.
    ''' </summary>
    Public Shared Sub AddSplitButtonMenus(ByVal btParent As SplitButton, ByVal lstRecords As List(Of String), ByVal strForm As String, ByVal strAction As String, Optional ByVal QueryField As String = "action", Optional PrefixCaption As String = "")
        Dim Counter As Integer
        Dim id As String = ""

        For Counter = 0 To lstRecords.Count - 1
            id = lstRecords.Item(Counter)
            ToolBar.AddSplitButtonMenuHyperLink(btParent, QueryField & "-" & id, PrefixCaption & id, strForm & ".aspx?" & QueryField & "=" & strAction.ToLower & "&id=" & WebSite.URLEncode(id), True, CType(1320, Icon), "", "_self")
        Next

    End Sub

    ''' <summary>
    ''' Here strAction is lower-cased and used as the query key itself, with the encoded strID as
    ''' its value. So ("frmUser", "Open", "7", "Bob") gives an item captioned "Bob" that links to
    ''' "frmUser.aspx?open=7" and has the ID "menu-7".
    ''' </summary>
    Public Shared Sub AddSplitButtonMenu(ByVal btParent As SplitButton, ByVal strForm As String, ByVal strAction As String, ByVal strID As String, ByVal MenuCaption As String)
        ToolBar.AddSplitButtonMenuHyperLink(btParent, "menu-" & strID, MenuCaption, strForm & ".aspx?" & strAction.ToLower & "=" & WebSite.URLEncode(strID), True, CType(1320, Icon), "", "_self")
    End Sub
    ''' <summary>
    ''' Same report links as the first AddSplitButtonMenus, but nested under an existing menu
    ''' hyperlink. Each caption is prefixed with PrefixCaption.
    ''' </summary>
    Public Shared Sub AddMenuHyperLinkButtonMenus(ByVal btParent As MenuHyperLink, ByVal lstRecords As List(Of String), ByVal rptName As String, Optional PrefixCaption As String = "")
        Dim Counter As Integer
        Dim id As String = ""

        For Counter = 0 To lstRecords.Count - 1
            id = lstRecords.Item(Counter)
            ToolBar.AddMenuHyperLinkMenuHyperLink(btParent, "menu-" & id, PrefixCaption & id, "frmReports.aspx?report=" & rptName.ToLower & "&id=" & WebSite.URLEncode(id), True, CType(1320, Icon), "", "_self")
        Next

    End Sub

    ' Extensions that the web server runs instead of serving; File_Upload refuses them.
    Private Shared ReadOnly ServerExtensions() As String = {".aspx", ".asmx", ".ashx", ".asax", ".ascx", ".axd", ".master", ".config", ".cshtml", ".vbhtml", ".svc", ".soap", ".rem", ".asp", ".asa", ".cer", ".cdx", ".shtml", ".shtm", ".stm", ".php"}

    ''' <summary>
    ''' Saves the posted file under ToPath and returns its resolved client URL. It returns "" when
    ''' there is no name; when the name reduces to nothing, "." or ".."; when the extension is in
    ''' ServerExtensions; or when no file content was posted. ToPath is an application-relative
    ''' virtual folder such as "~/uploads".
    ''' </summary>
    Public Shared Function File_Upload(ByVal picUpload As FineUI.FileUpload, ByVal ToPath As String) As String
        Dim FileName As String = picUpload.FileName
        If Len(FileName) > 0 Then
            ' Browsers may send a full client path. After the shared token helper,
            ' Path.GetFileName drops everything up to the last slash or backslash, so only the
            ' bare name is joined to ToPath.
            FileName = Files.File_Token(FileName, Files.FileTokenType.FileName, "\", False)
            FileName = Path.GetFileName(FileName)
            ' Windows ignores trailing dots and spaces in file names, so these are trimmed before
            ' the extension test. "page.aspx. " is therefore checked as ".aspx" and refused.
            ' ToLower makes the comparison case-insensitive.
            If Len(FileName) = 0 OrElse FileName = "." OrElse FileName = ".." OrElse ServerExtensions.Contains(Path.GetExtension(FileName.TrimEnd("."c, " "c)).ToLower) Then
                Return ""
            End If
            If picUpload.HasFile Then
                ' MapPath turns the virtual folder plus the name into a physical path for saving.
                ' The same virtual string is then resolved into a client URL: "~/uploads" and
                ' "a.txt" return "/app/uploads/a.txt" when the application lives at "/app".
                picUpload.SaveAs(HttpContext.Current.Server.MapPath(ToPath & "/" & FileName))

                Return picUpload.ResolveUrl(ToPath & "/" & FileName)
            Else
                Return ""
            End If
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Turns an application-relative path into a root-relative URL without needing a control
    ''' instance, for use from static code such as the grid export. Rooted, empty and absolute URLs
    ''' come back unchanged. Anything else is placed under the application's virtual path with the
    ''' leading "~/" removed, backslashes turned into "/" and repeated separators collapsed, but
    ''' only up to the first "?". With the application at "/app", "~/img\a//b.gif?x=\y" becomes
    ''' "/app/img/a/b.gif?x=\y".
    ''' </summary>
    Public Shared Function ResolveUrl(ByVal relativeUrl As String) As String
        '照顾我大腿！！！这个函数是从框架里复制的。可（微软）惜的是这个是非Public对象，不能用，汗一下就费了半天时间，我的腿就白摔了

        If (relativeUrl Is Nothing) Then
            Throw New ArgumentNullException("relativeUrl")
        End If

        ' A leading "/" or "\" already means a rooted path, so no application path is added. An
        ' empty string also passes through unchanged.
        If relativeUrl.Length = 0 OrElse relativeUrl(0) = "/"c OrElse _
        relativeUrl(0) = "\"c Then

            Return relativeUrl
        End If

        ' Is it already an absolute URL (e.g. starts with "http://")?
        Dim indexOfProtocolSeparator As Integer = relativeUrl.IndexOf("://", StringComparison.Ordinal)
        If indexOfProtocolSeparator <> -1 Then

            ' Quick test: if there is only one "?" and it is located before the
            ' "://" part then it should be an abslute URL (we want to detect 
            ' links with "?" in the middle of url as well).
            Dim indexOfQueryIndex As Integer = relativeUrl.IndexOf("?"c)
            If indexOfQueryIndex = -1 OrElse indexOfQueryIndex > indexOfProtocolSeparator Then
                Return relativeUrl
            End If
        End If

        'Fine...go the hard way and resolve the url...

        Dim url As New Text.StringBuilder()
        ' AppDomainAppVirtualPath is "/" for a site root or "/app" for a sub-application. The
        ' slash is added only when missing, so both cases give a base that ends in exactly one
        ' "/".
        url.Append(HttpRuntime.AppDomainAppVirtualPath)
        If url.Length = 0 OrElse url(url.Length - 1) <> "/"c Then
            url.Append("/"c)
        End If

        Dim queryStringSeparator As Boolean = False
        Dim lastWasSlash As Boolean = False
        ' Only "~/" or "~\" is stripped; a lone "~" or "~name" is kept and appended as written.
        ' lastWasSlash starts True because the base already ends in "/", so a separator directly
        ' after the tilde is dropped: "~//a" gives "/app/a".
        If relativeUrl.Length > 1 AndAlso relativeUrl(0) = "~"c Then
            If relativeUrl(1) = "/"c OrElse relativeUrl(1) = "\"c Then
                relativeUrl = relativeUrl.Substring(2)
                lastWasSlash = True
            End If
        End If

        'Everything left from query string separator should use '/' as directory separator
        For Each c As Char In relativeUrl

            'Take care about querystring separator
            If Not queryStringSeparator Then

                If c = "?"c Then
                    queryStringSeparator = True
                Else

                    If c = "/"c OrElse c = "\"c Then
                        If lastWasSlash Then
                            Continue For
                        End If
                        url.Append("/"c)
                        lastWasSlash = True
                        Continue For
                    End If

                    If lastWasSlash Then
                        lastWasSlash = False
                    End If

                End If
            End If

            url.Append(c)
        Next

        Return url.ToString()

    End Function

    ''' <summary>
    ''' Returns the index of the first item whose Text equals Item ignoring case, or -1 when nothing
    ''' matches or the list is empty. Item values are not compared, and Item must not be Nothing.
    ''' </summary>
    Public Shared Function DropListIndex(ByVal drpList As FineUI.DropDownList, ByVal Item As String) As Integer
        Dim j As Integer
        Dim mIndex As Integer = -1
        Dim Name As String

        For j = 0 To drpList.Items.Count - 1
            Name = drpList.Items.Item(j).Text

            If Item.ToLower = Name.ToLower Then
                mIndex = j
                Exit For
            End If
        Next
        Return mIndex
    End Function

    ''' <summary>
    ''' Returns a slice of a delimited string by 1-based item position. NumOfItems -1 takes
    ''' everything from startPos to the end, -2 stops one item before the end, and any other count
    ''' takes that many items. With ";" as Delim and "a;b;c;d": (2, -1) gives "b;c;d", (2, -2) gives
    ''' "b;c" and (1, 2) gives "a;b". startPos plus the count must stay within the item count.
    ''' </summary>
    Public Shared Function MvFromMv(ByVal strOriginalMv As String, ByVal startPos As Integer, Optional ByVal NumOfItems As Integer = -1, Optional ByVal Delim As String = "") As String
        Dim X, maxX As Integer
        Dim strLocalData(0) As String
        Dim ItemCount As Integer

        MvFromMv = ""
        If Len(Delim) = 0 Then
            ' An empty Delim falls back to the fixed single-character default used by these
            ' value-list helpers.
            Delim = Chr(253)
        End If
        ' StrParse fills strLocalData from index 1 and returns the item count. That is why
        ' positions here are 1-based and why ItemCount is also the last valid index.
        ItemCount = StrParse(strLocalData, strOriginalMv, Delim, -1)

        If NumOfItems = -1 Then
            maxX = ItemCount
        Else
            If NumOfItems = -2 Then
                maxX = ItemCount - 1
            Else
                maxX = startPos + NumOfItems - 1
            End If
        End If

        ' When startPos is past maxX the loop never runs and the result stays "", e.g. startPos 5
        ' on a four-item string with NumOfItems -1.
        For X = startPos To maxX
            If X = maxX Then
                MvFromMv = MvFromMv & strLocalData(X)
            Else
                MvFromMv = MvFromMv & strLocalData(X) & Delim
            End If
        Next
    End Function

    ''' <summary>
    ''' Splits strText on Delimiter into Retarray, with the items at indexes 1 to n and index 0 left
    ''' as Nothing, and returns n. "a,b" with "," gives {Nothing, "a", "b"} and returns 2. An empty
    ''' string yields one empty item and returns 1.
    ''' </summary>
    Public Shared Function StrParse(ByRef Retarray() As String, ByVal strText As String, ByVal Delimiter As String, Optional ByVal RedimensionTo As Integer = -1) As Integer

        Dim retStr() As String
        Dim max, X As Integer

        retStr = Split(strText, Delimiter)
        max = retStr.Length - 1
        ' Sized max + 1 so the shifted copy below fits, with slot 0 left unused.
        ReDim Retarray(max + 1)

        For X = 0 To max
            Retarray(X + 1) = retStr(X)
        Next
        StrParse = retStr.Length

        'this doesn't change the return value of this function, only changes the value
        'subsequently referenced variables that were passed as retArray. IF the caller
        'has already dim's the retArray.
        If RedimensionTo <> -1 Then
            ' ReDim Preserve keeps the items up to RedimensionTo and drops or pads the rest:
            ' RedimensionTo 1 on {Nothing, "a", "b"} leaves {Nothing, "a"}. The returned count is
            ' still the original item count.
            ReDim Preserve Retarray(RedimensionTo)
        End If

    End Function

    ''' <summary>
    ''' Returns one trimmed field from a delimited string, by 1-based position or from the end (-1
    ''' is the last field, -2 the one before it). ("a; b ;c", 2, ";") gives "b", and a position past
    ''' the last field gives "". Valid positions are -2, -1 and 1 upward, and -2 needs at least two
    ''' fields.
    ''' </summary>
    Public Shared Function MvField(ByVal strData As String, ByVal fldPos As Integer, ByVal Delim As String) As String
        Dim mMax As Integer
        Dim vData() As String

        vData = Split(strData, Delim)
        mMax = vData.Length - 1

        Select Case fldPos
            Case -1
                Return vData(mMax).Trim
            Case -2
                Return vData(mMax - 1).Trim
            Case Else
                ' fldPos may be as large as mMax + 1 because positions are 1-based: with three
                ' fields (mMax 2), position 3 reads vData(2).
                If fldPos <= mMax + 1 Then
                    Return vData(fldPos - 1).Trim
                Else
                    Return ""
                End If
        End Select

    End Function

    ''' <summary>
    ''' Hidden is set to the inverse of the requested visibility, so a call without the flag shows
    ''' the region.
    ''' </summary>
    Public Shared Sub RegionVisible(ByRef rgnName As FineUI.Region, Optional ByVal bVisible As Boolean = True)
        rgnName.Hidden = Not bVisible
    End Sub

    Public Shared Sub ToolBarVisible(ByRef tblName As FineUI.Toolbar, Optional ByVal bVisible As Boolean = True)
        tblName.Hidden = Not bVisible
    End Sub

    ''' <summary>
    ''' Uses Alert.ShowInTop with the FineUI icon enum; OkScript is client script run after the user
    ''' presses OK.
    ''' </summary>
    Public Shared Sub MyMsgBox(ByVal strTitle As String, ByVal StrMessage As String, Optional ByVal MsgIcon As FineUI.MessageBoxIcon = FineUI.MessageBoxIcon.Information, Optional ByVal OkScript As String = "")

        FineUI.Alert.ShowInTop(StrMessage, strTitle, MsgIcon, OkScript)

    End Sub
    ''' <summary>
    ''' GoToPage is inserted between single quotes in a client script, so it must not contain a
    ''' single quote itself. When given, closing the box moves the browser to that address.
    ''' </summary>
    Public Shared Sub MyInfoBox(ByVal strTitle As String, ByVal StrMessage As String, Optional ByVal GoToPage As String = "")

        Dim strScript As String = ""
        If Len(GoToPage) > 0 Then
            strScript = "window.location.href='" & GoToPage & "';"
        End If
        FineUI.Alert.ShowInTop(StrMessage, strTitle, FineUI.MessageBoxIcon.Information, strScript)

    End Sub

    Public Shared Sub MyAlert(ByVal strTitle As String, ByVal strMessage As String, Optional ByVal OkScript As String = "")
        FineUI.Alert.ShowInTop(strMessage, strTitle, FineUI.MessageBoxIcon.Warning, OkScript)
    End Sub

    ''' <summary>
    ''' OkScript and CancelScript are client scripts run on the matching button. No server event is
    ''' raised by this call.
    ''' </summary>
    Public Shared Sub MyConfirmation(ByVal strTitle As String, ByVal strMessage As String, Optional ByVal OkScript As String = "", Optional ByVal CancelScript As String = "")
        FineUI.Confirm.Show(strMessage, strTitle, FineUI.MessageBoxIcon.Question, OkScript, CancelScript)
    End Sub

    ''' <summary>
    ''' Redirects to an application-relative URL. ParentPath is prefixed when UseParentPath is on,
    ''' then "~/" is added unless already there, so "frmMain.aspx" with an empty ParentPath goes to
    ''' "~/frmMain.aspx". With EndOtherPage True, Response.Redirect ends the current request. Any
    ''' exception is caught and dropped, so the caller gets no sign that the redirect did not
    ''' happen.
    ''' </summary>
    Public Shared Sub GotoPage(ByVal strURL As String, Optional ByVal EndOtherPage As Boolean = True)
        Try
            If UseParentPath = True Then strURL = ParentPath & strURL
            If Left(strURL, 2) <> "~/" Then strURL = "~/" & strURL
            HttpContext.Current.Response.Redirect(strURL, EndOtherPage)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the raw query-string value, which is Nothing when the key is absent. "" comes back
    ''' only when reading the request throws, for example when there is no current HTTP context.
    ''' </summary>
    Public Shared Function GetQueryValue(ByVal FieldName As String) As String
        Dim strVal As String
        Try
            strVal = HttpContext.Current.Request.QueryString(FieldName)
        Catch ex As Exception
            strVal = ""
        End Try

        Return strVal

    End Function

    ''' <summary>
    ''' Fills a dialog window the page already holds rather than creating one. It shows mWindow with
    ''' Title, puts Message into mLabel, sets both button captions, and picks the image through this
    ''' file's MessageBoxIcon, not FineUI's enum of the same name. The caller wires the buttons'
    ''' click handlers. An icon outside the three cases leaves the image URL as it was.
    ''' </summary>
    Public Shared Sub MessageBox(ByVal mWindow As FineUI.Window, ByVal mLabel As FineUI.Label, ByVal mImage As FineUI.Image, ByVal mYesButton As FineUI.Button, ByVal mNoButton As FineUI.Button, ByVal Title As String, ByVal Message As String, Optional ByVal mIcon As MessageBoxIcon = MessageBoxIcon.QuestionIcon, Optional ByVal YesCaption As String = "Yes", Optional ByVal NoCaption As String = "No")
        Select Case mIcon
            Case MessageBoxIcon.AlertIcon
                mImage.ImageUrl = MessageBoxHelper.GetName(MessageBoxIcon.AlertIcon)
            Case MessageBoxIcon.InformationIcon
                mImage.ImageUrl = MessageBoxHelper.GetName(MessageBoxIcon.InformationIcon)
            Case MessageBoxIcon.QuestionIcon
                mImage.ImageUrl = MessageBoxHelper.GetName(MessageBoxIcon.QuestionIcon)
        End Select

        With mWindow
            .Hidden = False
            .Title = Title
        End With

        ' The image and label lose their field labels, so only the icon and the message text
        ' appear in the window.
        mImage.ShowLabel = False
        mImage.Label = ""
        mLabel.Label = ""
        mLabel.Text = Message
        mYesButton.Text = YesCaption
        mNoButton.Text = NoCaption
    End Sub

    ''' <summary>
    ''' Helpers for FineUI DropDownList items. The "---Select---" entry they add has the value "",
    ''' so a SelectedValue of "" means nothing has been chosen yet.
    ''' </summary>
    Public Class ComboBox
        Public Shared Sub Clear(ByVal cboBox As DropDownList)
            cboBox.Items.Clear()
            cboBox.SelectedValue = ""
        End Sub

        ''' <summary>
        ''' Same case-insensitive match on item Text as DropListIndex, counting positions as it
        ''' walks. Returns the first match's index, or -1.
        ''' </summary>
        Public Shared Function FindItem(ByVal cboBox As DropDownList, ByVal iValue As String) As Integer
            Dim xItem As ListItem
            Dim FoundItem As Integer = -1

            For Each xItem In cboBox.Items
                FoundItem = FoundItem + 1
                If xItem.Text.ToLower = iValue.ToLower Then
                    Return FoundItem
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The value defaults to the text when nValue is empty, so AddItem(box, "Red") stores "Red"
        ''' as both text and value.
        ''' </summary>
        Public Shared Sub AddItem(ByVal cboBox As DropDownList, ByVal nText As String, Optional ByVal nValue As String = "", Optional ByVal nSelected As Boolean = False, Optional nEnableSelect As Boolean = True)
            Dim newItem As New ListItem
            With newItem
                .EnableSelect = nEnableSelect
                .Text = nText
                If Len(nValue) = 0 Then
                    nValue = nText
                End If
                .Value = nValue
                .Selected = nSelected
            End With
            cboBox.Items.Add(newItem)
        End Sub

        ''' <summary>
        ''' Splits nItems on Delim and binds the pieces, so "a,b,c" gives three items. An empty
        ''' nItems gives one empty item, because Split returns a single empty element for "".
        ''' </summary>
        Public Shared Sub AddItems(ByVal cboBox As DropDownList, ByVal nItems As String, Optional ByVal Delim As String = ",", Optional ByVal bClear As Boolean = True)
            Dim itemArray() As String
            itemArray = Split(nItems, Delim)
            If bClear Then cboBox.Items.Clear()
            cboBox.DataSource = itemArray
            cboBox.DataBind()
        End Sub

        ''' <summary>
        ''' Adds each argument directly as an item with the same text and value, as in AddItems(box,
        ''' True, "Yes", "No"). No data binding is involved.
        ''' </summary>
        Public Shared Sub AddItems(ByVal cboBox As DropDownList, ByVal bClear As Boolean, ByVal ParamArray Values() As String)
            Dim item As ListItem
            If bClear Then cboBox.Items.Clear()
            For Each Value As String In Values
                item = New ListItem()
                item.Text = Value
                item.Value = Value
                cboBox.Items.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Binds the list, then with bAddNone appends "---Select---" (value "") after the bound
        ''' items and selects it. The placeholder is therefore the initial choice even though it
        ''' sits at the end of the list.
        ''' </summary>
        Public Shared Sub AddList(ByVal cboBox As DropDownList, ByVal nList As List(Of String), Optional ByVal bAddNone As Boolean = True, Optional ByVal bClear As Boolean = True)
            Dim itemArray() As String
            itemArray = nList.ToArray()
            If bClear Then cboBox.Items.Clear()
            cboBox.DataSource = itemArray
            cboBox.DataBind()
            If bAddNone Then clsFineUI.ComboBox.AddItem(cboBox, "---Select---", "", True)
            cboBox.SelectedValue = ""
        End Sub

        ''' <summary>
        ''' Same as AddList with the placeholder always added.
        ''' </summary>
        Public Shared Sub BindToList(ByVal cboBox As DropDownList, ByVal nList As List(Of String), Optional ByVal bClear As Boolean = True)

            If bClear Then cboBox.Items.Clear()

            cboBox.DataSource = nList
            cboBox.DataBind()
            clsFineUI.ComboBox.AddItem(cboBox, "---Select---", "", True)
            cboBox.SelectedValue = ""

        End Sub

        ''' <summary>
        ''' Converts MvString into a list with clsDL.MvToList on Delim (";" by default), binds it
        ''' and appends the selected placeholder. Unlike BindToList, SelectedValue is not reset
        ''' here.
        ''' </summary>
        Public Shared Sub BindToMV(ByVal cboBox As DropDownList, ByVal MvString As String, Optional ByVal Delim As String = ";", Optional ByVal bClear As Boolean = True)

            If bClear Then cboBox.Items.Clear()

            cboBox.DataSource = clsDL.MvToList(MvString, Delim)
            cboBox.DataBind()
            clsFineUI.ComboBox.AddItem(cboBox, "---Select---", "", True)

        End Sub

    End Class

    ''' <summary>
    ''' Maps this file's MessageBoxIcon values to fixed image paths under "~/images/". The private
    ''' constructor keeps it a static-only holder.
    ''' </summary>
    Friend NotInheritable Class MessageBoxHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A value outside the three cases returns String.Empty, which MessageBox never asks for
        ''' because it handles the same three cases.
        ''' </summary>
        Public Shared Function GetName(ByVal type As MessageBoxIcon) As String
            Dim imageName As String = String.Empty
            Select Case type
                Case MessageBoxIcon.QuestionIcon
                    imageName = "~/images/confirmicon.gif"
                Case MessageBoxIcon.AlertIcon
                    imageName = "~/images/alertIcon.gif"
                Case MessageBoxIcon.InformationIcon
                    imageName = "~/images/information.gif"
            End Select
            Return imageName
        End Function
    End Class

    ''' <summary>
    ''' Builders that create FineUI toolbar items, buttons and menu entries, add them to the given
    ''' parent, and return the new control so the page can adjust it or hook its events. Navigation
    ''' URLs passed to them receive ParentPath when UseParentPath is on.
    ''' </summary>
    Public Class ToolBar
        Public Shared Property ToolBarID As String = ""

        ''' <summary>
        ''' Adds a sub menu to the parent button
        ''' </summary>
        ''' <param name="btParent"></param>
        ''' <param name="menuID"></param>
        ''' <param name="menuCaption"></param>
        ''' <param name="menuNavigateTo"></param>
        ''' <param name="Icon"></param>
        ''' <remarks></remarks>
        Public Shared Sub AddSubMenu(ByVal btParent As SplitButton, ByVal menuID As String, ByVal menuCaption As String, ByVal menuNavigateTo As String, Optional ByVal Icon As Icon = CType(1320, Icon))
            ' Creates a scripted menu button under the split button that navigates to
            ' menuNavigateTo, using the same fixed default icon value as the report links unless
            ' another icon is given.
            AddButtonMenuButton(btParent, menuID, menuCaption, True, Icon, "", menuNavigateTo, "")
        End Sub

        ''' <summary>
        ''' Insert a separator in the sub menu
        ''' </summary>
        ''' <param name="btParent"></param>
        ''' <remarks></remarks>
        Public Shared Sub AddSubMenuSeparator(ByVal btParent As SplitButton)
            AddSplitButtonMenuSeparator(btParent)
        End Sub

        ''' <summary>
        ''' Adds a Split button with a sub menu to a toolbar.
        ''' </summary>
        ''' <param name="tlBar"></param>
        ''' <param name="bID"></param>
        ''' <param name="bText"></param>
        ''' <param name="bIcon"></param>
        ''' <param name="bIconURl"></param>
        ''' <param name="bToolTip"></param>
        ''' <param name="bNavigateURL"></param>
        ''' <param name="bIconAlign"></param>
        ''' <param name="bScale"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function AddSplitButton(ByRef tlBar As FineUI.Toolbar, ByVal bID As String, Optional ByVal bText As String = "", Optional ByVal bIcon As Icon = Icon.None, Optional ByVal bIconURl As String = "", Optional ByVal bToolTip As String = "", Optional ByVal bNavigateURL As String = "", Optional bOnClientClick As String = "", Optional ByVal bIconAlign As IconAlign = IconAlign.Left, Optional ByVal bScale As ButtonSize = ButtonSize.Default, Optional bArrowAlign As ArrowAlign = ArrowAlign.Right) As SplitButton

            ' Builds a split button, appends it to tlBar and returns it. A zero icon value means
            ' no built-in icon, and then bIconURl is used if one is given; any other icon wins
            ' over the URL. With bNavigateURL set, post back is switched off and the click runs a
            ' script that sets window.location and returns false, so bOnClientClick is ignored.
            ' Otherwise bOnClientClick, if any, becomes the click script and post back stays on.
            Dim btBox As New SplitButton()

            With btBox
                .Enabled = True
                .Visible = True

                .ToolTip = bToolTip
                .Text = bText

                .ID = bID
                .Size = bScale
                .EnableAjax = True
                .EnablePostBack = True
                .EnableViewState = False

                .ArrowAlign = bArrowAlign
                .IconAlign = bIconAlign

                If bIcon = 0 Then
                    If Len(bIconURl) > 0 Then .IconUrl = bIconURl
                Else
                    .Icon = bIcon
                End If

                .Hidden = False

                tlBar.Items.Add(btBox)

                If Len(bNavigateURL) > 0 Then
                    .EnablePostBack = False
                    If UseParentPath = True Then bNavigateURL = ParentPath & bNavigateURL
                    ' The URL is placed inside single quotes in the script, so it must not contain
                    ' a single quote. ParentPath is joined first: "../" and "frmA.aspx" give
                    ' window.location.href = '../frmA.aspx'.
                    .OnClientClick = "window.location.href = '" & bNavigateURL & "'; return false"
                ElseIf Len(bOnClientClick) > 0 Then
                    .OnClientClick = bOnClientClick
                End If
            End With

            Return btBox
        End Function

        ''' <summary>
        ''' Removes every item and sets whether the toolbar is drawn in ribbon style.
        ''' </summary>
        Public Shared Sub Clear(ByRef tblBar As FineUI.Toolbar, Optional ByVal IsRibbon As Boolean = False)
            tblBar.Items.Clear()
            tblBar.IsRibbon = IsRibbon
        End Sub

        ''' <summary>
        ''' Wraps a plain ASP.NET FileUpload in a borderless, headerless ContentPanel so a standard
        ''' control can sit among FineUI toolbar items. The inner control is returned so the page
        ''' can read the posted file. ButtonOnly narrows the panel to 72 pixels. The control takes
        ''' the new panel's CssClass, which is whatever a fresh panel starts with.
        ''' </summary>
        Public Shared Function Web_AddFileUpload(ByRef tlBar As FineUI.Toolbar, ByVal ID As String, ByVal ToolTip As String, Optional ByVal ButtonOnly As Boolean = True) As System.Web.UI.WebControls.FileUpload
            Dim pnBox As New ContentPanel()
            Dim flupBox As New System.Web.UI.WebControls.FileUpload()
            With flupBox
                .EnableTheming = True
                .CssClass = pnBox.CssClass
                .ToolTip = ToolTip
                .ID = ID
                .EnableViewState = False
            End With

            With pnBox
                .ShowBorder = False
                .Collapsed = False
                .EnableBackgroundColor = True
                .EnableCollapse = False
                .ShowHeader = False

                .Controls.Add(flupBox)
                If ButtonOnly Then .Width = 72

            End With
            tlBar.Items.Add(pnBox)
            Return flupBox

        End Function
        ''' <summary>
        ''' Adds a web textbox to a toolbar
        ''' </summary>
        ''' <param name="tlBar">the toolbar name</param>
        ''' <param name="ID">the web textbox ID</param>
        ''' <param name="ToolTip">tooltip</param>
        ''' <param name="iWidth">textbox width</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Web_AddTextBox(ByRef tlBar As FineUI.Toolbar, ByVal ID As String, ByVal ToolTip As String, Optional ByVal iWidth As Integer = 200, Optional ByVal mTextMode As System.Web.UI.WebControls.TextBoxMode = System.Web.UI.WebControls.TextBoxMode.SingleLine, Optional bAutoPostBack As Boolean = False, Optional bEnabled As Boolean = True) As System.Web.UI.WebControls.TextBox
            ' Same wrapping as Web_AddFileUpload, for a plain ASP.NET TextBox. Width, text mode,
            ' enabled state and auto post back go straight to the inner box, which is what gets
            ' returned.
            Dim pnBox As New ContentPanel()
            Dim txtBox As New System.Web.UI.WebControls.TextBox()

            With txtBox
                .AutoPostBack = bAutoPostBack
                .Enabled = bEnabled
                .TextMode = mTextMode
                .Width = iWidth
                .EnableTheming = True
                .CssClass = pnBox.CssClass
                .ToolTip = ToolTip
                .ID = ID
                .EnableViewState = False
            End With

            With pnBox
                .ShowBorder = False
                .Collapsed = False
                .AutoScroll = False
                .EnableBackgroundColor = True
                .EnableCollapse = False
                .ShowHeader = False

                .Controls.Add(txtBox)

            End With
            tlBar.Items.Add(pnBox)
            Return txtBox
        End Function

        ''' <summary>
        ''' Short form: a button-only upload captioned "Choose File" with a fixed page icon and
        ''' EmptyText as placeholder. Because AdjustWidth is False, the control ends up 94 pixels
        ''' wide whatever iWidth is.
        ''' </summary>
        Public Shared Function AddFileUpload(ByRef tblBar As FineUI.Toolbar, ByVal ID As String, ByVal EmptyText As String, Optional ByVal iWidth As Integer = 200) As FineUI.FileUpload
            Return AddFileUpload(tblBar, ID, "Choose File", Icon.BulletPage, EmptyText, True, iWidth, False)
        End Function

        ''' <summary>
        ''' Places a FineUI FileUpload inside a headerless, borderless, column-layout Form so it can
        ''' live in a toolbar, and returns the upload control. AutoPostBack is on, so choosing a
        ''' file posts back at once. Widths: without button-only mode, the form and the upload both
        ''' take iWidth. In button-only mode the upload is 94 wide, or iWidth + 3 with AdjustWidth
        ''' (200 gives 203), and the form is sized to match with a height of 24.
        ''' </summary>
        Public Shared Function AddFileUpload(ByRef tlBar As FineUI.Toolbar, ByVal ID As String, ByVal ButtonText As String, ByVal ButtonIcon As Icon, ByVal EmptyText As String, Optional ByVal bButtonOnly As Boolean = True, Optional ByVal iWidth As Integer = 200, Optional ByVal AdjustWidth As Boolean = False) As FineUI.FileUpload

            Dim fillerSpace As FineUI.Label = New FineUI.Label()
            fillerSpace.Text = ""
            fillerSpace.Width = 1
            Dim ParentBox As New FineUI.Form()
            With ParentBox
                .Title = "Upload"
                .TableRowspan = 1
                .TableColspan = 1
                .BodyPadding = 1
                .EnableIFrame = False
                .EnableAjax = True
                .EnableBackgroundColor = True
                .ShowHeader = False
                .ShowBorder = False
                .EnableTheming = True
                .EnableLargeHeader = False
                .AnchorValue = 100
                .LabelWidth = 0
                .Layout = Layout.Column
                .AutoHeight = False
                .AutoWidth = False
                .Width = iWidth
                .AutoScroll = False
            End With

            Dim fbox2 As New FineUI.FileUpload()
            With fbox2
                .ButtonIcon = ButtonIcon
                .ButtonText = ButtonText
                .EmptyText = EmptyText
                .EnableAjax = True
                ' The label carries the button caption but ShowLabel is False, so only the button
                ' itself shows.
                .Label = ButtonText
                .AutoPostBack = True
                .ButtonOnly = bButtonOnly
                .Enabled = True
                .ShowEmptyLabel = False
                .EnableTheming = True
                .LabelStyle = ""
                .OffsetRight = 1
                .ShowLabel = False
                .Width = iWidth
                If bButtonOnly Then
                    .Width = 94
                    If AdjustWidth Then
                        .Width = iWidth + 3
                    End If
                    .Height = 1
                    ParentBox.Width = .Width
                    ParentBox.Height = 24
                    fillerSpace.Width = 0
                    fillerSpace.ShowLabel = False
                End If
                .ID = ID
            End With

            ParentBox.Items.Add(fbox2)
            tlBar.Items.Add(ParentBox)

            Return fbox2
        End Function

        ''' <summary>
        ''' In FineUI toolbars a fill item pushes every item added after it to the right-hand end.
        ''' </summary>
        Public Shared Sub AddFill(ByRef tlBar As FineUI.Toolbar)
            Dim fill As New ToolbarFill
            tlBar.Items.Add(fill)
        End Sub

        Public Shared Sub AddSeparator(ByRef tlBar As FineUI.Toolbar)
            Dim separator As New ToolbarSeparator
            tlBar.Items.Add(separator)
        End Sub

        ''' <summary>
        ''' Adds static text with an ID so the page can find and change it later. AddLabel below
        ''' does the same without an ID.
        ''' </summary>
        Public Shared Function AddText(ByRef tlBar As FineUI.Toolbar, ByVal txtID As String, ByVal Text As String) As ToolbarText
            Dim tbText As New ToolbarText
            With tbText
                .Text = Text
                .ID = txtID
            End With

            tlBar.Items.Add(tbText)

            Return tbText
        End Function

        Public Shared Function AddLabel(ByRef tlBar As FineUI.Toolbar, ByVal Label As String) As ToolbarText
            Dim lblText As New ToolbarText
            With lblText
                .Text = Label
            End With
            tlBar.Items.Add(lblText)

            Return lblText
        End Function

        ''' <summary>
        ''' Adds a drop-down list with its field label and returns it. bEditable is passed to
        ''' EnableEdit and bAutoPostBack decides whether a change posts back.
        ''' </summary>
        Public Shared Function AddDropDownList(ByRef tlBar As FineUI.Toolbar, ByVal ddlID As String, ByVal ddlLabel As String, Optional ByVal ddlShowRedStar As Boolean = False, Optional ByVal ddlWidth As Integer = 200, Optional ByVal bAutoPostBack As Boolean = False, Optional ByVal bEditable As Boolean = True) As DropDownList
            Dim ddlBox As New DropDownList()

            With ddlBox
                .Hidden = False
                .ID = ddlID
                .Label = ddlLabel
                .ShowRedStar = ddlShowRedStar
                .AutoPostBack = bAutoPostBack
                .EnableEdit = bEditable
                .EnableAjax = True
                .Enabled = True
                .EnableTheming = True
                .Width = ddlWidth
            End With
            tlBar.Items.Add(ddlBox)

            Return ddlBox
        End Function

        ''' <summary>
        ''' Adds a titled button group laid out in bgColumns columns and returns it, so buttons can
        ''' be added to it.
        ''' </summary>
        Public Shared Function AddGroup(ByRef tlBar As FineUI.Toolbar, ByVal bgID As String, ByVal bgTitle As String, Optional ByVal bgColumns As Integer = 1) As ButtonGroup
            Dim btGroup As New ButtonGroup()
            With btGroup
                .Columns = bgColumns
                .Title = bgTitle
                .ID = bgID
            End With
            tlBar.Items.Add(btGroup)
            Return btGroup
        End Function

        ''' <summary>
        ''' Adds a menu button and put it under the parent Menu
        ''' </summary>
        ''' <param name="mParent">the dropdownbutton or the parent button you want to insert the menu</param>
        ''' <param name="mID">Menu button id</param>
        ''' <param name="mText">Button text</param>
        ''' <param name="mEnabled">enabled flag</param>
        ''' <param name="mIcon">Default button ICON</param>
        ''' <param name="mIconURl">Your Custom ICON</param>
        ''' <param name="mNavigateURL">If set the button will navigate to the URL. First, OnClientClick will be triggered so you application can check Spells or Monsters before navigate to new page.</param>
        ''' <returns>the menu button</returns>
        ''' <remarks>You can pass the parent button</remarks>
        Public Shared Function AddButtonMenuButton(ByRef mParent As Button, ByVal mID As String, Optional ByVal mText As String = "", Optional ByVal mEnabled As Boolean = True, Optional ByVal mIcon As Icon = Icon.None, Optional ByVal mIconURl As String = "", Optional ByVal mNavigateURL As String = "", Optional ByVal mOnClientClick As String = "") As MenuButton
            ' Creates a menu button in mParent's drop-down menu and returns it; icon handling is
            ' as in AddSplitButton. When mNavigateURL is set, post back is switched off, the click
            ' only runs the navigation script, and mOnClientClick is not used. Without a URL,
            ' mOnClientClick becomes the click script and post back stays on.
            ' AddSplitButtonMenuButton and AddMenuButtonMenuButton repeat this body for other
            ' parent types.
            Dim mBox As New MenuButton()
            With mBox
                .Enabled = mEnabled
                .Visible = True
                .Text = mText
                .ID = mID
                .EnableAjax = True
                .EnablePostBack = True
                .EnableViewState = False

                If mIcon = 0 Then
                    If Len(mIconURl) > 0 Then .IconUrl = mIconURl
                Else
                    .Icon = mIcon
                End If

                .Hidden = False

                mParent.Menu.Items.Add(mBox)
            End With
            If Len(mNavigateURL) > 0 Then
                mBox.EnablePostBack = False
                If UseParentPath = True Then mNavigateURL = ParentPath & mNavigateURL
                mBox.OnClientClick = "window.location.href = '" & mNavigateURL & "'; return false"
            ElseIf Len(mOnClientClick) > 0 Then
                mBox.OnClientClick = mOnClientClick
            End If
            Return mBox
        End Function

        ''' <summary>
        ''' Same as AddButtonMenuButton, with a SplitButton as parent.
        ''' </summary>
        Public Shared Function AddSplitButtonMenuButton(ByRef mParent As SplitButton, ByVal mID As String, Optional ByVal mText As String = "", Optional ByVal mEnabled As Boolean = True, Optional ByVal mIcon As Icon = Icon.None, Optional ByVal mIconURl As String = "", Optional ByVal mNavigateURL As String = "", Optional ByVal mOnClientClick As String = "") As MenuButton
            Dim mBox As New MenuButton()
            With mBox
                .Enabled = mEnabled
                .Visible = True
                .Text = mText
                .ID = mID
                .EnableAjax = True
                .EnablePostBack = True
                .EnableViewState = False

                If mIcon = 0 Then
                    If Len(mIconURl) > 0 Then .IconUrl = mIconURl
                Else
                    .Icon = mIcon
                End If

                .Hidden = False

                mParent.Menu.Items.Add(mBox)
            End With
            If Len(mNavigateURL) > 0 Then
                mBox.EnablePostBack = False
                If UseParentPath = True Then mNavigateURL = ParentPath & mNavigateURL
                mBox.OnClientClick = "window.location.href = '" & mNavigateURL & "'; return false"
            ElseIf Len(mOnClientClick) > 0 Then
                mBox.OnClientClick = mOnClientClick
            End If
            Return mBox
        End Function
        ''' <summary>
        ''' Adds a menu button to the parent menubutton control
        ''' </summary>
        ''' <param name="mParent">the parent menubutton</param>
        ''' <param name="mID">Menu button id</param>
        ''' <param name="mText">Button text</param>
        ''' <param name="mEnabled">enabled flag</param>
        ''' <param name="mIcon">Default button ICON</param>
        ''' <param name="mIconURl">Your Custom ICON</param>
        ''' <param name="mNavigateURL">If set the button will navigate to the URL. First, OnClientClick will be triggered so you application can check Spells or Monsters before navigate to new page.</param>
        ''' <returns>the menu button</returns>
        ''' <remarks>You can pass the parent button</remarks>
        Public Shared Function AddMenuButtonMenuButton(ByRef mParent As MenuButton, ByVal mID As String, Optional ByVal mText As String = "", Optional ByVal mEnabled As Boolean = True, Optional ByVal mIcon As Icon = Icon.None, Optional ByVal mIconURl As String = "", Optional ByVal mNavigateURL As String = "", Optional ByVal mOnClientClick As String = "") As MenuButton
            ' Same again, with a menu button as parent, which opens a sub-menu one level deeper.
            Dim mBox As New MenuButton()
            With mBox
                .Enabled = mEnabled
                .Visible = True
                .Text = mText
                .ID = mID
                .EnableAjax = True
                .EnablePostBack = True
                .EnableViewState = False

                If mIcon = 0 Then
                    If Len(mIconURl) > 0 Then .IconUrl = mIconURl
                Else
                    .Icon = mIcon
                End If

                .Hidden = False

                mParent.Menu.Items.Add(mBox)
            End With
            If Len(mNavigateURL) > 0 Then
                mBox.EnablePostBack = False
                If UseParentPath = True Then mNavigateURL = ParentPath & mNavigateURL
                mBox.OnClientClick = "window.location.href = '" & mNavigateURL & "'; return false"
            ElseIf Len(mOnClientClick) > 0 Then
                mBox.OnClientClick = mOnClientClick
            End If
            Return mBox
        End Function
        ''' <summary>
        ''' Adds a separator line to the menu
        ''' </summary>
        ''' <param name="mParent">the parent menu button</param>
        ''' <remarks></remarks>
        Public Shared Sub AddButtonMenuSeparator(ByRef mParent As Button)
            ' Appends a separator line to the button's menu. AddMenuHyperLinkMenuSeparator and
            ' AddSplitButtonMenuSeparator do the same for their parent types.
            Dim mBox As New MenuSeparator
            mParent.Menu.Items.Add(mBox)
        End Sub

        Public Shared Sub AddMenuHyperLinkMenuSeparator(ByRef mParent As MenuHyperLink)
            Dim mBox As New MenuSeparator
            mParent.Menu.Items.Add(mBox)
        End Sub

        Public Shared Sub AddSplitButtonMenuSeparator(ByRef mParent As SplitButton)
            Dim mBox As New MenuSeparator
            mParent.Menu.Items.Add(mBox)
        End Sub

        ''' <summary>
        ''' Adds a HyperLink menu button to the parent menu button
        ''' </summary>
        ''' <param name="mParent">the parent button</param>
        ''' <param name="mID"></param>
        ''' <param name="mText">Button text</param>
        ''' <param name="mHyperLink">the hyperlink to be navigated</param>
        ''' <param name="mEnabled">enable flag</param>
        ''' <param name="mIcon"></param>
        ''' <param name="mIconURl"></param>
        ''' <returns>the menuhyperlink button</returns>
        ''' <remarks></remarks>
        Public Shared Function AddButtonMenuHyperLink(ByRef mParent As Button, ByVal mID As String, ByVal mText As String, ByVal mHyperLink As String, Optional ByVal mEnabled As Boolean = True, Optional ByVal mIcon As Icon = Icon.None, Optional ByVal mIconURl As String = "", Optional ByVal mTarget As String = "_self") As MenuHyperLink
            ' Adds a menu item that is a plain link rather than a scripted button: the browser
            ' follows NavigateUrl in mTarget ("_self" by default) with no post back. When
            ' UseParentPath is on, ParentPath is prefixed, so "../" and "frmReports.aspx?report=x"
            ' give "../frmReports.aspx?report=x". Icon handling is as in the button builders.
            Dim mBox As New MenuHyperLink()
            With mBox
                .EnableAjax = True
                .EnableTheming = True
                .EnableViewState = False
                .Enabled = mEnabled
                .Text = mText
                .ID = mID

                If mIcon = 0 Then
                    If Len(mIconURl) > 0 Then .IconUrl = mIconURl
                Else
                    .Icon = mIcon
                End If

                .Hidden = False
                .Target = mTarget
                If UseParentPath = True Then
                    mHyperLink = ParentPath & mHyperLink
                End If
                .NavigateUrl = mHyperLink
            End With
            mParent.Menu.Items.Add(mBox)
            Return mBox
        End Function

        ''' <summary>
        ''' Adds a new split button menu to the parent split button
        ''' </summary>
        ''' <param name="mParent">the split button </param>
        ''' <param name="mID">Button ID</param>
        ''' <param name="mText">Button text</param>
        ''' <param name="mHyperLink">the hyperlink to be navigated</param>
        ''' <param name="mEnabled">enable flag</param>
        ''' <param name="mIcon"></param>
        ''' <param name="mIconURl"></param>
        ''' <returns></returns>
        ''' <remarks>You can feed with the Split button control</remarks>
        Public Shared Function AddSplitButtonMenuHyperLink(ByRef mParent As SplitButton, ByVal mID As String, ByVal mText As String, ByVal mHyperLink As String, Optional ByVal mEnabled As Boolean = True, Optional ByVal mIcon As Icon = Icon.None, Optional ByVal mIconURl As String = "", Optional ByVal mTarget As String = "_self") As MenuHyperLink
            ' Same as AddButtonMenuHyperLink for a split button. The outer AddSplitButtonMenus and
            ' AddSplitButtonMenu build their report and form links through this method.
            Dim mBox As New MenuHyperLink()
            With mBox
                .EnableAjax = True
                .EnableTheming = True
                .EnableViewState = False
                .Enabled = mEnabled
                .Text = mText
                .ID = mID

                If mIcon = 0 Then
                    If Len(mIconURl) > 0 Then .IconUrl = mIconURl
                Else
                    .Icon = mIcon
                End If
                .Hidden = False
                .Target = mTarget
                If UseParentPath = True Then
                    mHyperLink = ParentPath & mHyperLink
                End If
                .NavigateUrl = mHyperLink
            End With
            mParent.Menu.Items.Add(mBox)
            Return mBox
        End Function

        ''' <summary>
        ''' Same again under a menu hyperlink. AddMenuHyperLinkButtonMenus builds its nested report
        ''' links through this method.
        ''' </summary>
        Public Shared Function AddMenuHyperLinkMenuHyperLink(ByRef mParent As MenuHyperLink, ByVal mID As String, ByVal mText As String, ByVal mHyperLink As String, Optional ByVal mEnabled As Boolean = True, Optional ByVal mIcon As Icon = Icon.None, Optional ByVal mIconURl As String = "", Optional ByVal mTarget As String = "_self") As MenuHyperLink
            Dim mBox As New MenuHyperLink()
            With mBox
                .EnableAjax = True
                .EnableTheming = True
                .EnableViewState = False
                .Enabled = mEnabled
                .Text = mText
                .ID = mID

                If mIcon = 0 Then
                    If Len(mIconURl) > 0 Then .IconUrl = mIconURl
                Else
                    .Icon = mIcon
                End If
                .Hidden = False
                .Target = mTarget
                If UseParentPath = True Then
                    mHyperLink = ParentPath & mHyperLink
                End If
                .NavigateUrl = mHyperLink
            End With
            mParent.Menu.Items.Add(mBox)
            Return mBox
        End Function

        ''' <summary>
        ''' Generates a toolbar button that acts like a click button
        ''' </summary>
        ''' <param name="tlBar">Toolbar name</param>
        ''' <param name="bText">Button text</param>
        ''' <param name="bIconURl">Button Icon URL</param>
        ''' <param name="bToolTip">Button tooltip</param>
        ''' <returns>toolbar button</returns>
        ''' <remarks></remarks>
        Public Shared Function AddClickButton(ByRef tlBar As FineUI.Toolbar, ByVal bText As String, ByVal bIconURl As String, ByVal bToolTip As String) As Button
            ' Adds a default-size button that posts back when clicked and shows a custom icon URL.
            ' No ID is assigned, so ASP.NET generates one and the page reaches the button through
            ' the returned object.
            Dim btBox As New Button()
            With btBox
                .Enabled = True
                .Visible = True

                .ToolTip = bToolTip
                .Text = bText

                .Size = ButtonSize.Default
                .EnableAjax = True
                .EnablePostBack = True
                .EnableViewState = False

                .IconUrl = bIconURl

                .Hidden = False
                tlBar.Items.Add(btBox)
            End With
            Return btBox
        End Function

        ''' <summary>
        ''' Generates a toolbar split button with default size
        ''' </summary>
        ''' <param name="tlBar">Toolbar name</param>
        ''' <param name="bID">Button ID</param>
        ''' <param name="bText">Button text</param>
        ''' <param name="bIcon">Icon name</param>
        ''' <param name="bIconURl">Custom Icon URL</param>
        ''' <param name="bToolTip">Button tooltop</param>
        ''' <param name="bNavigateURL">Button's hyperlink. If you set this then OnClientClick will be triggered first. You can check something when user clicks to confirm his deleting.</param>
        ''' <param name="bIconAlign"></param>
        ''' <param name="bScale"></param>
        ''' <returns>toolbar button</returns>
        ''' <remarks></remarks>
        Public Shared Function AddButton(ByRef tlBar As FineUI.Toolbar, ByVal bID As String, Optional ByVal bText As String = "", Optional ByVal bIcon As Icon = Icon.None, Optional ByVal bIconURl As String = "", Optional ByVal bToolTip As String = "", Optional ByVal bNavigateURL As String = "", Optional bOnClientClick As String = "", Optional ByVal bIconAlign As IconAlign = IconAlign.Left, Optional ByVal bScale As ButtonSize = ButtonSize.Default, Optional bArrowAlign As ArrowAlign = ArrowAlign.Right) As Button
            ' Same behaviour as AddSplitButton, but creates a plain Button: navigation script when
            ' bNavigateURL is set, otherwise bOnClientClick with post back left on.
            Dim btBox As New Button()
            With btBox
                .Enabled = True
                .Visible = True

                .ToolTip = bToolTip
                .Text = bText

                .ID = bID
                .Size = bScale
                .EnableAjax = True
                .EnablePostBack = True
                .EnableViewState = False

                .ArrowAlign = bArrowAlign
                .IconAlign = bIconAlign

                If bIcon = 0 Then
                    If Len(bIconURl) > 0 Then .IconUrl = bIconURl
                Else
                    .Icon = bIcon
                End If
                .Hidden = False
                tlBar.Items.Add(btBox)

                If Len(bNavigateURL) > 0 Then
                    .EnablePostBack = False
                    If UseParentPath = True Then bNavigateURL = ParentPath & bNavigateURL
                    .OnClientClick = "window.location.href = '" & bNavigateURL & "'; return false"
                ElseIf Len(bOnClientClick) > 0 Then
                    .OnClientClick = bOnClientClick
                End If
            End With

            Return btBox
        End Function

        ''' <summary>
        ''' Adds a textbox control to the parent toolbar
        ''' </summary>
        ''' <param name="tlBar">the toolbar you want to insert a textbox to </param>
        ''' <param name="txtBoxID"></param>
        ''' <param name="tLabel">textbox label</param>
        ''' <param name="tText">the text</param>
        ''' <param name="tWidth">textbox width</param>
        ''' <returns></returns>
        ''' <remarks>Feed with toolbar</remarks>
        Public Shared Function AddTextBox(ByRef tlBar As FineUI.Toolbar, ByVal txtBoxID As String, ByVal tLabel As String, Optional ByVal tText As String = "", Optional ByVal tWidth As Integer = 200, Optional ByVal tShowRedStar As Boolean = False, Optional ByVal tEmptyText As String = "", Optional ByVal tTextMode As TextMode = TextMode.SingleLine, Optional ByVal tRequired As Boolean = False, Optional ByVal tRequiredText As String = "", Optional bAutoPostBack As Boolean = False) As TextBox
            ' Puts a FineUI TextBox inside an auto-sized panel without border or header, so its
            ' label can show beside it in the toolbar, and returns the text box. Required and
            ' RequiredMessage are the box's own required-field settings; the red star is only a
            ' visual mark. Ajax and view state are off for the box.
            Dim ParentBox As Panel = New Panel()
            With ParentBox
                .ShowBorder = False
                .ShowHeader = False
                .EnableAjax = True
                .AutoHeight = True
                .AutoWidth = True
            End With

            Dim tbox As TextBox = New TextBox()
            With tbox
                .Text = tText
                .TextMode = tTextMode
                .EmptyText = tEmptyText
                .Hidden = False
                .ID = txtBoxID
                .Label = tLabel
                .Required = tRequired
                .RequiredMessage = tRequiredText
                .ShowRedStar = tShowRedStar
                .Width = tWidth
                .ShowLabel = True
                .EnableAjax = False
                .EnableViewState = False
                .AutoPostBack = bAutoPostBack
            End With
            ParentBox.Items.Add(tbox)

            tlBar.Items.Add(ParentBox)

            Return tbox

        End Function

        ''' <summary>
        ''' Adds a triggerBox to the toobar
        ''' </summary>
        ''' <param name="tlBar">the Toolbar name</param>
        ''' <param name="triggerID">Unique ID for each instance on aspx page</param>
        ''' <param name="Label">the Label put in front of triggerBox</param>
        ''' <param name="Text">the initial value</param>
        ''' <param name="tIcon">triggerBox button image type</param>
        ''' <param name="EmptyText">watermark</param>
        ''' <param name="tWidth">triggerBox width</param>
        ''' <returns>TriggerBox object</returns>
        ''' <remarks>feed with toolbar</remarks>
        Public Shared Function AddTriggerBox(ByRef tlBar As FineUI.Toolbar, ByVal triggerID As String, ByVal Label As String, Optional ByVal Text As String = "", Optional ByVal tIcon As TriggerIcon = TriggerIcon.Search, Optional ByVal EmptyText As String = "", Optional ByVal tWidth As Integer = 500) As TriggerBox
            ' Adds an editable text box with a trigger button (a search icon by default) and
            ' returns it. Its red star is shown on every box made here. The page hooks the
            ' trigger's events on the returned object.
            Dim tTrgBox As New TriggerBox()

            With tTrgBox
                .EmptyText = EmptyText
                .ID = triggerID
                .ShowTrigger = True
                .EnableEdit = True
                .Label = Label
                .ShowRedStar = True
                .Hidden = False
                .TriggerIcon = tIcon
                .Text = Text
                .Width = tWidth
            End With
            tlBar.Items.Add(tTrgBox)

            Return tTrgBox

        End Function
    End Class

    ''' <summary>
    ''' Helpers for a FineUI Tree. Node IDs are stored lower-cased and every lookup lower-cases the
    ''' ID it is given, so "Node1" and "node1" name the same node. CheckedKeys and
    ''' CheckedKeysValidate are shared state: after SetKeysToCheck or SetItemsToCheck, the AddItem
    ''' and AddChildItem builders pre-check nodes whose ID is in the list, until Clear resets it.
    ''' </summary>
    Public Class TreeView
        ''' <summary>
        ''' A ";"-separated list of node IDs, compared with the ID as passed in (before lower-casing
        ''' and without trimming). So "A;b" pre-checks IDs "A" and "b" but not "a" or " b".
        ''' </summary>
        Public Shared Property CheckedKeys As String = ""
        ''' <summary>
        ''' CheckedKeys is consulted only while this is True. Being Shared, the flag set while
        ''' building one tree stays in force for tree building on any page or request until Clear
        ''' runs.
        ''' </summary>
        Public Shared Property CheckedKeysValidate As Boolean = False

        ''' <summary>
        ''' Enables or disables the icons for TreeView
        ''' </summary>
        ''' <param name="tvParent">Parent Treeview control</param>
        ''' <param name="nValue">True | False</param>
        ''' <remarks></remarks>
        Public Shared Sub EnableIcons(ByRef tvParent As Tree, ByVal nValue As Boolean)
            tvParent.EnableIcons = nValue
        End Sub

        ''' <summary>
        ''' Sets Expanded on the top-level nodes only; deeper nodes keep their own state. Passing
        ''' bExpand True expands the top level instead.
        ''' </summary>
        Public Shared Sub Collapse(ByRef tvParent As Tree, Optional ByVal bExpand As Boolean = False)
            Dim xNode As TreeNode

            For Each xNode In tvParent.Nodes
                xNode.Expanded = bExpand
            Next
        End Sub

        Public Shared Sub SingleExpand(ByRef tvParent As Tree, ByVal nValue As Boolean)
            tvParent.EnableSingleExpand = nValue
        End Sub

        Public Shared Sub UseArrows(ByRef tvParent As Tree, ByVal nValue As Boolean)
            tvParent.EnableArrows = nValue
        End Sub

        Public Shared Sub AutoScroll(ByRef tvParent As Tree, ByVal nValue As Boolean)
            tvParent.AutoScroll = nValue
        End Sub

        Public Shared Sub EnableLines(ByRef tvParent As Tree, ByVal nValue As Boolean)
            tvParent.EnableLines = nValue
        End Sub

        Public Shared Sub Animate(ByRef tvParent As Tree, ByVal nValue As Boolean)
            tvParent.EnableAnimate = nValue
        End Sub

        Public Shared Sub EnableMultipleSelect(ByRef tvParent As Tree, ByVal nValue As Boolean)
            tvParent.EnableMultiSelect = nValue
        End Sub

        ''' <summary>
        ''' Adds the node to the tree's selection while keeping the nodes already selected; an ID
        ''' with no matching node is ignored. TypeName(...) = "Nothing" is the null test used
        ''' throughout this class.
        ''' </summary>
        Public Shared Sub NodeSelect(ByRef tvParent As Tree, ByVal NodeID As String)
            Dim nArray As List(Of String)
            Dim nNode As TreeNode

            nNode = tvParent.FindNode(NodeID.ToLower)
            If TypeName(nNode) = "Nothing" Then
                Exit Sub
            End If
            nArray = New List(Of String)(tvParent.SelectedNodeIDArray)
            nArray.Add(NodeID.ToLower)

            tvParent.SelectedNodeIDArray = nArray.ToArray()

        End Sub

        ''' <summary>
        ''' True when FindNode locates a node with the lower-cased ID.
        ''' </summary>
        Public Shared Function NodeExists(ByRef tvParent As Tree, ByVal NodeID As String) As Boolean
            Dim nNode As TreeNode
            nNode = tvParent.FindNode(NodeID.ToLower)
            If (TypeName(nNode) = "Nothing") Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Copies a node's new check state onto its child collection, for use from the tree's check
        ''' event. The tree's CheckAllNodes or UncheckAllNodes does the work.
        ''' </summary>
        Public Shared Sub CheckChildren(ByRef tvTree As Tree, ByVal e As TreeCheckEventArgs)
            If (e.Checked) Then
                tvTree.CheckAllNodes(e.Node.Nodes)
            Else
                tvTree.UncheckAllNodes(e.Node.Nodes)
            End If

        End Sub

        ''' <summary>
        ''' Recursive form: sets isChecked on every node in the collection and descends into each
        ''' non-leaf node, so a whole subtree follows its parent.
        ''' </summary>
        Public Shared Sub CheckChildren(ByVal tvNodes As TreeNodeCollection, ByVal isChecked As Boolean)
            For Each item As TreeNode In tvNodes
                item.Checked = isChecked
                If Not item.Leaf Then
                    CheckChildren(item.Nodes, isChecked)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Empties the tree, drops the pre-check list and restores this file's display defaults:
        ''' lines, animation, auto-scroll, icons, multi-select and Ajax on, arrows off.
        ''' </summary>
        Public Shared Sub Clear(ByRef tvParent As Tree)
            tvParent.Nodes.Clear()

            CheckedKeys = ""
            CheckedKeysValidate = False

            tvParent.EnableLines = True
            tvParent.EnableAnimate = True
            tvParent.AutoScroll = True
            tvParent.EnableIcons = True
            tvParent.EnableArrows = False
            tvParent.EnableMultiSelect = True
            tvParent.EnableAjax = True

        End Sub

        ''' <summary>
        ''' Stores a ";"-separated ID list for later AddItem and AddChildItem calls. Nodes already
        ''' in the tree are not touched; SetCheckIDsFromMV does that.
        ''' </summary>
        Public Shared Sub SetKeysToCheck(ByVal strKeys As String)
            CheckedKeysValidate = True
            CheckedKeys = strKeys
        End Sub
        ''' <summary>
        ''' Same as SetKeysToCheck, with the list joined by ";" through the shared list helper.
        ''' </summary>
        Public Shared Sub SetItemsToCheck(ByVal ItemIDs As List(Of String))
            CheckedKeysValidate = True
            CheckedKeys = clsDL.ListToString(ItemIDs, ";")
        End Sub

        ''' <summary>
        ''' Returns the NodeID of each checked node (lower-cased, as the builders store them) in the
        ''' order GetCheckedNodes gives. The list is empty when nothing is checked.
        ''' </summary>
        Public Shared Function GetCheckedIDs(ByRef tvParent As FineUI.Tree) As List(Of String)
            Dim nNode As TreeNode
            Dim nCheckedKeys As New List(Of String)
            For Each nNode In tvParent.GetCheckedNodes
                nCheckedKeys.Add(nNode.NodeID)
            Next
            Return nCheckedKeys
        End Function

        ''' <summary>
        ''' Joins the checked IDs with Delim, e.g. "a;b".
        ''' </summary>
        Public Shared Function GetCheckedKeys(ByRef tvParent As FineUI.Tree, Optional ByVal Delim As String = ";") As String
            Return clsDL.ListToString(GetCheckedIDs(tvParent), Delim)
        End Function

        Public Shared Function CheckedIDs(ByRef tvParent As FineUI.Tree) As List(Of String)

            Return GetCheckedIDs(tvParent)

        End Function


        ''' <summary>
        ''' Checks existing nodes named in a delimited key list, or unchecks them when bCheck is
        ''' False. Keys are lower-cased but not trimmed individually, so "a; b" finds "a" but looks
        ''' for " b". A blank list does nothing and unknown IDs are skipped.
        ''' </summary>
        Public Shared Sub SetCheckIDsFromMV(ByVal tvParent As FineUI.Tree, ByVal NodeKeys As String, Optional ByVal bCheck As Boolean = True, Optional Delim As String = ";")
            Dim nMax As Integer = 0
            Dim i As Integer = 0
            Dim BoxID As String = ""
            Dim xNode As TreeNode

            NodeKeys = NodeKeys.Trim
            If Len(NodeKeys.Trim) = 0 Then Exit Sub

            Dim vData() As String = Split(NodeKeys, Delim)
            nMax = vData.Length - 1
            For i = 0 To nMax
                BoxID = vData(i)
                xNode = tvParent.FindNode(BoxID.ToLower)
                If TypeName(xNode) <> "Nothing" Then
                    xNode.Checked = bCheck
                End If
            Next
        End Sub

        ''' <summary>
        ''' Short form: a root node with a built-in icon and no link. bAutoPostback sets both
        ''' EnablePostBack and AutoPostBack, so one flag turns on both post-back settings.
        ''' </summary>
        Public Shared Function AddItem(ByRef tvParent As Tree, _
                ByVal ID As String, _
                ByVal Text As String, _
                ByVal Icon As Icon, _
                ByVal bExpanded As Boolean,
                ByVal bCheckBox As Boolean,
                ByVal bAutoPostback As Boolean
                 ) As TreeNode

            Return AddItem(tvParent, ID, Text, Icon, "", "", "_self", bExpanded, "", bCheckBox, False, False, "", bAutoPostback, bAutoPostback, "", "")

        End Function

        ''' <summary>
        ''' Adds a main branch to the TreeView
        ''' </summary>
        ''' <param name="tvParent">Parent TreeView</param>
        ''' <param name="ID">Branch ID (IE, server, table,...)</param>
        ''' <param name="Text">Branch text</param>
        ''' <param name="IconURL">a custom Icon to show next to the branch name</param>
        ''' <param name="NavigateURL">a hyperlink to be navigated if the branch is clicked</param>
        ''' <param name="bExpanded">whether the item is automatically expanded</param>
        ''' <param name="bCheckBox">whether to show a CheckBox</param>
        ''' <param name="bAutoPostBack">If true, the tree will do postback whenever the CheckBox status changes</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function AddItem(ByRef tvParent As Tree, ByVal ID As String, ByVal Text As String, ByVal IconURL As String, ByVal NavigateURL As String, Optional ByVal bExpanded As Boolean = False, Optional ByVal bCheckBox As Boolean = False, Optional ByVal bAutoPostBack As Boolean = False) As TreeNode

            ' Root node with a custom icon name instead of a built-in icon; the name goes through
            ' ImagesFolder and ImageSuffix in the full overload.
            Return AddItem(tvParent, ID, Text, Icon.None, IconURL, NavigateURL, "_self", bExpanded, "", bCheckBox, False, False, "", bAutoPostBack, bAutoPostBack, "", "")

        End Function
        ''' <summary>
        ''' Root node without an ID. Its NodeID is "", so the find helpers cannot tell several such
        ''' nodes apart.
        ''' </summary>
        Public Shared Function AddItem(ByRef tvParent As Tree, ByVal Text As String, ByVal IconURL As String, ByVal NavigateURL As String, ByVal Target As String) As TreeNode

            Return AddItem(tvParent, "", Text, Icon.None, IconURL, NavigateURL, Target, False, "", False, False, False, "", False, False, "", "")

        End Function

        ''' <summary>
        ''' Adds a menu item to the tree control
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function AddItem(ByRef tvParent As Tree, _
                ByVal ID As String, _
                ByVal Text As String, _
                ByVal Icon As Icon, _
                ByVal IconURL As String, _
                ByVal NavigateURL As String, _
                Optional ByVal Target As String = "_self", _
                Optional ByVal Expanded As Boolean = False, _
                Optional ByVal OnClientClick As String = "", _
                Optional ByVal EnableCheckBox As Boolean = False, _
                Optional ByVal Checked As Boolean = False, _
                Optional ByVal Leaf As Boolean = False, _
                Optional ByVal ToolTip As String = "", _
                Optional ByVal EnablePostBack As Boolean = False, _
                Optional ByVal AutoPostBack As Boolean = False, _
                Optional ByVal CommandName As String = "", _
                Optional ByVal CommandArguement As String = "") As TreeNode

            ' Creates a root node and returns it. With a zero icon value, IconURL is a bare name
            ' wrapped by ImagesFolder and ImageSuffix ("folder" becomes "~/images/folder.gif") and
            ' then prefixed with ParentPath when UseParentPath is on. Any other value uses the
            ' built-in icon. NavigateURL also receives ParentPath. Checked is forced True when the
            ' pre-check list holds ID.
            Dim nNode As New TreeNode()

            If CheckedKeysValidate Then
                Dim aKeys() As String = Split(CheckedKeys, ";")
                If aKeys.Contains(ID) Then Checked = True
            End If
            With nNode
                ' Stored lower-cased so it matches the lower-cased IDs that FindNode is always
                ' given.
                .NodeID = ID.ToLower
                If Icon = 0 Then
                    If Len(IconURL) > 0 Then
                        .IconUrl = ImagesFolder & IconURL & ImageSuffix
                        If UseParentPath = True Then
                            .IconUrl = ParentPath & .IconUrl
                        End If
                    End If
                Else
                    .Icon = Icon
                End If
                .Text = Text
                .Expanded = Expanded
                .Leaf = Leaf
                .EnablePostBack = EnablePostBack
                .AutoPostBack = AutoPostBack
                .Checked = Checked
                .NavigateUrl = NavigateURL
                If UseParentPath = True Then
                    .NavigateUrl = ParentPath & .NavigateUrl
                End If
                .OnClientClick = OnClientClick
                .Target = Target
                .EnableCheckBox = EnableCheckBox

                .CommandName = CommandName
                .CommandArgument = CommandArguement
            End With

            tvParent.Nodes.Add(nNode)

            Return nNode

        End Function

        ''' <summary>
        ''' Expands or collapses one node found by its lower-cased ID; a missing ID is ignored.
        ''' </summary>
        Public Shared Sub NodeExpand(ByVal treeV As Tree, ByVal ID As String, Optional ByVal bExpand As Boolean = True)
            Dim nNode As New TreeNode()
            nNode = treeV.FindNode(ID.ToLower)
            If TypeName(nNode) = "Nothing" Then Exit Sub
            nNode.Expanded = bExpand
        End Sub

        ''' <summary>
        ''' Returns "" when no node has that ID.
        ''' </summary>
        Public Shared Function NodeText(ByVal treeV As Tree, ByVal ID As String) As String
            Dim nNode As New TreeNode()
            nNode = treeV.FindNode(ID.ToLower)
            If TypeName(nNode) = "Nothing" Then Return ""
            Return nNode.Text
        End Function

        ''' <summary>
        ''' Removes the node from its parent's child collection, or from the tree's root collection
        ''' when it has no parent. A missing ID is ignored.
        ''' </summary>
        Public Shared Sub NodeDelete(ByVal treeV As Tree, ByVal ID As String)
            Dim nNode As New TreeNode()
            nNode = treeV.FindNode(ID.ToLower)
            If TypeName(nNode) = "Nothing" Then Exit Sub
            If nNode.ParentNode Is Nothing Then treeV.Nodes.Remove(nNode) Else nNode.ParentNode.Nodes.Remove(nNode)
        End Sub

        ''' <summary>
        ''' Returns False when no node has that ID; otherwise the text is replaced and True
        ''' returned.
        ''' </summary>
        Public Shared Function NodeRename(ByVal treeV As Tree, ByVal ID As String, ByVal Text As String) As Boolean
            Dim nNode As New TreeNode()
            nNode = treeV.FindNode(ID.ToLower)
            If TypeName(nNode) = "Nothing" Then Return False
            nNode.Text = Text
            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing when the lower-cased ID is not found.
        ''' </summary>
        Public Shared Function NodeFind(ByVal treeV As Tree, ByVal ID As String) As FineUI.TreeNode
            Dim nNode As New TreeNode()
            nNode = treeV.FindNode(ID.ToLower)
            If TypeName(nNode) = "Nothing" Then Return Nothing
            Return nNode

        End Function

        ''' <summary>
        ''' Like NodeRename, also replacing the link. URL is stored as given, without ParentPath.
        ''' </summary>
        Public Shared Function NodeRename(ByVal treeV As Tree, ByVal ID As String, ByVal Text As String, ByVal URL As String) As Boolean
            Dim nNode As New TreeNode()
            nNode = treeV.FindNode(ID.ToLower)
            If TypeName(nNode) = "Nothing" Then Return False
            nNode.Text = Text
            nNode.NavigateUrl = URL
            Return True
        End Function

        ''' <summary>
        ''' Short form: passes Icon.None explicitly so IconURL is used, and one flag drives both
        ''' post-back settings.
        ''' </summary>
        Public Shared Function AddChildItem(ByRef treeV As Tree, ByVal ParentID As String, ByVal ID As String, ByVal Text As String, ByVal IconURL As String, Optional ByVal NavigateURL As String = "", Optional ByVal bExpanded As Boolean = False, Optional ByVal bCheckBox As Boolean = False, Optional ByVal bAutoPostBack As Boolean = False) As TreeNode

            Return AddChildItem(treeV, ParentID, ID, Text, Icon.None, IconURL, NavigateURL, "_self", bExpanded, "", bCheckBox, False, False, "", bAutoPostBack, bAutoPostBack, "", "")

        End Function

        ''' <summary>
        ''' Adds a child under the node whose lower-cased ID is ParentID and returns it, or returns
        ''' Nothing when there is no such parent. Unlike AddItem, the default icon is BuildingKey,
        ''' so IconURL is used only when Icon.None is passed. Neither the icon URL nor NavigateURL
        ''' receives ParentPath here.
        ''' </summary>
        Public Shared Function AddChildItem(ByRef treeV As Tree, _
                ByVal ParentID As String, _
                ByVal ID As String, _
                ByVal Text As String, _
                Optional ByVal Icon As Icon = Icon.BuildingKey, _
                Optional ByVal IconURL As String = "", _
                Optional ByVal NavigateURL As String = "", _
                Optional ByVal Target As String = "_self", _
                Optional ByVal Expanded As Boolean = False, _
                Optional ByVal OnClientClick As String = "", _
                Optional ByVal EnableCheckBox As Boolean = False, _
                Optional ByVal Checked As Boolean = False, _
                Optional ByVal Leaf As Boolean = False, _
                Optional ByVal ToolTip As String = "", _
                Optional ByVal EnablePostBack As Boolean = False, _
                Optional ByVal AutoPostBack As Boolean = False, _
                Optional ByVal CommandName As String = "", _
                Optional ByVal CommandArguement As String = "") As TreeNode

            Dim nNode As New TreeNode()
            Dim pNode As New TreeNode()

            If CheckedKeysValidate Then
                Dim aKeys() As String = Split(CheckedKeys, ";")
                If aKeys.Contains(ID) Then Checked = True
            End If
            pNode = treeV.FindNode(ParentID.ToLower)
            If TypeName(pNode) = "Nothing" Then Return Nothing

            With nNode
                .NodeID = ID.ToLower
                If Icon <> FineUI.Icon.None Then
                    .Icon = Icon
                Else
                    If Len(IconURL) > 0 Then .IconUrl = ImagesFolder & IconURL & ImageSuffix
                End If

                .Text = Text
                .Expanded = Expanded
                .Leaf = Leaf
                .EnablePostBack = EnablePostBack
                .AutoPostBack = AutoPostBack
                .Checked = Checked
                .NavigateUrl = NavigateURL
                .OnClientClick = OnClientClick
                .Target = Target
                .EnableCheckBox = EnableCheckBox

                .CommandName = CommandName
                .CommandArgument = CommandArguement
            End With
            pNode.Nodes.Add(nNode)

            Return nNode

        End Function

        ''' <summary>
        ''' Same as the previous overload with the parent node given directly. A Nothing parent
        ''' returns Nothing.
        ''' </summary>
        Public Shared Function AddChildItem(ByRef tvParent As TreeNode, _
                ByVal ID As String, _
                ByVal Text As String, _
                Optional ByVal Icon As Icon = Icon.BuildingKey, _
                Optional ByVal IconURL As String = "", _
                Optional ByVal NavigateURL As String = "", _
                Optional ByVal Target As String = "_self", _
                Optional ByVal Expanded As Boolean = False, _
                Optional ByVal OnClientClick As String = "", _
                Optional ByVal EnableCheckBox As Boolean = False, _
                Optional ByVal Checked As Boolean = False, _
                Optional ByVal Leaf As Boolean = False, _
                Optional ByVal ToolTip As String = "", _
                Optional ByVal EnablePostBack As Boolean = False, _
                Optional ByVal AutoPostBack As Boolean = False, _
                Optional ByVal CommandName As String = "", _
                Optional ByVal CommandArguement As String = "") As TreeNode

            Dim nNode As New TreeNode()

            If CheckedKeysValidate Then
                Dim aKeys() As String = Split(CheckedKeys, ";")
                If aKeys.Contains(ID) Then Checked = True
            End If

            If (TypeName(tvParent) = "Nothing") Then Return Nothing

            With nNode
                .NodeID = ID.ToLower
                If Icon <> FineUI.Icon.None Then
                    .Icon = Icon
                Else
                    If Len(IconURL) > 0 Then .IconUrl = ImagesFolder & IconURL & ImageSuffix
                End If
                .Text = Text
                .Expanded = Expanded
                .Leaf = Leaf
                .EnablePostBack = EnablePostBack
                .AutoPostBack = AutoPostBack
                .Checked = Checked
                .NavigateUrl = NavigateURL
                .OnClientClick = OnClientClick
                .Target = Target
                .EnableCheckBox = EnableCheckBox

                .CommandName = CommandName
                .CommandArgument = CommandArguement
            End With
            tvParent.Nodes.Add(nNode)

            Return nNode

        End Function
    End Class

    ''' <summary>
    ''' Builds a ribbon header from shared controls. The page assigns ParentPanel, sets
    ''' TopMenuVisible and ShowBorder, then calls Initialize, which creates TopRegion, TopMenu and
    ''' TopTabStrip and replaces ParentPanel's items with the new region. AddTab needs TopTabStrip,
    ''' so it works only after Initialize. AddGroup needs a tab made by AddTab, and AddButton goes
    ''' into the groups AddGroup returns.
    ''' </summary>
    Public Class Ribbon
        ''' <summary>
        ''' Shared, so one ribbon's controls are held for the whole application rather than per
        ''' page.
        ''' </summary>
        Public Shared WithEvents ParentPanel As FineUI.RegionPanel
        Public Shared WithEvents TopRegion As FineUI.Region
        Public Shared WithEvents TopMenu As FineUI.Toolbar
        Public Shared WithEvents TopTabStrip As FineUI.TabStrip
        Public Shared WithEvents TabMenu As FineUI.Toolbar
        Public Shared Property TopMenuVisible As Boolean
        Public Shared Property ShowBorder As Boolean

        ''' <summary>
        ''' Adds a titled group to the ribbon toolbar that AddTab places as the tab's first item; a
        ''' tab built another way must also hold a toolbar at item 0. grpColumns sets the layout
        ''' and, for large buttons, their row span.
        ''' </summary>
        Public Shared Function AddGroup(ByVal tabOwner As Tab, ByVal grpID As String, ByVal grpName As String, ByVal grpColumns As Integer) As ButtonGroup
            Dim btGroup As New ButtonGroup()
            Dim btBox As New FineUI.Toolbar()
            With btGroup
                .ID = grpID
                .Title = grpName
                .Columns = grpColumns
            End With
            ' Item 0 is the toolbar AddTab put there; the Toolbar created above is simply replaced
            ' by it.
            btBox = tabOwner.Items.Item(0)
            btBox.Items.Add(btGroup)
            Return btGroup
        End Function

        ''' <summary>
        ''' Adds a Ribbon Button and put on a group
        ''' </summary>
        ''' <param name="grpID">the parent group</param>
        ''' <param name="bID">Button's ID</param>
        ''' <param name="bText">Button's Text</param>
        ''' <param name="bScale">the button's scale size</param>
        ''' <param name="bIcon">the Default button ICON</param>
        ''' <param name="bIconURl">Your custom ICON</param>
        ''' <param name="bToolTip">Tool Tip</param>
        ''' <param name="bIconAlign">Default to Left</param>
        ''' <param name="bArrowAlign">Default to right. You can set to bottom also</param>
        ''' <param name="bRowSpan">Row Span option </param>
        ''' <param name="bNavigateURL">If set the button will navigate to the URL. First, OnClientClick will be triggered so you application can check Spells or Monsters before navigate to new page.</param>
        ''' <param name="bOnClientClick"></param>
        ''' <returns>the ribbon button</returns>
        ''' <remarks></remarks>
        Public Shared Function AddButton(ByRef grpID As ButtonGroup, ByVal bID As String, ByVal bText As String, ByVal bScale As ButtonSize, Optional ByVal bIcon As Icon = Icon.None, Optional ByVal bIconURl As String = "", Optional ByVal bToolTip As String = "", Optional ByVal bIconAlign As IconAlign = IconAlign.Left, Optional ByVal bArrowAlign As ArrowAlign = ArrowAlign.Right, Optional ByVal bRowSpan As Integer = 1, Optional ByVal bNavigateURL As String = "", Optional ByVal bOnClientClick As String = "") As Button
            ' Adds a button to a ribbon group. Post back is off in every case, so the button acts
            ' only through bNavigateURL or bOnClientClick, with the URL taking precedence. A Large
            ' button gets its icon on top and spans as many rows as the group has columns,
            ' replacing bRowSpan: in a 3-column group it gets RowSpan 3.
            Dim btBox As New Button()
            With btBox
                .Enabled = True
                .Visible = True

                .ToolTip = bToolTip
                .Text = bText

                .ID = bID
                .Size = bScale
                .ArrowAlign = bArrowAlign
                .IconAlign = bIconAlign
                .EnablePostBack = False
                .RowSpan = bRowSpan
                Select Case bScale
                    Case ButtonSize.Large
                        .IconAlign = IconAlign.Top
                        .RowSpan = grpID.Columns
                End Select
                If bIcon = 0 Then
                    If Len(bIconURl) > 0 Then .IconUrl = bIconURl
                Else
                    .Icon = bIcon
                End If
                .Hidden = False

                grpID.Items.Add(btBox)

                If Len(bNavigateURL) > 0 Then
                    .EnablePostBack = False
                    If UseParentPath = True Then bNavigateURL = ParentPath & bNavigateURL
                    .OnClientClick = "window.location.href = '" & bNavigateURL & "'; return false"
                ElseIf Len(bOnClientClick) > 0 Then
                    .OnClientClick = bOnClientClick
                End If
            End With

            Return btBox
        End Function

        ''' <summary>
        ''' Creates a tab whose only item is a ribbon-style toolbar with ID tabID &amp; "_Menu",
        ''' adds the tab to TopTabStrip and returns it. tabEnabled applies to both the tab and its
        ''' toolbar. With a zero tabIcon, tabIconURL is used. TopTabStrip is Nothing until
        ''' Initialize runs.
        ''' </summary>
        Public Shared Function AddTab(ByVal tabID As String, ByVal tabTitle As String, Optional ByVal tabIcon As Icon = Icon.BuildingKey, Optional ByVal tabIconURL As String = "", Optional ByVal tabEnabled As Boolean = True, Optional ByVal tabEnableClose As Boolean = False) As Tab
            Dim tBox As New Tab()
            Dim tlBox As New FineUI.Toolbar()

            With tlBox
                .ID = tabID & "_Menu"
                .IsRibbon = True
                .EnableAjax = True
                .Enabled = tabEnabled
            End With

            With tBox
                .ID = tabID
                .EnableAjax = True
                .EnableClose = tabEnableClose
                .EnableBackgroundColor = True
                .Enabled = tabEnabled

                .Icon = tabIcon
                If tabIcon = 0 Then
                    If Len(tabIconURL) > 0 Then .IconUrl = tabIconURL
                Else
                    .Icon = tabIcon
                End If

                .Title = tabTitle

            End With

            tBox.Items.Add(tlBox)
            TopTabStrip.Items.Add(tBox)

            Return tBox

        End Function

        ''' <summary>
        ''' Creates a fresh region, menu and tab strip on each call, so calling it again discards
        ''' earlier tabs. The top region is 123 high, or 150 when TopMenuVisible places the menu
        ''' toolbar above the tabs. ParentPanel must already be assigned, since its items are
        ''' cleared and replaced at the end.
        ''' </summary>
        Public Shared Sub Initialize()

            TopRegion = New FineUI.Region()
            TopMenu = New FineUI.Toolbar()
            TopTabStrip = New FineUI.TabStrip()

            With TopTabStrip
                .ID = "topTabStrip"
                .ShowBorder = False
                .EnableTabCloseMenu = True
                .EnableBackgroundColor = True
            End With

            With TopMenu
                .ID = "topMenu"
                .IsRibbon = False
                .Width = 200
                .Visible = Ribbon.TopMenuVisible
            End With

            With TopRegion
                .ID = "topRegion"
                .ShowBorder = Ribbon.ShowBorder
                .ShowHeader = False
                .Margins = "0 0 0 0"
                .Position = Position.Top
                .Height = 123
                .EnableBackgroundColor = True
                If Ribbon.TopMenuVisible Then
                    .Items.Add(TopMenu)
                    .Height = 150
                End If
                .Items.Add(TopTabStrip)
            End With

            ParentPanel.Items.Clear()
            ParentPanel.Items.Add(TopRegion)

        End Sub

    End Class

    ''' <summary>
    ''' Configures a FineUI grid from shared settings. The usual order is: Clear, which binds
    ''' GridName, resets settings and creates empty column and parameter lists; then the Add*
    ''' methods, plus AddParameter, Filter and OrderBy if needed; then BuildSelectCommand; and
    ''' finally Update, which builds the columns and binds the data. Add* and AddParameter need a
    ''' prior Clear, since the lists are created there. Every setting is Shared across all pages and
    ''' requests.
    ''' </summary>
    Public Class Grid
        Public Shared Property EnableRowClick As Boolean = False
        Public Shared Property ForceFitAllTime As Boolean = True
        Public Shared Property EnableRowDoubleClick As Boolean = False
        ''' <summary>
        ''' Comma-separated key column names. Update splits them into the grid's keys, and RowID and
        ''' SelectedRowID read key values in this order.
        ''' </summary>
        Public Shared Property DataKeyNames As String
        ''' <summary>
        ''' Column definitions in the order added. Update turns each one into a grid column, and
        ''' BuildSelectCommand takes the selected field names from them.
        ''' </summary>
        Private Shared BoundFields As List(Of BoundField)
        Private Shared Parameters As List(Of Parameter)
        ''' <summary>
        ''' Set by BuildSelectCommand and run by BindDataTable or BindDataTableCompact. It can also
        ''' be assigned directly before Update to use custom SQL.
        ''' </summary>
        Public Shared Property SelectCommand As String
        ''' <summary>
        ''' The grid most recently handed to Clear, Sort or a row helper. Update and the PageCount
        ''' and RecordCount properties act on it.
        ''' </summary>
        Public Shared Property GridName As FineUI.Grid
        Public Shared Property PageSize As Integer = 15
        Public Shared Property AllowPaging As Boolean = True
        Public Shared Property AllowSorting As Boolean = True
        Public Shared Property AllowEdit As Boolean = False
        Public Shared Property LoadMask As Boolean = False
        Public Shared Property Title As String = ""
        Public Shared Property ShowBorder As Boolean = False
        Public Shared Property ShowHeader As Boolean = False
        ''' <summary>
        ''' Adds "TOP 200 " to the generated select. Clear sets it False even though it starts True.
        ''' </summary>
        Public Shared Property Top200 As Boolean = True
        Public Shared Property EnableRowNumber As Boolean = True
        Public Shared Property AutoHeight As Boolean = True
        Public Shared Property AutoPostBack As Boolean = True
        Public Shared Property EnableCheckBoxSelect As Boolean = True
        ''' <summary>
        ''' Declared without an As clause, so this is an Object holding "ASC" or "DESC".
        ''' </summary>
        Public Shared Property SortDirection = "ASC"
        ''' <summary>
        ''' When True, Update reads through the SQL Server Compact path instead of SqlClient. Clear
        ''' does not reset it.
        ''' </summary>
        Public Shared Property UseSQLCompact As Boolean = False
        Public Shared Property SortColumn As String = ""
        Public Shared Property ParentForm As String = ""
        Public Shared Property CssClass As String = ""
        Public Shared Property CssStyle As String = ""
        Public Shared Property AutoWidth As Boolean = True
        Public Shared Property EnableAlternateRowColor As Boolean = True
        Public Shared Property EnableCollapse As Boolean = True
        Public Shared Property EnableMouseOverColor As Boolean = True
        Public Shared Property EnableMultiSelect As Boolean = True
        Public Shared Property EnableViewState As Boolean = False
        Public Shared Property TableName As String
        Public Shared Property EnableAjax As Boolean = True
        Public Shared Property ColumnLines As Boolean = True
        ''' <summary>
        ''' The last DataSet read or copied by Update. Sort falls back on its first table.
        ''' </summary>
        Public Shared Property DataSource As DataSet
        Public Shared Property Filter As String = ""
        Public Shared Property OrderBy As String = ""
        ''' <summary>
        ''' When non-empty, Update uses this field as the tooltip field of every column, whatever
        ''' the column's own setting.
        ''' </summary>
        Public Shared Property ToolTipField As String = ""
        ''' <summary>
        ''' Copied to the grid by Update. The selection helpers read the grid's value to decide
        ''' whether selected row indexes are page-relative.
        ''' </summary>
        Public Shared Property IsDatabasePaging As Boolean = False
        Public Shared Property RowHeight As Integer = 0
        Public Shared Property OnRowCommand As String = "grdViews_RowCommand"
        Public Shared Property OnSort As String = "grdViews_Sort"
        Public Shared Property OnPageIndexChange As String = "grdViews_PageIndexChange"
        Public Shared Property OnRowDataBound As String = "grdViews_RowDataBound"
        Public Shared Property OnPreRowDataBound As String = "grdViews_PreRowDataBound"

        ''' <summary>
        ''' Image URLs used by AddEditCloneDelete, AddLikeComment and the command buttons that
        ''' TemplateFields creates.
        ''' </summary>
        Public Shared Property EditImageURL As String = "~/images/edit16.gif"
        Public Shared Property CloneImageURL As String = "~/images/taborder.gif"
        Public Shared Property DeleteImageURL As String = "~/images/deletex16.gif"
        Public Shared Property InsertImageURL As String = "~/images/insert16.gif"
        Public Shared Property UpdateImageURL As String = "~/images/save16.gif"
        Public Shared Property CancelImageURL As String = "~/images/cancel16.gif"
        Public Shared Property LikeImageURL As String = "~/images/like.gif"
        Public Shared Property CommentImageURL As String = "~/images/comment.gif"
        Public Shared Property DisLikeImageURL As String = "~/images/dislike.gif"
        Public Shared Property ShowGridHeader As Boolean = True
        Public Shared Property EnableHeaderMenu As Boolean = False
        Public Shared Property EnableColumnHide As Boolean = True
        ''' <summary>
        ''' Update rebuilds these three lists with one entry per BoundFields item in the same order,
        ''' including types that produce no grid column. An index here therefore matches
        ''' BoundFields, not necessarily GridName.Columns.
        ''' </summary>
        Public Shared Property ColumnNames As New List(Of String)
        Public Shared Property ColumnFormats As List(Of String)
        Public Shared Property ColumnAlignment As List(Of String)

        ''' <summary>
        ''' Re-sorts the bound data in memory for the grid's sort event. It reuses the grid's
        ''' DataView if already bound to one; otherwise it takes the DefaultView of the grid's bound
        ''' table, or of the first table in DataSource when the grid's source is Nothing. Sort is
        ''' set to the field and direction (e.g. "Name DESC") and the grid is bound again; no query
        ''' is rerun.
        ''' </summary>
        Public Shared Sub Sort(ByRef grd As FineUI.Grid, ByVal e As GridSortEventArgs)
            GridName = grd
            Dim dv As DataView = If(TypeOf GridName.DataSource Is DataView, GridName.DataSource, If(GridName.DataSource, DataSource.Tables(0)).DefaultView)
            dv.Sort = String.Format("{0} {1}", e.SortField, e.SortDirection)
            GridName.DataSource = dv
            GridName.DataBind()

        End Sub

        ''' <summary>
        ''' Sends the grid to the browser as an HTML table with an Excel content type and an
        ''' attachment file name, so spreadsheet programs open it. ResolveGridView first rewrites
        ''' images and check boxes; the grid is then rendered into a string and written.
        ''' Response.End stops the rest of the page.
        ''' </summary>
        Public Shared Sub ExportToExcel(ByVal grd As FineUI.Grid, ByVal FileName As String)

            ' Resolve image URL to absolute URL to display image
            ResolveGridView(grd)
            ' Drops any page output buffered so far, so the response holds only the rendered
            ' table.
            HttpContext.Current.Response.ClearContent()
            HttpContext.Current.Response.AddHeader("content-disposition", "attachment; filename=" & FileName)
            ' ContentType definition required for Excel
            HttpContext.Current.Response.ContentType = "application/excel"

            Dim loGridStringWriter As System.IO.StringWriter = New System.IO.StringWriter()
            Dim loGridHtmlTextWriter As HtmlTextWriter = New HtmlTextWriter(loGridStringWriter)

            ' Render control into Text Writer (StringWriter in this case)
            grd.RenderControl(loGridHtmlTextWriter)
            ' Write StringWriter to Response
            HttpContext.Current.Response.Write(loGridStringWriter.ToString())
            HttpContext.Current.Response.End()

        End Sub

        ' This function is required to display image in the Excel file
        Private Shared Sub ResolveGridView(ByVal ctrl As Control)
            ' Walks the control tree depth-first. Each FineUI Image gets a full URL built from a
            ' fixed host plus ResolveUrl, so the image can be loaded from outside the page. Each
            ' FineUI CheckBox is replaced at the same index by a Literal showing "√" or "×", which
            ' keeps the loop's count and positions valid. Exact type tests are used, so subclasses
            ' are left unchanged.
            Dim i As Integer
            Dim imgCurrent As FineUI.Image
            Dim ltlCheck As WebControls.Literal

            For i = 0 To ctrl.Controls.Count - 1
                If ctrl.Controls(i).GetType Is GetType(FineUI.Image) Then
                    imgCurrent = TryCast(ctrl.Controls(i), FineUI.Image)
                    imgCurrent.ImageUrl = "http://localhost" + ResolveUrl(imgCurrent.ImageUrl)
                End If
                If ctrl.Controls(i).GetType Is GetType(FineUI.CheckBox) Then
                    ltlCheck = New WebControls.Literal
                    ltlCheck.Text = If(TryCast(ctrl.Controls(i), FineUI.CheckBox).Checked, "√", "×")
                    ctrl.Controls.RemoveAt(i)
                    ctrl.Controls.AddAt(i, ltlCheck)
                End If
                If ctrl.Controls(i).HasControls Then
                    ResolveGridView(ctrl.Controls(i))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Builds a bordered HTML table by hand: a header row of column header texts, then one row
        ''' per grid row from its rendered cell values. Static check-box markup, recognised by its
        ''' CSS class, becomes "×" for the unchecked class and "√" otherwise. Image sources under
        ''' "/extaspnet/" are given a full host URL. Cell values go into the table as HTML without
        ''' encoding.
        ''' </summary>
        Private Shared Function GetGridTableHtml(ByRef grd As FineUI.Grid) As String
            Dim tableHtml As Text.StringBuilder = New Text.StringBuilder()
            tableHtml.Append("<table cellspacing=""0"" rules=""all"" border=""1"" style=""border-collapse:collapse;"">")
            tableHtml.Append("<tr>")
            For Each gc As GridColumn In grd.Columns
                tableHtml.AppendFormat("<td>{0}</td>", gc.HeaderText)
            Next

            tableHtml.Append("</tr>")
            For Each gr As GridRow In grd.Rows
                tableHtml.Append("<tr>")

                For Each cellValue As Object In gr.Values
                    Dim cellValueStr As String = cellValue.ToString
                    If cellValueStr.Contains("box-grid-static-checkbox") Then
                        If cellValueStr.Contains("box-grid-static-checkbox-uncheck") Then
                            cellValueStr = "×"
                        Else
                            cellValueStr = "√"
                        End If
                    End If
                    If cellValueStr.Contains("<img") Then
                        cellValueStr = cellValueStr.Replace("src=""/extaspnet/", "src=""http://localhost/extaspnet/")
                    End If
                    tableHtml.AppendFormat("<td>{0}</td>", cellValueStr)
                Next
                tableHtml.Append("</tr>")
            Next
            tableHtml.Append("</table>")
            Return tableHtml.ToString()

        End Function

        ''' <summary>
        ''' returns a formatted string consisting of the selected row data
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>this only works for single selected rows</remarks>
        Public Shared Function GetRow(ByRef grd As FineUI.Grid, ByRef RowIdx As Integer, ByVal Delim As String, Optional ByVal bRemoveTags As Boolean = True) As String
            ' Joins the cell values of row RowIdx with Delim, leaving a trailing Delim, e.g.
            ' "7;Bob;". With bRemoveTags, each value loses "</span>" and everything up to its last
            ' ">", so "<span class="x">Bob</span>" becomes "Bob". RowIdx indexes the grid's
            ' current rows, not the data source.
            Dim grRow As GridRow
            Dim rowData As String = ""
            grRow = grd.Rows.Item(RowIdx)
            Dim cellValueStr As String
            Dim p As Integer
            For Each cellValue As Object In grRow.Values
                cellValueStr = cellValue.ToString
                'http://stackoverflow.com/questions/5690079/asp-net-fineui-bind-column-of-links-in-the-grid
                If bRemoveTags Then
                    cellValueStr = cellValueStr.Replace("</span>", "")
                    p = InStrRev(cellValueStr, ">")
                    If p > 0 Then
                        cellValueStr = Mid(cellValueStr, p + 1)
                    End If
                End If
                rowData = rowData & cellValueStr & Delim
            Next
            Return rowData
        End Function

        ''' <summary>
        ''' returns a List of the selected row data
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>this only works for single selected rows</remarks>
        Public Shared Function GetRowList(ByRef grd As FineUI.Grid, ByRef RowIdx As Integer, Optional ByVal bRemoveTags As Boolean = True) As List(Of String)
            ' Same tag stripping as GetRow, returning one list entry per cell and no trailing
            ' delimiter.
            Dim grRow As GridRow
            Dim rowDataList As New List(Of String)

            grRow = grd.Rows.Item(RowIdx)
            Dim cellValueStr As String
            Dim p As Integer
            For Each cellValue As Object In grRow.Values
                cellValueStr = cellValue.ToString
                If bRemoveTags Then
                    cellValueStr = cellValueStr.Replace("</span>", "")
                    p = InStrRev(cellValueStr, ">")
                    If p > 0 Then
                        cellValueStr = Mid(cellValueStr, p + 1)
                    End If
                End If
                rowDataList.Add(cellValueStr)
            Next
            Return rowDataList
        End Function

        ''' <summary>
        ''' Finds the definition whose ColumnID equals ID ignoring case, and returns it only when
        ''' exactly one matches; no match or several matches give Nothing. It searches the
        ''' definitions added since the last Clear, not the grid's columns.
        ''' </summary>
        Public Shared Function ColumnSearch(ByVal ID As String) As BoundField
            Dim BFS As IEnumerable(Of BoundField)

            BFS = From TB In BoundFields _
                  Where TB.ColumnID.ToLower = ID.ToLower _
                  Select TB

            Dim BFL As List(Of BoundField) = BFS.ToList

            Dim Cnt As Integer = BFL.Count - 1

            If Cnt = 0 Then Return BFL.Item(0)

            Return Nothing
        End Function

        ''' <summary>
        ''' Page count of the grid last assigned to GridName. Declared without an As clause, so it
        ''' returns an Object.
        ''' </summary>
        Public Shared ReadOnly Property PageCount
            Get
                Return GridName.PageCount
            End Get
        End Property

        Public Shared ReadOnly Property RecordCount
            Get
                Return GridName.RecordCount
            End Get
        End Property

        ''' <summary>
        ''' Clears the datagrid objects container
        ''' </summary>
        ''' <param name="grd"></param>
        ''' <param name="TbName">used to build the data source</param>
        ''' <param name="PKey">the key column name</param>
        ''' <remarks></remarks>
        Public Shared Sub Clear(ByRef grd As FineUI.Grid, Optional ByVal TbName As String = "", Optional ByVal PKey As String = "")
            ' Starts a new grid definition: binds grd, resets nearly every setting, empties the
            ' column and parameter lists, and sets TableName and DataKeyNames from TbName and PKey
            ' when given. Several values differ from their initial declarations: Top200 False,
            ' EnableRowNumber False, IsDatabasePaging True. UseSQLCompact, ParentForm, DataSource
            ' and the image URLs keep whatever was last set.
            GridName = grd
            Top200 = False
            AutoPostBack = True
            DataKeyNames = ""
            CssClass = ""
            CssStyle = ""
            BoundFields = New List(Of BoundField)
            SelectCommand = ""
            SortColumn = ""
            PageSize = 15
            AllowPaging = True
            AllowSorting = True
            AllowEdit = False
            LoadMask = False
            Title = ""
            ShowBorder = False
            ShowHeader = False
            EnableRowNumber = False
            AutoHeight = True
            EnableCheckBoxSelect = True
            SortDirection = "ASC"
            AutoWidth = True
            EnableAlternateRowColor = True
            EnableCollapse = True
            EnableMouseOverColor = True
            ColumnLines = True
            EnableMultiSelect = True
            EnableViewState = False
            EnableAjax = True
            IsDatabasePaging = True
            ShowGridHeader = True
            EnableHeaderMenu = False
            EnableColumnHide = True
            ForceFitAllTime = True   'Columns will be resized automatically to fit the grid width. Default to true
            EnableRowClick = False
            EnableRowDoubleClick = False
            RowHeight = 0
            Filter = ""
            TableName = ""

            ' Only non-empty arguments replace the blanks set above. PKey may list several key
            ' columns separated by ",", which Update splits.
            If Len(TbName) > 0 Then TableName = TbName
            If Len(PKey) > 0 Then DataKeyNames = PKey


            EnableAjax = True
            Parameters = New List(Of Parameter)

            OrderBy = ""
            ToolTipField = ""

        End Sub

        ''' <summary>
        ''' Adds a parameter name and value for the select command
        ''' </summary>
        ''' <param name="pName">parameter name</param>
        ''' <param name="pValue">parameter value</param>
        ''' <remarks></remarks>
        Public Shared Sub AddParameter(ByVal pName As String, ByVal pValue As String)
            ' Queues a named value for the select command. The name is given without "@", which
            ' the bind methods add, so AddParameter("age", "30") binds "@age". Values are always
            ' passed as strings.
            Dim p As New Parameter
            p.ParameterName = pName
            p.ParameterValue = pValue
            Parameters.Add(p)
        End Sub

        ''' <summary>
        ''' Returns Cell Value
        ''' </summary>
        ''' <param name="grd"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Checked(ByRef grd As FineUI.Grid, ByVal e As GridCommandEventArgs) As Boolean
            ' Get current row
            GridName = grd
            ' Reads the clicked cell's state from the row's States array at the event's column
            ' index and converts it to Boolean. Meant for check-box columns that raise row
            ' commands.
            Return Convert.ToBoolean(CType(GridName.Rows(e.RowIndex).States, Object())(e.ColumnIndex))
        End Function

        ''' <summary>
        ''' Returns the Data Key field Value of a specific row
        ''' </summary>
        ''' <param name="grd"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function RowID(ByRef grd As FineUI.Grid, ByVal e As GridCommandEventArgs, Optional ByVal Index As Integer = 0) As String
            ' Returns one data key of the row the command came from. Index picks the key by its
            ' position in DataKeyNames, so with "OrderID,LineNo" index 1 is LineNo.
            Dim data As Object()
            GridName = grd
            data = CType(grd.DataKeys(e.RowIndex), Object())
            Return data(Index).ToString()
        End Function

        ''' <summary>
        ''' Returns an array containing all the selected rows indexes.
        ''' </summary>
        ''' <param name="grd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function SelectedRowsIndexes(ByRef grd As FineUI.Grid) As List(Of Integer)
            ' Returns the selected row indexes in data-source terms. When the grid pages in memory
            ' (AllowPaging on, IsDatabasePaging off), each page-relative index is offset by the
            ' page: row 3 on page index 2 with 15 rows per page gives 33. With database paging the
            ' index stays page-relative.
            Dim rowIndex As Integer
            Dim i As Integer
            Dim maxX As Integer
            Dim RowIndexList As New List(Of Integer)
            GridName = grd

            maxX = GridName.SelectedRowIndexArray.Length - 1

            For i = 0 To maxX
                rowIndex = GridName.SelectedRowIndexArray(i)

                If GridName.AllowPaging And Not (GridName.IsDatabasePaging) Then
                    rowIndex = GridName.PageIndex * GridName.PageSize + rowIndex
                End If
                RowIndexList.Add(rowIndex)
            Next
            Return RowIndexList
        End Function

        ''' <summary>
        ''' Returns an array containing all the selected rows numbers.
        ''' </summary>
        ''' <param name="grd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function SelectedRowsNumbers(ByRef grd As FineUI.Grid) As List(Of String)
            ' Same calculation as SelectedRowsIndexes, with each index stored as text.
            Dim rowIndex As Integer
            Dim i As Integer
            Dim maxX As Integer
            Dim RowIndexList As New List(Of String)
            GridName = grd

            maxX = GridName.SelectedRowIndexArray.Length - 1

            For i = 0 To maxX
                rowIndex = GridName.SelectedRowIndexArray(i)

                If GridName.AllowPaging And Not (GridName.IsDatabasePaging) Then
                    rowIndex = GridName.PageIndex * GridName.PageSize + rowIndex
                End If
                RowIndexList.Add(rowIndex)
            Next
            Return RowIndexList
        End Function

        ''' <summary>
        ''' Gets the data key values of all selected rows
        ''' </summary>
        ''' <param name="grd">Grid object</param>
        ''' <returns></returns>
        ''' <remarks>Returns a list object with all selected row ids</remarks>
        Public Shared Function SelectedRowID(ByRef grd As FineUI.Grid, Optional ByVal Delim As String = ";") As List(Of String)
            ' For each selected row, joins all its data-key values with Delim and drops the
            ' trailing Delim, so keys 7 and "A" give "7;A". The result has one string per selected
            ' row, in selection order. Row indexes are adjusted for in-memory paging, as in
            ' SelectedRowsIndexes, before DataKeys is read.
            Dim rowIndex As Integer
            Dim i As Integer
            Dim maxX As Integer
            Dim RowIndexList As New List(Of String)
            Dim strData As String
            strData = ""
            GridName = grd
            maxX = GridName.SelectedRowIndexArray.Length - 1
            Dim x As Object
            For i = 0 To maxX
                rowIndex = GridName.SelectedRowIndexArray(i)

                If GridName.AllowPaging And Not (GridName.IsDatabasePaging) Then
                    rowIndex = GridName.PageIndex * GridName.PageSize + rowIndex
                End If
                strData = ""
                ' DataKeys holds one object array per row, with values in DataKeyNames order.
                For Each x In CType(GridName.DataKeys(rowIndex), Object())
                    strData = strData & x.ToString & Delim
                Next

                strData = clsDL.RemDelim(strData, Delim)
                RowIndexList.Add(strData)
            Next
            Return RowIndexList
        End Function

        ''' <summary>
        ''' Gets the data key fields for the selected rows
        ''' </summary>
        ''' <param name="grd">Grid Object</param>
        ''' <param name="RowIndex">The row number </param>
        ''' <param name="Column">the index of the data key field you need. If none, then the first data key field is selected.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function RowID(ByRef grd As FineUI.Grid, ByVal RowIndex As Integer, Optional ByVal Column As Integer = 0) As String
            ' Returns key Column of the row at RowIndex; the row and column indexes must exist in
            ' DataKeys.
            Dim data As Object()
            GridName = grd
            data = CType(GridName.DataKeys(RowIndex), Object())
            Return data(Column).ToString()
        End Function

        ''' <summary>
        ''' Returns the no rows selected
        ''' </summary>
        ''' <param name="grd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function NoOfSelectedRows(ByRef grd As FineUI.Grid)
            ' Declared without an As clause, so the count of selected rows is returned as an
            ' Object.
            GridName = grd

            Return GridName.SelectedRowIndexArray.Length
        End Function

        ''' <summary>
        ''' removes the delimiter if it is the last character of the string
        ''' </summary>
        ''' <param name="DataObj">the string that may have the delimiter</param>
        ''' <param name="Delimiter">the delimiter to look for</param>
        ''' <returns>returns a string without the Delimiter</returns>
        ''' <remarks></remarks>
        Public Shared Function RemDelim(ByVal DataObj As String, ByVal Delimiter As String) As String
            ' Removes Delimiter once from the end when present: "a;b;" with ";" gives "a;b", "a;;"
            ' gives "a;", and "a" comes back unchanged. Multi-character delimiters work the same
            ' way, since the test compares the last Len(Delimiter) characters.
            Dim dataLen As Integer
            Dim delimLen As Integer
            Dim trailing As String

            dataLen = Len(DataObj)
            delimLen = Len(Delimiter)
            trailing = Microsoft.VisualBasic.Right(DataObj, delimLen)

            Select Case trailing
                Case Delimiter
                    Return Microsoft.VisualBasic.Left(DataObj, dataLen - delimLen)
                Case Else
                    Return DataObj
            End Select

        End Function

        ''' <summary>
        ''' Resizes the grid to optimize the space
        ''' </summary>
        ''' <param name="grd"></param>
        ''' <remarks></remarks>
        Protected Shared Sub AutoResize(ByRef grd As FineUI.Grid)
            Dim maxCols As Integer = 0
            Dim CurCol As Integer = 0
            Dim totalWidth As Integer = 0
            Dim normalWidth As Integer = 0
            Dim ccVal As Integer = 0

            maxCols = grd.Columns.Count - 1
            totalWidth = grd.RecordCount

            For CurCol = 0 To maxCols

            Next


        End Sub

        ''' <summary>
        ''' Loops on the BoundFields List to generate the select string of the Table
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub BuildSelectCommand()
            ' Builds SelectCommand from the column definitions. Each non-empty DataField is split
            ' on "," (composite columns such as AddImageText store "img,text"), each name is
            ' bracketed with "]" doubled, and the names are joined with ","; TOP 200, the
            ' bracketed TableName, Filter and OrderBy are then added. Columns "Name" and
            ' "Img,Title" on table "Users" with Filter "Age > @age" give "select
            ' [Name],[Img],[Title] from [Users] where Age > @age".
            Dim i As Integer = 0
            Dim j As Integer
            Dim FName As String
            Dim strFld As String = ""
            Dim maxFldCount As Integer = 0
            Dim MaxColCount As Integer
            Dim FieldName As String
            Dim strSelect As String = ""
            Dim FieldList() As String

            FName = ""

            maxFldCount = BoundFields.Count - 1

            For i = 0 To maxFldCount

                FName = BoundFields.Item(i).DataField.Trim
                ' Link-button and image-button columns have an empty DataField and add nothing to
                ' the select list.
                If Len(FName) = 0 Then Continue For
                ' Names are not trimmed after splitting, so "Img, Title" selects "[ Title]".
                FieldList = Split(FName, ",")
                MaxColCount = UBound(FieldList, 1)
                For j = 0 To MaxColCount
                    FieldName = FieldList(j)
                    strFld = strFld & "[" & Replace(FieldName, "]", "]]") & "]" & ","
                Next
            Next
            ' Drops the single trailing "," left by the loop.
            strFld = clsDL.RemDelim(strFld, ",")

            strSelect = "select " & IIf(Top200, "TOP 200 ", "") & strFld.Trim & " from [" & Replace(TableName, "]", "]]") & "]"

            If Len(Filter) > 0 Then
                strSelect = strSelect & " where " & Filter
            End If
            If Len(OrderBy) > 0 Then
                strSelect = strSelect & " order by " & OrderBy
            End If
            SelectCommand = strSelect
        End Sub

        ''' <summary>
        ''' Copies the shared settings onto GridName, clears its columns, creates one FineUI column
        ''' per BoundFields entry according to its ColumnType, and binds the data. A table passed in
        ''' is bound directly and a copy is kept in DataSource; otherwise SelectCommand runs through
        ''' the SqlClient or Compact path. Entry types with no case below add no column but still
        ''' get a ColumnNames entry. Requires Clear first and, without dsTable, BuildSelectCommand.
        ''' </summary>
        Public Shared Sub Update(Optional dsTable As System.Data.DataTable = Nothing)
            Dim BF As BoundField

            Dim bfld As FineUI.BoundField
            Dim tplfld As FineUI.TemplateField
            Dim blnk As FineUI.HyperLinkField
            Dim chf As FineUI.CheckBoxField
            Dim imgf As FineUI.ImageField
            Dim lbf As FineUI.LinkButtonField

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim ColName As String = ""
            Dim PosName As String = ""

            GridName.PageSize = PageSize
            GridName.AllowSorting = AllowSorting

            GridName.Title = Title
            GridName.CssClass = CssClass

            GridName.CssStyle = CssStyle
            GridName.ShowBorder = ShowBorder
            GridName.ShowHeader = ShowHeader

            GridName.EnableRowNumber = EnableRowNumber
            GridName.ColumnLines = ColumnLines

            GridName.AutoHeight = AutoHeight

            GridName.AutoPostBack = AutoPostBack

            GridName.EnableCheckBoxSelect = EnableCheckBoxSelect

            ' "A,B" gives two key columns; the names are not trimmed.
            GridName.DataKeyNames = Split(DataKeyNames, ",")
            GridName.SortDirection = SortDirection
            GridName.SortColumn = SortColumn

            GridName.AutoWidth = AutoWidth

            ' Columns are cleared first, so calling Update again rebuilds from BoundFields instead
            ' of adding duplicates.
            GridName.Columns.Clear()

            GridName.EnableAlternateRowColor = EnableAlternateRowColor
            GridName.EnableCollapse = EnableCollapse
            GridName.EnableMouseOverColor = EnableMouseOverColor
            GridName.EnableMultiSelect = EnableMultiSelect
            GridName.EnableViewState = EnableViewState
            GridName.EnableAjax = EnableAjax
            GridName.IsDatabasePaging = IsDatabasePaging
            GridName.ShowGridHeader = ShowGridHeader
            GridName.EnableHeaderMenu = EnableHeaderMenu
            GridName.EnableColumnHide = EnableColumnHide

            ColumnNames = New List(Of String)
            ColumnFormats = New List(Of String)
            ColumnAlignment = New List(Of String)

            j = BoundFields.Count - 1

            For i = 0 To j

                BF = BoundFields.Item(i)
                ColumnNames.Add(BF.HeaderText)
                ColumnFormats.Add(BF.DataFormatString)
                ColumnAlignment.Add(BF.Alignment.ToString)

                Select Case BF.ColumnType
                    ' These types render through TemplateFields, which picks its controls from
                    ' ContentType. AddLinkImage, for example, uses TypeTemplateField with an
                    ' image-button content type.
                    Case ColumnTypeEnum.TypeTemplateField,
                    ColumnTypeEnum.TypeImageTextField,
                    ColumnTypeEnum.TypeTextImageField,
                    ColumnTypeEnum.TypeImageTextHyperLinkField
                        tplfld = New FineUI.TemplateField
                        ' Val reads the leading number of the width string, so "90" and "90px"
                        ' both give 90 and a non-numeric width gives 0.
                        tplfld.Width = Val(BF.Width)
                        tplfld.ColumnID = BF.ColumnID
                        tplfld.DataToolTipField = BF.DataTooltipField
                        tplfld.DataToolTipFormatString = BF.DataTooltipFormatString
                        tplfld.HeaderText = BF.HeaderText
                        tplfld.Hidden = BF.Hidden
                        ' Sorting uses ColumnID as the sort field. The Add* helpers set ColumnID
                        ' to a data field name, so Sort receives that name in its event.
                        If BF.Sortable Then
                            tplfld.SortField = BF.ColumnID
                        End If
                        tplfld.ExpandUnusedSpace = BF.ExpandUnusedSpace
                        ' A grid-wide ToolTipField replaces each column's own tooltip field.
                        If Len(ToolTipField) > 0 Then
                            tplfld.DataToolTipField = ToolTipField
                        End If
                        tplfld.TextAlign = BF.Alignment
                        tplfld.ItemTemplate = New TemplateFields(WebControls.ListItemType.Item, BF, BF.ContentType)
                        GridName.Columns.Add(tplfld)

                    Case ColumnTypeEnum.TypeBoundField
                        bfld = New FineUI.BoundField
                        bfld.ColumnID = BF.ColumnID
                        bfld.DataField = BF.DataField
                        bfld.HeaderText = BF.HeaderText
                        bfld.DataFormatString = BF.DataFormatString
                        bfld.DataToolTipField = BF.DataTooltipField
                        bfld.DataToolTipFormatString = BF.DataTooltipFormatString
                        bfld.ExpandUnusedSpace = BF.ExpandUnusedSpace
                        If BF.Sortable Then
                            bfld.SortField = BF.ColumnID
                        End If
                        bfld.Width = Val(BF.Width)
                        bfld.DataSimulateTreeLevelField = BF.DataSimulateTreeLevelField
                        bfld.ExpandUnusedSpace = BF.ExpandUnusedSpace
                        bfld.Hidden = BF.Hidden
                        If Len(ToolTipField) > 0 Then
                            bfld.DataToolTipField = ToolTipField
                            ' For bound columns, the grid-wide tooltip field is also written back
                            ' into the definition.
                            BF.DataTooltipField = ToolTipField
                        End If
                        bfld.TextAlign = BF.Alignment
                        GridName.Columns.Add(bfld)

                    Case ColumnTypeEnum.TypeCheckBoxField
                        chf = New FineUI.CheckBoxField
                        chf.ColumnID = BF.ColumnID
                        chf.Width = Val(BF.Width)
                        chf.RenderAsStaticField = BF.RenderAsStaticField
                        chf.AutoPostBack = BF.AutoPostBack
                        chf.CommandName = BF.CommandName
                        chf.DataField = BF.DataField
                        chf.HeaderText = BF.HeaderText
                        chf.ExpandUnusedSpace = BF.ExpandUnusedSpace
                        If Len(ToolTipField) > 0 Then
                            chf.DataToolTipField = ToolTipField
                        End If
                        chf.TextAlign = BF.Alignment
                        GridName.Columns.Add(chf)
                    Case ColumnTypeEnum.TypeHyperLinkField
                        blnk = New FineUI.HyperLinkField()
                        blnk.DataTextField = BF.DataTextField
                        blnk.DataToolTipField = BF.DataTooltipField
                        blnk.HeaderText = BF.HeaderText
                        blnk.DataTextFormatString = BF.DataTextFormatString
                        blnk.DataNavigateUrlFields = Split(BF.DataNavigateUrlFields, ",")
                        blnk.DataNavigateUrlFormatString = BF.DataNavigateUrlFormatString
                        blnk.Target = BF.Target
                        blnk.Width = Val(BF.Width)
                        blnk.NavigateUrl = BF.NavigateUrl
                        If BF.Sortable Then
                            blnk.SortField = BF.ColumnID
                        End If
                        blnk.Text = BF.Text
                        blnk.ExpandUnusedSpace = BF.ExpandUnusedSpace
                        If Len(ToolTipField) > 0 Then
                            blnk.DataToolTipField = ToolTipField
                        End If
                        blnk.TextAlign = BF.Alignment
                        GridName.Columns.Add(blnk)
                    Case ColumnTypeEnum.TypeImageField
                        imgf = New FineUI.ImageField()
                        imgf.ColumnID = BF.ColumnID
                        imgf.DataImageUrlField = BF.DataImageUrlField
                        imgf.DataImageUrlFormatString = BF.DataImageUrlFormatString
                        imgf.HeaderText = BF.HeaderText
                        imgf.Width = Val(BF.Width)
                        If Len(ToolTipField) > 0 Then
                            imgf.DataToolTipField = ToolTipField
                        End If
                        imgf.TextAlign = BF.Alignment
                        imgf.ExpandUnusedSpace = BF.ExpandUnusedSpace
                        GridName.Columns.Add(imgf)
                    Case ColumnTypeEnum.TypeLinkButtonField
                        lbf = New FineUI.LinkButtonField()
                        lbf.ColumnID = BF.ColumnID
                        lbf.CommandArgument = BF.CommandArgument
                        ' A zero icon value uses IconURL (the images from AddEditCloneDelete, for
                        ' example); otherwise the built-in icon is shown.
                        If BF.Icon = 0 Then
                            lbf.IconUrl = BF.IconURL
                        Else
                            lbf.Icon = BF.Icon
                        End If

                        lbf.CommandName = BF.CommandName
                        lbf.ConfirmIcon = BF.ConfirmIcon
                        lbf.ConfirmTarget = FineUI.Target.Self
                        lbf.ConfirmText = BF.ConfirmText
                        lbf.ConfirmTitle = BF.ConfirmTitle
                        lbf.DataToolTipField = BF.DataTooltipField
                        If BF.Sortable Then
                            lbf.SortField = BF.ColumnID
                        End If
                        lbf.Text = BF.Text
                        lbf.HeaderText = BF.HeaderText
                        lbf.EnablePostBack = BF.EnablePostBack
                        lbf.ExpandUnusedSpace = BF.ExpandUnusedSpace
                        lbf.Width = Val(BF.Width)
                        lbf.Hidden = BF.Hidden
                        If Len(ToolTipField) > 0 Then
                            lbf.DataToolTipField = ToolTipField
                        End If
                        lbf.TextAlign = BF.Alignment
                        GridName.Columns.Add(lbf)
                End Select
            Next
            ' The grid binds the caller's table, while the copy in the shared DataSource is what
            ' Sort falls back on when the grid itself holds no data source.
            If dsTable IsNot Nothing Then
                GridName.DataSource = dsTable
                DataSource = New DataSet
                DataSource.Tables.Add(dsTable.Copy())
            Else
                If UseSQLCompact Then
                    GridName.DataSource = BindDataTableCompact()
                Else
                    GridName.DataSource = BindDataTable()
                End If
            End If

            GridName.DataBind()
        End Sub

        ''' <summary>
        ''' Runs SelectCommand against SQL Server Compact, adding each queued parameter as "@" &amp;
        ''' name with a string value. The command is executed once, then a new DataSet is filled
        ''' through an adapter using the same command. The first table is returned, and DataSource
        ''' keeps the whole DataSet for Sort.
        ''' </summary>
        Public Shared Function BindDataTableCompact() As System.Data.DataTable
            Dim i As Integer = 0
            Dim p As Integer = 0
            Dim strData As String = ""
            Dim strParm As String = ""
            Dim Scmd As System.Data.SqlServerCe.SqlCeCommand
            Dim ads As System.Data.SqlServerCe.SqlCeDataAdapter


            Scmd = SQLCompact.OpenCommand(SelectCommand)
            p = Parameters.Count - 1
            For i = 0 To p
                strData = Parameters.Item(i).ParameterName
                strParm = Parameters.Item(i).ParameterValue
                Scmd.Parameters.AddWithValue("@" & strData, strParm)
            Next

            Scmd.ExecuteNonQuery()

            ads = New System.Data.SqlServerCe.SqlCeDataAdapter
            DataSource = New System.Data.DataSet
            ads.SelectCommand = Scmd

            ads.Fill(DataSource)

            Return DataSource.Tables(0)

        End Function

        ''' <summary>
        ''' SqlClient version. Queued parameters replace any already on the command only when some
        ''' were queued; in that case the command is executed once before the adapter fill. With no
        ''' parameters, the command from SQL.OpenCommand is used as received. The result is kept in
        ''' DataSource and its first table is returned.
        ''' </summary>
        Public Shared Function BindDataTable() As System.Data.DataTable
            Dim i As Integer = 0
            Dim p As Integer = 0
            Dim strData As String = ""
            Dim strParm As String = ""
            Dim Scmd As SqlCommand
            Dim ads As SqlDataAdapter
            Dim ParmData As Parameter

            Scmd = SQL.OpenCommand(SelectCommand)
            p = Parameters.Count - 1
            If p >= 0 Then
                Scmd.Parameters.Clear()
                For i = 0 To p
                    ParmData = Parameters.Item(i)
                    strData = ParmData.ParameterName
                    strParm = ParmData.ParameterValue
                    Scmd.Parameters.AddWithValue("@" & strData, strParm)
                Next
                Scmd.ExecuteNonQuery()
            End If

            ads = New SqlDataAdapter
            DataSource = New DataSet
            ads.SelectCommand = Scmd

            ads.Fill(DataSource)

            Return DataSource.Tables(0)

        End Function

        ''' <summary>
        ''' Queues a sortable template column. ContentType chooses the controls TemplateFields
        ''' builds, DataField feeds the select list, and ImageURL is stored as the image-URL field.
        ''' </summary>
        Public Shared Sub AddTemplateField(ByVal ColumnID As String, _
                ByVal DataField As String, _
                ByVal HeaderText As String, _
                ByVal ContentType As ColumnTypeEnum,
                Optional ByVal ImageURL As String = "", _
                Optional ByVal CommandName As String = "", _
                Optional ByVal DataFormat As String = "{0}", _
                Optional ByVal TooltipField As String = "", _
                Optional ByVal TooltipFieldFormat As String = "", _
                Optional ByVal Width As String = "90", _
                Optional ByVal Alignment As TextAlign = TextAlign.Left, _
                Optional ByVal ExpandUnusedSpace As Boolean = False)
            With BoundFields
                Dim BF As New Grid.BoundField

                BF.DataField = DataField
                BF.HeaderText = HeaderText
                BF.DataImageUrlField = ImageURL
                BF.CommandName = CommandName
                BF.DataFormatString = DataFormat
                BF.DataTooltipField = TooltipField
                BF.DataTooltipFormatString = TooltipFieldFormat
                BF.Sortable = True
                BF.ContentType = ContentType
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.Hidden = False
                BF.Width = Width
                BF.ColumnID = ColumnID
                BF.Alignment = Alignment
                BF.ColumnType = ColumnTypeEnum.TypeTemplateField
                .Add(BF)
            End With

        End Sub

        ''' <summary>
        ''' Queues an image-button column whose CommandName is LinkID, so clicks arrive as a row
        ''' command with that name. ImageURL is used as the literal image address and TooltipField
        ''' as the literal tooltip text, not as data fields. With ShowText, Text is shown after the
        ''' image. Nothing is added to the select list for this column.
        ''' </summary>
        Public Shared Sub AddLinkImage(ByVal LinkID As String, _
                    ByVal HeaderText As String, _
                    ByVal ImageURL As String, _
                    ByVal Text As String, _
                    Optional ByVal ShowText As Boolean = False, _
                    Optional ByVal TooltipField As String = "", _
                    Optional ByVal ConfirmTitle As String = "", _
                    Optional ByVal ConfirmText As String = "", _
                    Optional ByVal ConfirmIcon As Icon = Icon.None, _
                    Optional ByVal Width As String = "90", _
                    Optional ByVal Alignment As TextAlign = TextAlign.Left, _
                    Optional ByVal ExpandUnusedSpace As Boolean = False)
            With BoundFields
                Dim BF As New Grid.BoundField

                BF.HeaderText = HeaderText
                BF.DataTooltipField = TooltipField
                BF.Hidden = False
                BF.Width = Width
                BF.DataField = ""
                BF.ColumnID = LinkID
                BF.DataImageUrlField = ImageURL
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.CommandName = LinkID
                BF.ContentType = ColumnTypeEnum.TypeImageButton
                BF.Text = Text
                BF.ShowText = ShowText
                BF.ConfirmTitle = ConfirmTitle
                BF.ConfirmText = ConfirmText
                BF.ConfirmIcon = ConfirmIcon
                BF.Alignment = Alignment
                BF.ColumnType = ColumnTypeEnum.TypeTemplateField
                .Add(BF)
            End With

        End Sub

        ''' <summary>
        ''' Queues a link-button column named and commanded by LinkID, captioned with HeaderText,
        ''' unsortable and without a data field. Update uses LinkIcon, or LinkIconURL when LinkIcon
        ''' is zero, and copies the confirm title, text and icon onto the column.
        ''' </summary>
        Public Shared Sub AddLinkButton(ByVal LinkID As String, _
            ByVal HeaderText As String, _
            Optional ByVal TooltipField As String = "", _
            Optional ByVal EnablePostBack As Boolean = False, _
            Optional ByVal LinkIcon As Icon = Icon.None, _
            Optional ByVal LinkIconURL As String = "", _
            Optional ByVal ConfirmTitle As String = "", _
            Optional ByVal ConfirmText As String = "", _
            Optional ByVal ConfirmIcon As Icon = Icon.None, _
            Optional ByVal Width As String = "30", _
            Optional ByVal Alignment As TextAlign = TextAlign.Left, _
            Optional ByVal ExpandUnusedSpace As Boolean = False)
            With BoundFields
                Dim BF As New Grid.BoundField

                BF.HeaderText = HeaderText
                BF.DataTooltipField = TooltipField
                BF.Hidden = False
                BF.Width = Width
                BF.DataTextField = ""
                BF.DataField = ""
                BF.ColumnID = LinkID
                BF.Sortable = False
                BF.CommandName = LinkID
                BF.Icon = LinkIcon
                BF.IconURL = LinkIconURL
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.Text = HeaderText
                BF.ConfirmTitle = ConfirmTitle
                BF.ConfirmText = ConfirmText
                BF.ConfirmIcon = ConfirmIcon
                BF.EnablePostBack = EnablePostBack
                BF.Alignment = Alignment
                BF.ColumnType = ColumnTypeEnum.TypeLinkButtonField
                .Add(BF)
            End With
        End Sub

        ''' <summary>
        ''' Queues a plain bound column whose ColumnID is the data field, so ColumnSearch and
        ''' sorting use the field name. Sorting is off unless bSortable is True.
        ''' </summary>
        Public Shared Sub AddColumn(ByVal DataField As String, _
                ByVal HeaderText As String, _
                Optional ByVal DataFormat As String = "{0}", _
                Optional ByVal TooltipField As String = "", _
               Optional ByVal TooltipFieldFormat As String = "", _
                Optional ByVal ExpandUnusedSpace As Boolean = False, _
                Optional ByVal Width As String = "90", _
                Optional ByVal Alignment As TextAlign = TextAlign.Left, _
                Optional ByVal bSortable As Boolean = False)

            With BoundFields
                Dim BF As New Grid.BoundField

                BF.DataField = DataField
                BF.HeaderText = HeaderText
                BF.DataFormatString = DataFormat
                BF.DataTooltipField = TooltipField
                BF.DataTooltipFormatString = TooltipFieldFormat
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.Sortable = bSortable
                BF.Hidden = False
                BF.Width = Width
                BF.ColumnID = DataField
                BF.Alignment = Alignment
                BF.ColumnType = ColumnTypeEnum.TypeBoundField
                .Add(BF)
            End With
        End Sub

        ''' <summary>
        ''' Queues a check-box column bound to DataField. AutoPostBack and CommandName let a toggle
        ''' arrive as a row command, whose cell state Checked reads.
        ''' </summary>
        Public Shared Sub AddCheckBox(ByVal DataField As String, _
                                      ByVal HeaderText As String, _
                Optional ByVal AutoPostBack As Boolean = False, _
                Optional ByVal CommandName As String = "", _
                Optional ByVal CommandArgument As String = "", _
                Optional ByVal RenderAsStaticField As Boolean = False, _
                Optional ByVal DataTooltipField As String = "", _
                    Optional ByVal Width As String = "60", _
                    Optional ByVal Alignment As TextAlign = TextAlign.Left)
            With BoundFields
                Dim BF As New Grid.BoundField
                BF.DataField = DataField
                BF.HeaderText = HeaderText

                BF.RenderAsStaticField = RenderAsStaticField
                BF.DataTooltipField = DataTooltipField
                BF.ColumnID = DataField
                BF.AutoPostBack = AutoPostBack
                BF.CommandName = CommandName
                BF.Hidden = False
                BF.CommandArgument = CommandArgument
                BF.ColumnType = ColumnTypeEnum.TypeCheckBoxField
                BF.Alignment = Alignment
                BF.Width = Width
                .Add(BF)
            End With
        End Sub
        ''' <summary>
        ''' Hyperlink column that shows the field value and links to "mailto:" followed by it, using
        ''' the field as the URL field with the "mailto:{0}" format. NavigateUrl stays empty.
        ''' </summary>
        Public Shared Sub AddEmail(ByVal EmailField As String,
                          ByVal HeaderText As String,
                          Optional ByVal Width As String = "90",
                          Optional ByVal Alignment As TextAlign = TextAlign.Left,
                          Optional ByVal ExpandUnusedSpace As Boolean = False)
            AddHyperLink(EmailField, HeaderText, "", EmailField, "mailto:{0}", "_self", Width, "", "", Alignment, ExpandUnusedSpace)
        End Sub

        Public Shared Sub AddWebSite(ByVal WebSiteField As String,
                         ByVal HeaderText As String,
                         Optional ByVal Width As String = "90",
                         Optional ByVal Alignment As TextAlign = TextAlign.Left,
                         Optional ByVal ExpandUnusedSpace As Boolean = False)
            AddHyperLink(WebSiteField, HeaderText, WebSiteField, WebSiteField, "http://{0}", "_self", Width, "", "", Alignment, ExpandUnusedSpace)
        End Sub
        ''' <summary>
        ''' Queues a hyperlink column. DataField supplies the text, the comma-separated UrlFields
        ''' fill the {0}, {1}... slots of UrlFormatString, and NavigateUrl is a fixed link. The
        ''' column is sortable by DataField.
        ''' </summary>
        Public Shared Sub AddHyperLink(ByVal DataField As String,
                                      ByVal HeaderText As String,
                                      ByVal NavigateUrl As String,
                                      ByVal UrlFields As String,
                                      ByVal UrlFormatString As String,
                                      Optional ByVal Target As String = "_self",
                                      Optional ByVal Width As String = "90",
                                      Optional ByVal DataTooltipField As String = "",
                                      Optional ByVal DataTextFormatString As String = "{0}",
                                      Optional ByVal Alignment As TextAlign = TextAlign.Left,
                                      Optional ByVal ExpandUnusedSpace As Boolean = False)
            With BoundFields
                Dim BF As New Grid.BoundField

                BF.HeaderText = HeaderText
                BF.Text = "HyperLink"
                BF.DataTextField = DataField
                BF.DataNavigateUrlFormatString = UrlFormatString
                BF.DataNavigateUrlFields = UrlFields

                BF.DataTooltipField = DataTooltipField
                BF.ColumnID = DataField
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.Width = Width

                BF.DataField = DataField
                BF.Sortable = True
                BF.Hidden = False
                BF.DataTextFormatString = DataTextFormatString

                BF.ColumnType = ColumnTypeEnum.TypeHyperLinkField
                BF.Alignment = Alignment
                BF.NavigateUrl = NavigateUrl
                BF.Target = Target
                .Add(BF)

            End With
        End Sub

        ''' <summary>
        ''' Queues a template column that shows an image followed by text. DataField lists the
        ''' image, text and link fields, so all three are selected. ImageURLFormat is the pattern
        ''' applied to the image field's value when each row binds.
        ''' </summary>
        Public Shared Sub AddImageTextHyperLink( _
                ByVal ImageField As String, _
                ByVal TextField As String, _
                ByVal HyperLinkField As String, _
                ByVal HeaderText As String, _
                Optional ByVal ImageURLFormat As String = "~/images/{0}.gif", _
                Optional ByVal TextFormat As String = "{0}", _
                Optional ByVal Width As String = "90", _
                Optional ByVal Alignment As TextAlign = TextAlign.Left, _
                Optional ByVal ExpandUnusedSpace As Boolean = False)
            With BoundFields
                Dim BF As New Grid.BoundField
                BF.HeaderText = HeaderText
                BF.DataImageUrlField = ImageField
                BF.DataField = ImageField & "," & TextField & "," & HyperLinkField
                BF.Text = TextField
                BF.DataNavigateUrlFields = HyperLinkField
                BF.DataImageUrlFormatString = ImageURLFormat
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.DataFormatString = TextFormat
                BF.ColumnID = TextField
                BF.Hidden = False
                BF.ColumnType = ColumnTypeEnum.TypeImageTextHyperLinkField
                BF.ContentType = ColumnTypeEnum.TypeImageTextHyperLinkField
                BF.Alignment = Alignment
                BF.Width = Width
                .Add(BF)
            End With
        End Sub
        ''' <summary>
        ''' Queues an image column whose URL comes from the field value through ImageURLFormat. The
        ''' column ID is the field name.
        ''' </summary>
        Public Shared Sub AddImage(ByVal DataField As String, _
                ByVal HeaderText As String, _
                Optional ByVal ImageURLFormat As String = "~/images/{0}.gif", _
                Optional ByVal Width As String = "90", _
                Optional ByVal Alignment As TextAlign = TextAlign.Left, _
               Optional ByVal ExpandUnusedSpace As Boolean = False, _
               Optional ByVal ImageHeight As String = "0", _
               Optional ByVal ImageWidth As String = "0")

            With BoundFields
                Dim BF As New Grid.BoundField


                BF.HeaderText = HeaderText
                BF.DataImageUrlField = DataField
                BF.DataField = DataField
                BF.DataImageUrlFormatString = ImageURLFormat
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.ColumnID = DataField
                BF.Hidden = False
                BF.ColumnType = ColumnTypeEnum.TypeImageField
                BF.Alignment = Alignment
                BF.ImageHeight = ImageHeight
                BF.ImageWidth = ImageWidth
                BF.Width = Width

                .Add(BF)
            End With

        End Sub

        ''' <summary>
        ''' Adds a link-button column that posts back with command name strCommand, so its clicks
        ''' arrive as row commands with that name.
        ''' </summary>
        Public Shared Sub AddRowCommand(ByVal strCommand As String, ByVal strHeader As String, Optional ByVal strWidth As String = "100", Optional ByVal iIcon As Icon = Icon.None, Optional ByVal strIconURL As String = "")
            AddLinkButton(strCommand, strHeader, "", True, iIcon, strIconURL, "", "", Icon.None, strWidth)
        End Sub

        ''' <summary>
        ''' Adds three 30-pixel icon columns without headers, with command names "edit", "clone" and
        ''' "delete" in that order, using the shared image URLs.
        ''' </summary>
        Public Shared Sub AddEditCloneDelete()
            AddLinkButton("edit", "", "", True, Icon.None, EditImageURL, "", "", Icon.None, "30")
            AddLinkButton("clone", "", "", True, Icon.None, CloneImageURL, "", "", Icon.None, "30")
            AddLinkButton("delete", "", "", True, Icon.None, DeleteImageURL, "", "", Icon.None, "30")
        End Sub
        ''' <summary>
        ''' Adds "like" and "comment" icon columns in the same way as AddEditCloneDelete.
        ''' </summary>
        Public Shared Sub AddLikeComment()
            AddLinkButton("like", "", "", True, Icon.None, LikeImageURL, "", "", Icon.None, "30")
            AddLinkButton("comment", "", "", True, Icon.None, CommentImageURL, "", "", Icon.None, "30")
        End Sub
        ''' <summary>
        ''' Queues a template column with the image first and the text after it. DataField
        ''' "img,text" puts both fields in the select list, and ColumnID is the text field.
        ''' </summary>
        Public Shared Sub AddImageText(ByVal ImageField As String, _
                        ByVal TextField As String, _
                        ByVal HeaderText As String, _
                        Optional ByVal ImageURLFormat As String = "~/images/{0}.gif", _
                        Optional ByVal TextFormat As String = "{0}", _
                        Optional ByVal Width As String = "90", _
                        Optional ByVal Alignment As TextAlign = TextAlign.Left, _
                        Optional ByVal ExpandUnusedSpace As Boolean = False)
            With BoundFields
                Dim BF As New Grid.BoundField


                BF.HeaderText = HeaderText
                BF.DataImageUrlField = ImageField
                BF.DataField = ImageField & "," & TextField
                BF.Text = TextField
                BF.DataImageUrlFormatString = ImageURLFormat
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.DataFormatString = TextFormat
                BF.ColumnID = TextField
                BF.Hidden = False
                BF.ColumnType = ColumnTypeEnum.TypeImageTextField
                BF.ContentType = ColumnTypeEnum.TypeImageTextField
                BF.Alignment = Alignment
                BF.Width = Width
                .Add(BF)
            End With

        End Sub

        ''' <summary>
        ''' Queues a template column with the text first and the image after it. The template marks
        ''' the definition with ExtraSpace so the text gets a trailing space.
        ''' </summary>
        Public Shared Sub AddTextImage(ByVal ImageField As String, _
                ByVal TextField As String, _
                ByVal HeaderText As String, _
                Optional ByVal ImageURLFormat As String = "~/images/{0}.gif", _
                Optional ByVal TextFormat As String = "{0}", _
                Optional ByVal Width As String = "90", _
                Optional ByVal Alignment As TextAlign = TextAlign.Left, _
                Optional ByVal ExpandUnusedSpace As Boolean = False)
            With BoundFields
                Dim BF As New Grid.BoundField
                BF.HeaderText = HeaderText
                BF.DataImageUrlField = ImageField
                BF.DataField = TextField & "," & ImageField
                BF.Text = TextField
                BF.DataImageUrlFormatString = ImageURLFormat
                BF.DataFormatString = TextFormat
                BF.ColumnID = TextField
                BF.ExpandUnusedSpace = ExpandUnusedSpace
                BF.Hidden = False
                BF.ColumnType = ColumnTypeEnum.TypeTextImageField

                BF.ContentType = ColumnTypeEnum.TypeTextImageField
                BF.Alignment = Alignment
                BF.Width = Width
                .Add(BF)
            End With

        End Sub

        ''' <summary>
        ''' A parameter name, without "@", and its string value, as queued by AddParameter.
        ''' </summary>
        Public Class Parameter
            Public Property ParameterName As String
            Public Property ParameterValue As String
        End Class

        ''' <summary>
        ''' ColumnType picks the FineUI column class in Update. For template columns, ContentType
        ''' picks the controls TemplateFields creates, which is why several values serve in both
        ''' roles.
        ''' </summary>
        Public Enum ColumnTypeEnum
            TypeBoundField = 0
            TypeLinkButtonField = 1
            TypeImageField = 2
            TypeHyperLinkField = 3
            TypeCheckBoxField = 4
            TypeTemplateField = 5
            TypeImageButton = 6
            TypeTextBox = 7
            TypeLabel = 8
            TypeCommand = 9
            TypeLiteral = 10
            TypeEditCancel = 11
            TypeImageTextField = 12
            TypeTextImageField = 13
            TypeImageTextHyperLinkField = 14
        End Enum

        ''' <summary>
        ''' Builds the cell controls of a template column for each row and fills them when the row
        ''' binds. InstantiateIn creates controls by item type and content type and hooks
        ''' OnDataBinding where a value comes from data; OnDataBinding then reads the row's data
        ''' item and writes text, image URLs or client scripts. Update creates one instance per
        ''' column for normal items, and every row uses it.
        ''' </summary>
        Public Class TemplateFields
            Implements ITemplate

            Private ItemType As WebControls.ListItemType
            Private ContentType As ColumnTypeEnum ' 0=BoundFiled item; 1 = LinkButton item
            ''' <summary>
            ''' Refers to the column definition held in BoundFields. InstantiateIn rewrites its
            ''' DataField while building, so later readers such as BuildSelectCommand see the
            ''' changed value.
            ''' </summary>
            Private Column As BoundField

            Public Sub New(ByVal item_type As WebControls.ListItemType, ByRef nBF As BoundField, ByVal nContentType As ColumnTypeEnum)
                Me.ItemType = item_type
                Column = nBF
                ContentType = nContentType

            End Sub

            Sub InstantiateIn(ByVal Container As System.Web.UI.Control) Implements ITemplate.InstantiateIn

                Select Case ItemType
                    Case WebControls.ListItemType.Header
                        Dim lable As New WebControls.Literal
                        lable.Text = "<b>" & Column.HeaderText & "</b>"
                        Container.Controls.Add(lable)
                    Case WebControls.ListItemType.Item
                        Dim vBox As WebControls.Label
                        Dim spcBox As WebControls.Label
                        Dim imgBox As WebControls.Image
                        Select Case ContentType
                            Case ColumnTypeEnum.TypeTextImageField
                                'add text before the image
                                vBox = New WebControls.Label()
                                ' Text comes first. The label binds through ColumnID (the text
                                ' field) in OnDataBinding, and ExtraSpace adds a space after the
                                ' value.
                                vBox.ID = "lbl" & Column.Text
                                vBox.Text = String.Empty
                                Column.DataField = Column.Text
                                Column.ExtraSpace = True
                                AddHandler vBox.DataBinding, AddressOf OnDataBinding

                                Container.Controls.Add(vBox)

                                'add a spacer
                                spcBox = New WebControls.Label()
                                spcBox.ID = "lblspc" & Column.Text
                                spcBox.Text = " "
                                Container.Controls.Add(spcBox)

                                'add image after the text
                                imgBox = New WebControls.Image()
                                imgBox.ID = "img" & Column.DataImageUrlField
                                ' DataField is switched to the image field. The Image branch of
                                ' OnDataBinding reads DataImageUrlField directly, so the image
                                ' does not bind through this value.
                                Column.DataField = Column.DataImageUrlField
                                AddHandler imgBox.DataBinding, AddressOf OnDataBinding

                                Container.Controls.Add(imgBox)
                            Case ColumnTypeEnum.TypeImageTextField, ColumnTypeEnum.TypeImageTextHyperLinkField

                                imgBox = New WebControls.Image()
                                imgBox.ID = "img" & Column.DataImageUrlField
                                Column.DataField = Column.DataImageUrlField
                                AddHandler imgBox.DataBinding, AddressOf OnDataBinding

                                Container.Controls.Add(imgBox)

                                vBox = New WebControls.Label()
                                vBox.ID = "lbl" & Column.Text
                                vBox.Text = String.Empty
                                Column.DataField = Column.Text
                                AddHandler vBox.DataBinding, AddressOf OnDataBinding

                                Container.Controls.Add(vBox)

                            Case ColumnTypeEnum.TypeEditCancel
                                Dim imgBtBox As WebControls.ImageButton
                                Dim spaceBox As WebControls.Label
                                imgBtBox = New WebControls.ImageButton()
                                imgBtBox.ID = "edit_button"
                                imgBtBox.ImageUrl = Grid.EditImageURL
                                imgBtBox.CommandName = "Edit"
                                imgBtBox.ToolTip = "Edit"
                                AddHandler imgBtBox.DataBinding, AddressOf OnDataBinding
                                ' The "{0}" in this script is replaced in OnDataBinding with the
                                ' URL-encoded value of the column's DataField, so ParentForm
                                ' "frmUser" and key 7 give "frmUser.aspx?Action=edit&id=7".
                                imgBtBox.OnClientClick = "window.location.href='" & Grid.ParentForm & ".aspx?Action=edit&id={0}'; return false;"
                                Container.Controls.Add(imgBtBox)

                                spaceBox = New WebControls.Label()
                                spaceBox.ID = "lbleditspace0"
                                spaceBox.Text = " "
                                Container.Controls.Add(spaceBox)

                                imgBtBox = New WebControls.ImageButton()
                                imgBtBox.ID = "delete_button"
                                imgBtBox.ImageUrl = Grid.DeleteImageURL
                                imgBtBox.CommandName = "Delete"
                                imgBtBox.ToolTip = "Delete"
                                AddHandler imgBtBox.DataBinding, AddressOf OnDataBinding
                                imgBtBox.OnClientClick = "window.location.href='" & Grid.ParentForm & ".aspx?Action=delete&id={0}'; return false;"
                                Container.Controls.Add(imgBtBox)

                            Case ColumnTypeEnum.TypeCommand
                                Dim imgBtBox As WebControls.ImageButton
                                Dim spaceBox As WebControls.Label
                                imgBtBox = New WebControls.ImageButton()
                                imgBtBox.ID = "edit_button"
                                imgBtBox.ImageUrl = Grid.EditImageURL
                                imgBtBox.CommandName = "Edit"
                                imgBtBox.ToolTip = "Edit"
                                AddHandler imgBtBox.DataBinding, AddressOf OnDataBinding
                                Container.Controls.Add(imgBtBox)

                                spaceBox = New WebControls.Label()
                                spaceBox.ID = "lbleditspace1"
                                spaceBox.Text = " "
                                Container.Controls.Add(spaceBox)

                                imgBtBox = New WebControls.ImageButton()
                                imgBtBox.ID = "delete_button"
                                imgBtBox.ImageUrl = Grid.DeleteImageURL
                                imgBtBox.CommandName = "Delete"
                                imgBtBox.ToolTip = "Delete"
                                AddHandler imgBtBox.DataBinding, AddressOf OnDataBinding
                                Container.Controls.Add(imgBtBox)

                                spaceBox = New WebControls.Label()
                                spaceBox.ID = "lbleditspace2"
                                spaceBox.Text = " "
                                Container.Controls.Add(spaceBox)


                                imgBtBox = New WebControls.ImageButton()
                                imgBtBox.ID = "insert_button"
                                imgBtBox.ImageUrl = Grid.InsertImageURL
                                imgBtBox.CommandName = "Insert"
                                imgBtBox.ToolTip = "Insert"
                                AddHandler imgBtBox.DataBinding, AddressOf OnDataBinding
                                Container.Controls.Add(imgBtBox)
                            ' Fixed image, command name and tooltip with no DataBinding handler,
                            ' so every row shows the same button and the row is identified from
                            ' the command event.
                            Case ColumnTypeEnum.TypeImageButton
                                Dim imgBtBox As WebControls.ImageButton
                                imgBtBox = New WebControls.ImageButton()
                                imgBtBox.ID = Column.ColumnID
                                imgBtBox.ImageUrl = Column.DataImageUrlField
                                imgBtBox.CommandName = Column.CommandName
                                imgBtBox.ToolTip = Column.DataTooltipField
                                Container.Controls.Add(imgBtBox)
                                If Column.ShowText Then
                                    'add a spacer
                                    spcBox = New WebControls.Label
                                    spcBox.ID = "lblspc" & Column.ColumnID
                                    spcBox.Text = " "
                                    Container.Controls.Add(spcBox)
                                    Dim lblBox As WebControls.Label
                                    lblBox = New WebControls.Label()
                                    lblBox.ID = "lbl" & Column.ColumnID
                                    lblBox.Text = Column.Text
                                    Container.Controls.Add(lblBox)
                                End If
                            ' A label filled from the ColumnID field of each row.
                            Case ColumnTypeEnum.TypeBoundField, ColumnTypeEnum.TypeLabel
                                vBox = New WebControls.Label()
                                vBox.ID = Column.ColumnID
                                vBox.Text = String.Empty
                                AddHandler vBox.DataBinding, AddressOf OnDataBinding

                                Container.Controls.Add(vBox)

                            ' Shows the ColumnID text itself, not a data value.
                            Case ColumnTypeEnum.TypeLiteral
                                Dim lable As New WebControls.Literal
                                lable.Text = Column.ColumnID
                                Container.Controls.Add(lable)
                            Case ColumnTypeEnum.TypeTextBox
                                Dim tBox As WebControls.TextBox
                                tBox = New WebControls.TextBox()
                                tBox.ID = Column.ColumnID
                                tBox.Text = String.Empty
                                If New System.Web.UI.Page().Session("InsertFlag") = 0 Then
                                    AddHandler tBox.DataBinding, AddressOf OnDataBinding
                                End If
                                Container.Controls.Add(tBox)
                        End Select
                    ' In edit mode, a command column shows Update and Cancel image buttons; any
                    ' other content type becomes a text box.
                    Case WebControls.ListItemType.EditItem

                        Select Case ContentType
                            Case ColumnTypeEnum.TypeCommand
                                Dim btBox As WebControls.ImageButton
                                Dim btUpBox As WebControls.ImageButton
                                btUpBox = New WebControls.ImageButton()
                                btUpBox.ID = "update_button"
                                btUpBox.CommandName = "Update"
                                btUpBox.ImageUrl = Grid.UpdateImageURL
                                If New System.Web.UI.Page().Session("InsertFlag") = 1 Then
                                    btUpBox.ToolTip = "Add"
                                Else
                                    btUpBox.ToolTip = "Update"
                                End If

                                ' The browser asks for confirmation, and choosing Cancel stops the
                                ' post back.
                                btUpBox.OnClientClick = "return confirm('Are you sure to update the record?')"

                                Container.Controls.Add(btUpBox)

                                btBox = New WebControls.ImageButton()
                                btBox.ImageUrl = Grid.CancelImageURL
                                btBox.ID = "cancel_button"
                                btBox.CommandName = "Cancel"
                                btBox.ToolTip = "Cancel"

                                Container.Controls.Add(btBox)
                            Case Else
                                Dim tBox As WebControls.TextBox
                                tBox = New WebControls.TextBox()
                                tBox.ID = Column.ColumnID
                                tBox.Text = String.Empty

                                If New System.Web.UI.Page().Session("InsertFlag") = 0 Then
                                    AddHandler tBox.DataBinding, AddressOf OnDataBinding
                                End If

                                Container.Controls.Add(tBox)
                        End Select
                End Select

            End Sub

            Protected Sub editbutton_Click(ByVal sender As Object, ByVal e As EventArgs)
            End Sub
            Protected Sub insert_button_Click(ByVal sender As Object, ByVal e As EventArgs)
            End Sub
            Protected Sub edit_button_Click(ByVal sender As Object, ByVal e As EventArgs)
            End Sub

            Private Sub OnRowCommand(ByVal sender As Object, _
           ByVal e As EventArgs)
            End Sub

            ''' <summary>
            ''' Fills each control from the row's data item, found through its naming container. The
            ''' control's class name picks the rule. ImageButton gets PostBackUrl ParentForm &amp;
            ''' ".aspx?id=" &amp; value and has its script placeholder filled. Label gets " " plus
            ''' the formatted ColumnID value, with a trailing space when ExtraSpace is set. Image
            ''' gets its URL from DataImageUrlField through DataImageUrlFormatString. TextBox gets
            ''' the formatted DataField value.
            ''' </summary>
            Private Sub OnDataBinding(ByVal sender As Object, _
             ByVal e As EventArgs)

                Dim bindValue As Object = Nothing
                Dim c As Control = DirectCast(sender, Control)
                Dim container As IDataItemContainer = _
                DirectCast(c.NamingContainer, IDataItemContainer)

                Select Case ItemType
                    Case WebControls.ListItemType.Item

                        ' TypeName gives the runtime class name, so an ImageButton matches
                        ' "ImageButton" even though it is also an Image.
                        Dim txtName As String = TypeName(c)
                        Dim lbl As WebControls.Label
                        Dim img As WebControls.Image
                        Dim tBox As WebControls.TextBox
                        Select Case txtName
                            Case "ImageButton"
                                bindValue = DataBinder.Eval(container.DataItem, Column.DataField)
                                Dim imgBtBox As WebControls.ImageButton
                                imgBtBox = CType(sender, WebControls.ImageButton)
                                ' The Edit and Delete scripts end with "return false", so the
                                ' browser follows the script instead of posting. The
                                ' command-column buttons have no script and post to PostBackUrl.
                                imgBtBox.PostBackUrl = Grid.ParentForm & ".aspx?id=" & bindValue.ToString()
                                imgBtBox.OnClientClick = String.Format(imgBtBox.OnClientClick, WebSite.URLEncode(bindValue.ToString()))
                            Case "Label"
                                bindValue = DataBinder.Eval(container.DataItem, Column.ColumnID)
                                lbl = CType(sender, WebControls.Label)
                                ' The leading space separates the text from an image placed before
                                ' it.
                                lbl.Text = " " & Format(bindValue.ToString(), Column.DataFormatString)
                                If Column.ExtraSpace Then
                                    lbl.Text = lbl.Text & " "
                                End If
                            Case "Image"
                                bindValue = DataBinder.Eval(container.DataItem, Column.DataImageUrlField)
                                img = CType(sender, WebControls.Image)
                                img.ImageUrl = Format(bindValue.ToString(), Column.DataImageUrlFormatString)

                            Case "TextBox"
                                bindValue = DataBinder.Eval(container.DataItem, Column.DataField)
                                tBox = CType(sender, WebControls.TextBox)
                                tBox.Text = Format(bindValue.ToString(), Column.DataFormatString)
                            Case Else
                                bindValue = DataBinder.Eval(container.DataItem, Column.DataField)
                                lbl = CType(sender, WebControls.Label)
                                lbl.Text = " " & Format(bindValue.ToString(), Column.DataFormatString)
                        End Select
                    Case WebControls.ListItemType.EditItem
                        bindValue = DataBinder.Eval(container.DataItem, Column.DataField)
                        Dim tBox As WebControls.TextBox
                        tBox = CType(sender, WebControls.TextBox)
                        tBox.Text = Format(bindValue.ToString(), Column.DataFormatString)
                End Select

            End Sub

        End Class

        ''' <summary>
        ''' Column definition filled by the Grid Add* helpers and read by Update, BuildSelectCommand
        ''' and TemplateFields. Width is a string parsed with Val. DataField may hold several
        ''' comma-separated fields for composite columns. DataImageUrlField holds a field name, or a
        ''' literal URL for image buttons.
        ''' </summary>
        Public Class BoundField
            Public Property ColumnID As String = ""
            Public Property DataTooltipField As String = ""
            Public Property DataTooltipFormatString As String = ""
            Public Property Width As String = "90"
            Public Property ImageHeight As String = "0"
            Public Property ImageWidth As String = "0"
            Public Property DataField As String = ""
            Public Property DataFormatString As String = "{0}"
            Public Property HeaderText As String = ""
            Public Property ExpandUnusedSpace As Boolean = False
            Public Property DataSimulateTreeLevelField As String = ""
            Public Property Sortable As Boolean = True
            Public Property Resizable As Boolean = True
            Public Property Renderer As String = "{0}"
            Public Property Hidden As Boolean = False
            Public Property ColumnType As ColumnTypeEnum
            Public Property RenderAsStaticField As Object = False
            Public Property AutoPostBack As Boolean = False
            Public Property CommandName As String = ""
            Public Property CommandArgument As String = ""
            Public Property DataNavigateUrlFields As String = ""
            Public Property DataNavigateUrlFormatString As String = ""
            Public Property DataTextField As String = ""
            Public Property DataTextFormatString As String = ""
            Public Property NavigateUrl As String = ""
            Public Property Target As String = ""
            Public Property Text As String = ""
            Public Property Icon As Icon = Icon.None
            Public Property IconURL As String = ""
            Public Property DataImageUrlField As String = ""
            Public Property DataImageUrlFormatString As String = ""
            Public Property ConfirmIcon As Icon = Icon.None
            Public Property ConfirmTarget As String = ""
            Public Property ConfirmText As String = ""
            Public Property ConfirmTitle As String = ""
            Public Property Enabled As Boolean = False
            Public Property EnablePostBack As Boolean = False
            Public Property OnClientClick As String = ""
            Public Property ValidateForms As String = ""
            Public Property ValidateTarget As String = ""
            Public Property ContentType As ColumnTypeEnum
            Public Property ShowText As Boolean = False
            Public Property Alignment As TextAlign
            ''' <summary>
            ''' Set by TemplateFields for text-before-image columns; it tells OnDataBinding to add a
            ''' trailing space after the label text.
            ''' </summary>
            Public Property ExtraSpace As Boolean = False
        End Class

    End Class

    ''' <summary>
    ''' Icon choices for this file's MessageBox and MessageBoxHelper. Inside clsFineUI an
    ''' unqualified MessageBoxIcon means this enum, not FineUI.MessageBoxIcon.
    ''' </summary>
    Public Enum MessageBoxIcon
        AlertIcon = 0
        QuestionIcon = 1
        InformationIcon = 2
    End Enum

End Class
