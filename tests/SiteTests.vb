Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

''' <summary>A browser on the running example site: cookies, the last page, and its form posted back.</summary>
Public Class Browser
    ''' <summary>
    ''' The container is shared by every request of this browser, so the site's cookies, among them
    ''' the sign-in and session ones, stay across pages.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer()
    ''' <summary>
    ''' Html holds the body of the last response. Url holds the address it finally came from, after
    ''' any redirects, and Post sends back to that address.
    ''' </summary>
    Public Html As String = ""
    Public Url As Uri
    ' Read from the file: other tests' web requests leave Mono's AppSettings without the test settings.
    Private Shared ReadOnly Settings As KeyValueConfigurationCollection = ConfigurationManager.OpenExeConfiguration(GetType(Browser).Assembly.Location).AppSettings.Settings
    ''' <summary>
    ''' Paths are joined to Root with the Uri(base, relative) constructor. That keeps the last
    ''' segment of Root only if Root ends in a slash.
    ''' </summary>
    Public Shared ReadOnly Root As New Uri(Settings("SiteUrl").Value)

    ''' <summary>
    ''' Opens the login page first so its form, hidden fields included, can be posted back. The
    ''' password defaults to the user name, as in users admin:admin and clerk:clerk. Passing an
    ''' existing browser signs it in with its own cookies.
    ''' </summary>
    Public Shared Function SignedIn(ByVal user As String, Optional ByVal password As String = Nothing, Optional ByVal b As Browser = Nothing) As Browser
        If b Is Nothing Then b = New Browser()
        b.Open("Login.aspx")
        ' The button's name and text must be sent explicitly, because FormFields leaves out submit
        ' inputs and ASP.NET finds the clicked button by its name in the post.
        b.Post("Login1$LoginButton", "Log In", "Login1$UserName", user, "Login1$Password", If(password, user))
        Return b
    End Function

    Public Function Open(ByVal path As String) As String
        Return Send(New Uri(Root, path), Nothing)
    End Function

    ''' <summary>Posts the page's form: its fields as shown, then the given name/value pairs over them.</summary>
    Public Function Post(ByVal ParamArray pairs() As String) As String
        ' The page's fields come first, and each name/value pair then replaces one of them or adds
        ' a new name. pairs must hold an even count, since the loop reads pairs(i + 1).
        Dim fields = FormFields()
        For i As Integer = 0 To pairs.Length - 1 Step 2
            fields(pairs(i)) = pairs(i + 1)
        Next
        Dim body As New StringBuilder()
        For Each f In fields
            ' Fields whose value is Nothing are not sent. Each name and value is URL-encoded, and
            ' the trailing & is left in place.
            If f.Value IsNot Nothing Then body.Append(Uri.EscapeDataString(f.Key)).Append("="c).Append(Uri.EscapeDataString(f.Value)).Append("&"c)
        Next
        Return Send(Url, body.ToString())
    End Function

    ''' <summary>A client callback of the page (what GetCallbackEventReference sends); returns the raw answer.</summary>
    Public Function Callback(ByVal argument As String) As String
        ' A callback's answer is only the callback text, not a page, so Html is restored to keep
        ' the form for later posts.
        Dim keep As String = Html
        ' "__Page" as __CALLBACKID sends the callback to the page itself, and __CALLBACKPARAM
        ' carries the argument.
        Dim result As String = Post("__CALLBACKID", "__Page", "__CALLBACKPARAM", argument)
        Html = keep
        Return result
    End Function

    ''' <summary>Clicks the nth postback link with the given text, as __doPostBack does.</summary>
    Public Function PostLink(ByVal text As String, Optional ByVal nth As Integer = 0) As String
        ' The quotes inside the href may be written raw or as the entity &#39;, so q matches
        ' either form.
        Dim q As String = "(?:'|&#39;)"
        ' Captures the target and argument from a link such as
        ' href="javascript:__doPostBack(&#39;ctl00$Main$gvOrders&#39;,&#39;Page$2&#39;)">2<. The
        ' link text must be the whole text of the tag. nth counts from zero, and an nth past the
        ' last match throws from the Matches indexer.
        Dim m = Regex.Matches(Html, "__doPostBack\(" & q & "([^'&]+)" & q & "," & q & "([^'&]*)" & q & "\)""[^>]*>" & Regex.Escape(text) & "<")(nth)
        Return Post("__EVENTTARGET", m.Groups(1).Value, "__EVENTARGUMENT", m.Groups(2).Value)
    End Function

    Private Function FormFields() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        ' Leaves out inputs with no name, any tag whose text contains "disabled", and buttons,
        ' since only the clicked one is posted and the caller gives it. Unchecked checkboxes and
        ' radios are also left out, as a browser does; a checked checkbox with no value posts
        ' "on".
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            ' An input with no type attribute counts as a text box.
            Dim name As String = Attr(m.Value, "name"), type As String = If(Attr(m.Value, "type"), "text").ToLower()
            If name Is Nothing OrElse m.Value.Contains("disabled") OrElse type = "submit" OrElse type = "image" OrElse type = "button" Then Continue For
            ' Only the attribute form checked="..." marks a box as checked; a bare "checked" word
            ' is not recognised.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains(" checked=") Then Continue For
            ' Attribute values come HTML-encoded, so they are decoded before they go into the
            ' post.
            fields(name) = WebUtility.HtmlDecode(If(Attr(m.Value, "value"), If(type = "checkbox", "on", "")))
        Next
        ' Singleline lets .*? span lines, and being lazy it stops at the first </select>. The
        ' selected option is taken, or else the first option, as a browser does.
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*>(.*?)</select>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim opt As Match = Regex.Match(m.Groups(1).Value, "<option[^>]*selected[^>]*>")
            If Not opt.Success Then opt = Regex.Match(m.Groups(1).Value, "<option[^>]*>")
            If Attr(m.Value, "name") IsNot Nothing AndAlso opt.Success Then fields(Attr(m.Value, "name")) = WebUtility.HtmlDecode(Attr(opt.Value, "value"))
        Next
        ' Both are dropped, so a post carries an event only when the caller names one. PostLink
        ' does that; otherwise the post is a plain form submit.
        fields.Remove("__EVENTTARGET")
        fields.Remove("__EVENTARGUMENT")
        Return fields
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' Reads a double- or single-quoted value; an unquoted value gives Nothing. The first match
        ' in the tag wins. For <input type='checkbox' name="a"> with name "name", group 2 matches
        ' and gives "a".
        Dim m As Match = Regex.Match(tag, "\b" & name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
    End Function

    Private Function Send(ByVal target As Uri, ByVal body As String) As String
        Dim req = DirectCast(WebRequest.Create(target), HttpWebRequest)
        req.CookieContainer = Cookies
        ' The timeout is in milliseconds, so each request may take up to two minutes.
        req.Timeout = 120000
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Encoding.UTF8.GetBytes(body)
            req.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Dim resp As HttpWebResponse
        Try
            resp = DirectCast(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = DirectCast(ex.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(resp.GetResponseStream())
            ' HttpWebRequest follows redirects by default, so ResponseUri is the page the site
            ' finally sent, as after signing in or saving.
            Url = resp.ResponseUri
            Html = reader.ReadToEnd()
        End Using
        resp.Close()
        Return Html
    End Function

    ''' <summary>The value of a column of an order (or of its line) in the site's database.</summary>
    Public Shared Function OrderValue(ByVal order As Integer, ByVal column As String, Optional ByVal line As Integer = 0) As Object
        ' Uses the connection settings of the EnterpriseDB setting, but the database named
        ' erp_site.
        Dim cs = New NpgsqlConnectionStringBuilder(Settings("EnterpriseDB").Value) With {.Database = "erp_site"}
        Using cn As New NpgsqlConnection(cs.ToString())
            cn.Open()
            ' The column name is put into the text in double quotes, while the order and line
            ' numbers are bound. For example, OrderValue(1, "Quantity", 1) runs SELECT "Quantity"
            ' FROM "OrderDetail" WHERE "LineNumber" = @l AND "DepartmentID" = 'SALES' AND
            ' "OrderNumber" = @n.
            Using cmd As New NpgsqlCommand("SELECT """ & column & """ FROM " & If(line = 0, """OrderHeader"" WHERE", """OrderDetail"" WHERE ""LineNumber"" = @l AND") & " ""DepartmentID"" = 'SALES' AND ""OrderNumber"" = @n", cn)
                cmd.Parameters.AddWithValue("n", order)
                cmd.Parameters.AddWithValue("l", line)
                ' ExecuteScalar gives the first column of the first row: DBNull for a null column
                ' and Nothing when no row matches.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class

''' <summary>The page jobs of the example site, driven over HTTP like a browser does.</summary>
Public Class SiteTests
    Private Const List As String = "EnterpriseASPAR/OrderProcessing/OrderHeaderList.aspx"
    Private Const Detail As String = "EnterpriseASPAR/OrderProcessing/OrderHeaderDetail.aspx"
    ''' <summary>
    ''' Controls inside the master page's Main content are posted under names with this prefix, for
    ''' example ctl00$Main$gvOrders.
    ''' </summary>
    Private Const MainPrefix As String = "ctl00$Main$"

    ''' <summary>
    ''' Counts table cells whose whole text matches the regular expression pattern. For example,
    ''' "C00\d" counts the cells &lt;td&gt;C001&lt;/td&gt;, &lt;td&gt;C002&lt;/td&gt; and so on, one
    ''' per grid row.
    ''' </summary>
    Private Shared Function Rows(ByVal html As String, ByVal pattern As String) As Integer
        Return Regex.Matches(html, "<td>" & pattern & "</td>").Count
    End Function

    <Fact>
    Public Sub SessionCheckSendsSignedOutVisitorsToLogin()
        Dim anon As New Browser()
        ' A visitor without a session gets the expiry message and a link to the login page instead
        ' of the list.
        Assert.Contains("Session expired", anon.Open(List))
        Assert.Contains("href=""/erp/Login.aspx""", anon.Html)
        Assert.Contains("gvOrders", Browser.SignedIn("admin").Open(List))
    End Sub

    <Fact>
    Public Sub SignInAndLogOff()
        Dim b = Browser.SignedIn("admin")
        Assert.Contains("ACME/MAIN/SALES/admin", b.Open("Default.aspx"))
        ' An image button is posted as its .x and .y click coordinates, and that is how ASP.NET
        ' sees the log-off click.
        b.Post("ctl00$btnLogOff.x", "1", "ctl00$btnLogOff.y", "1")
        Assert.Contains("Login.aspx", b.Url.ToString())
        Assert.Contains("Session expired", b.Open(List))
        Assert.Contains("Not logged in", New Browser().Open("Default.aspx"))
        ' Names match exactly, as Employees does.
        Assert.Contains("Login.aspx", Browser.SignedIn("CLERK", "clerk").Url.ToString())
    End Sub

    <Fact>
    Public Sub ThemeSwitchesMasterButNotLookupMaster()
        Dim b = Browser.SignedIn("admin")
        ' The theme query value switches the main master to the Blue theme and its stylesheet. The
        ' lookup popup keeps its own master without the theme class.
        Assert.Contains("blueTheme", b.Open("Default.aspx?theme=Blue"))
        Assert.Contains("Blue.css", b.Html)
        Assert.Contains("lookupList", b.Open("EnterpriseASPAR/OrderProcessing/CustomerPopup.aspx"))
        Assert.DoesNotContain("blueTheme", b.Html)
    End Sub

    <Fact>
    Public Sub ListPagesSortsAndTakesListKeys()
        Dim b = Browser.SignedIn("admin")
        ' The first page shows 10 orders, and page 2 shows 1 to 9, so the list holds 11 to 19
        ' rows. After sorting by CustomerID, the header shows the sort-down image.
        Assert.Equal(10, Rows(b.Open(List), "C00\d"))
        Assert.InRange(Rows(b.Post("__EVENTTARGET", MainPrefix & "gvOrders", "__EVENTARGUMENT", "Page$2"), "C00\d"), 1, 9)
        Assert.Contains("sortdown.gif", b.Post("__EVENTTARGET", MainPrefix & "gvOrders", "__EVENTARGUMENT", "Sort$CustomerID"))
        ' The CustomerOrders link is taken from the detail page of order 10 and opened. That list
        ' is keyed by CustomerID C003, so it shows that customer's 4 orders and none of the
        ' others.
        Dim keyed = b.Open("EnterpriseASPAR/OrderProcessing/" & Regex.Match(b.Open(Detail & "?OrderNumber=10"), "CustomerOrders.aspx\?CustomerID=C003").Value)
        Assert.Equal(4, Rows(keyed, "C003"))
        Assert.Equal(0, Rows(keyed, "C00[12]"))
    End Sub

    <Fact>
    Public Sub DetailOpensByKeyNewAndDisablesKeys()
        Dim b = Browser.SignedIn("admin")
        Assert.Contains("Gamma Inc", b.Open(Detail & "?OrderNumber=10"))
        ' The order number is shown in a disabled control, which ASP.NET marks with the
        ' aspNetDisabled class.
        Assert.Contains("aspNetDisabled"">10<", b.Html)
        ' With new=1 the form opens empty instead of on an existing order.
        Assert.DoesNotContain("Gamma Inc", b.Open(Detail & "?new=1"))
        Assert.Contains("dvOrder", b.Html)
    End Sub

    <Fact>
    Public Sub EditLocksSavesAndUnlocks()
        ' Two browsers have separate cookies, so they are two sessions as two different users.
        Dim admin = Browser.SignedIn("admin"), clerk = Browser.SignedIn("clerk")
        admin.Open(Detail & "?OrderNumber=3")
        ' Edit locks the record in the database at once, before anything is saved. The Edit button
        ' is then gone and the key field stays disabled.
        admin.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        Assert.DoesNotContain("ActionPanel1$__Edit", admin.Html)
        Assert.Contains("value=""3"" name=""ctl00$Main$dvOrder$ctl01"" disabled", admin.Html)
        Assert.Equal("admin", Browser.OrderValue(3, "LockedBy"))
        clerk.Open(Detail & "?OrderNumber=3")
        ' The clerk sees who holds the lock, and the clerk's Edit is refused.
        Assert.Contains("Locked By admin", clerk.Html)
        Assert.Contains("locked by other user", clerk.Post(MainPrefix & "ActionPanel1$__Edit", "Edit"))
        ' Save writes the new phone number and clears LockedBy.
        admin.Post(MainPrefix & "ActionPanel1$__Save", "Save", MainPrefix & "fvOrder$txtCustomerPhone", "555-3333")
        Assert.Equal("555-3333", Browser.OrderValue(3, "CustomerPhone"))
        Assert.IsType(Of DBNull)(Browser.OrderValue(3, "LockedBy"))
        admin.Open(Detail & "?OrderNumber=3")
        admin.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' Cancel drops the phone number typed with it, so the database keeps the value saved
        ' before.
        admin.Post(MainPrefix & "ActionPanel1$__Cancel", "Cancel", MainPrefix & "fvOrder$txtCustomerPhone", "555-4444")
        Assert.Equal("555-3333", Browser.OrderValue(3, "CustomerPhone"))
    End Sub

    <Fact>
    Public Sub EmptyRequiredFieldGivesMessage()
        Dim b = Browser.SignedIn("admin")
        b.Open(Detail & "?new=1")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' Saving a new order with an empty CustomerID gives an alert naming the field. After Edit
        ' again and a valid value, the save goes through and sends the browser to Default.aspx.
        Assert.Matches("addOnLoadAlert\([^)]*CustomerID", b.Post(MainPrefix & "ActionPanel1$__Save", "Save", MainPrefix & "fvOrder$txtCustomerID", ""))
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        b.Post(MainPrefix & "ActionPanel1$__Save", "Save", MainPrefix & "fvOrder$txtCustomerID", "C002")
        Assert.EndsWith("Default.aspx", b.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub WrongValueKeepsTheFormInEditModeAndWritesNothing()
        Dim b = Browser.SignedIn("admin")
        Dim name = Browser.OrderValue(6, "CustomerName")
        b.Open(Detail & "?OrderNumber=6")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' dvOrder$ctl03 is the Total field, as the alert text shows. The bad Total stops the save,
        ' so the changed CustomerName is not written either, and the page stays in edit mode.
        b.Post(MainPrefix & "ActionPanel1$__Save", "Save", MainPrefix & "dvOrder$ctl03", "abc", MainPrefix & "fvOrder$txtCustomerName", "Changed")
        Assert.Contains("OrderHeaderDetail.aspx", b.Url.ToString())
        Assert.Contains("addOnLoadAlert('\'abc\' is not a valid value for Total.')", b.Html)
        Assert.Contains("fvOrder$txtCustomerName", b.Html)
        Assert.Equal(name, Browser.OrderValue(6, "CustomerName"))
    End Sub

    <Fact>
    Public Sub WritesNeedTheRights()
        Dim b = Browser.SignedIn("clerk")
        b.Open(Detail & "?OrderNumber=10")
        ' The callback flips Memorize on the server's copy of the row. The clerk's Save is then
        ' refused and the database keeps False.
        b.Callback("Memorize:nothing")
        Assert.Contains("no access permissions to save", b.Post(MainPrefix & "ActionPanel1$__Save", "Save"))
        Assert.Equal(False, Browser.OrderValue(10, "Memorize"))
        b.Open(Detail & "?OrderNumber=9")
        ' Opens the Lines tab and adds a line. Saving with an item in the new line's field is
        ' refused for the clerk as well.
        b.PostLink("Lines")
        b.PostLink("Add line here")
        Assert.Contains("no access permissions to save", b.Post(MainPrefix & "ActionPanel1$__Save", "Save", MainPrefix & "gvLines$ctl02$ctl04", "ITEMC"))
    End Sub

    <Fact>
    Public Sub GridButtonsFollowRights()
        For Each user In {"admin", "clerk"}
            Dim b = Browser.SignedIn(user)
            b.Open(Detail & "?OrderNumber=1")
            ' In the lines grid the admin's delete button asks for confirmation, while the clerk's
            ' shows the no-permission message instead.
            Assert.Contains(If(user = "admin", "confirm(", "You have no access permissions to delete this item."), b.PostLink("Lines"))
        Next
    End Sub

    <Fact>
    Public Sub ActionsRunForRowSelectionAndAlertErrors()
        Dim b = Browser.SignedIn("admin")
        b.Open(List)
        ' The fifth Post link of the list (nth is zero-based) posts order 5. Posting the first
        ' row's order again gives the already-posted alert.
        b.PostLink("Post", 4)
        Assert.Equal(True, Browser.OrderValue(5, "Posted"))
        Assert.Matches("addOnLoadAlert\([^)]*already posted", b.PostLink("Post", 0))
        ' ctl08 names the grid row whose checkbox selects order 7, as the check that follows
        ' shows. Post selected acts only on the checked rows.
        b.Post(MainPrefix & "gvOrders$ctl08$ctl00", "on", MainPrefix & "btnPostSelected", "Post selected")
        Assert.Equal(True, Browser.OrderValue(7, "Posted"))
        ' New order answers with a script that opens a new detail page.
        Assert.Contains("window.open('OrderHeaderDetail.aspx?new=1')", b.Post(MainPrefix & "btnNew", "New order"))
    End Sub

    <Fact>
    Public Sub PanelActionsPostTheOpenOrderAndTheList()
        Dim b = Browser.SignedIn("admin")
        b.Open(Detail & "?OrderNumber=2")
        ' The panel action posts the open order without an alert, and the page that comes back
        ' shows a cell of 7.50.
        Assert.DoesNotContain("addOnLoadAlert", b.Post(MainPrefix & "ActionPanel1$PostOrder", "PostOrder"))
        Assert.Equal(True, Browser.OrderValue(2, "Posted"))
        Assert.Contains("<td>7.50</td>", b.Html)
        b.Open(List)
        ' The same panel on the list runs PostAll, which also posts order 12.
        Assert.DoesNotContain("addOnLoadAlert", b.Post(MainPrefix & "ActionPanel1$PostAll", "PostAll"))
        Assert.Equal(True, Browser.OrderValue(12, "Posted"))
    End Sub

    <Fact>
    Public Sub ChildLinksOpenLinesAndInvoices()
        Dim b = Browser.SignedIn("admin")
        b.Open(Detail & "?OrderNumber=1")
        ' Open invoice goes to an invoice detail page for a state index. Open line in the Lines
        ' tab goes to the line's detail page, which shows its item.
        b.PostLink("Open invoice")
        Assert.Matches("InvoiceHeaderDetail.aspx\?state=\d+", b.Url.ToString())
        b.Open(Detail & "?OrderNumber=1")
        b.PostLink("Lines")
        b.PostLink("Open line")
        Assert.Matches("OrderDetailDetail.aspx\?state=\d+", b.Url.ToString())
        Assert.Contains("ITEM1", b.Html)
    End Sub

    <Fact>
    Public Sub FormTreeShowsOpenFormsAndNavigates()
        Dim b = Browser.SignedIn("admin")
        Assert.Contains(">OrderHeader<", b.Open(List))
        ' The second Open link leads to an order detail page known by its state index, and the
        ' form tree lists the open OrderHeader.
        b.PostLink("Open", 1)
        Assert.Matches("OrderHeaderDetail.aspx\?state=\d+", b.Url.ToString())
        Assert.Contains(">OrderHeader<", b.Html)
        ' Pending edits of the order survive a visit to the list.
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' Clicking the tree node with argument sel|0_0 goes to the list. A Total of 77 is posted
        ' along with the click, and it is still there when the order is opened again from the
        ' tree.
        b.Post("__EVENTTARGET", MainPrefix & "FormTree1$ctl00", "__EVENTARGUMENT", "sel|0_0", MainPrefix & "dvOrder$ctl03", "77")
        Assert.Contains("OrderHeaderList.aspx", b.Url.ToString())
        Assert.Contains("<td>77</td>", b.PostLink("OrderHeader"))
        ' Root in the tree leads back to Default.aspx.
        b.PostLink("Root")
        Assert.Contains("Default.aspx", b.Url.ToString())
    End Sub

    <Fact>
    Public Sub UnknownStateGoesBack()
        Dim b = Browser.SignedIn("admin")
        ' A state index that no open state has sends the browser back to Default.aspx.
        b.Open(Detail & "?state=99999")
        Assert.Contains("Default.aspx", b.Url.ToString())
    End Sub

    <Fact>
    Public Sub AutoPostBackSavesWithoutValidation()
        Dim b = Browser.SignedIn("admin")
        b.Open(Detail & "?OrderNumber=4")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' An __EVENTTARGET naming the phone box stands for its auto postback on change. The new
        ' phone number is kept even though the required CustomerName is empty, and no validation
        ' alert appears.
        b.Post("__EVENTTARGET", MainPrefix & "fvOrder$txtCustomerPhone", MainPrefix & "fvOrder$txtCustomerPhone", "555-7777", MainPrefix & "fvOrder$txtCustomerName", "")
        Assert.Contains("value=""555-7777""", b.Html)
        Assert.DoesNotContain("addOnLoadAlert", b.Html)
    End Sub

    <Fact>
    Public Sub CallbacksFillTargets()
        Dim b = Browser.SignedIn("admin")
        b.Open(Detail & "?OrderNumber=11")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' The page's script splits the callback answer at semicolons and puts the third part
        ' (index 2) into the phone box.
        Assert.Contains("fvOrder_txtCustomerPhone').value = result.split("";"")[2]", b.Html)
        ' The callback argument is "control:value". For customer C002 the answer holds the name
        ' and the phone numbers, separated by semicolons.
        Assert.Contains("Beta Ltd;555-0102;555-0102", b.Callback("txtCustomerID:C002"))
        b.Open(Detail & "?OrderNumber=2")
        b.PostLink("Lines")
        b.PostLink("Open line")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' In an open line, the warehouse box's callback for EAST answers 0|E1.
        Assert.Equal("0|E1", b.Callback("cmbWarehouse:EAST"))
    End Sub

    <Fact>
    Public Sub MemorizeFlipsThroughCallback()
        Dim b = Browser.SignedIn("admin")
        b.Open(Detail & "?OrderNumber=8")
        ' Each Memorize callback flips the flag and answers the new value and the next button
        ' caption, so two calls come back to the start.
        Assert.Contains("true;UnMemorize", b.Callback("Memorize:nothing"))
        Assert.Contains("false;Memorize", b.Callback("Memorize:nothing"))
    End Sub

    <Fact>
    Public Sub SearchFiltersListAndClears()
        Dim b = Browser.SignedIn("admin")
        ' The search panel is rendered hidden until it is asked for.
        Assert.Contains("id='ctl00_Main_spOrders' style='visibility:hidden;display:none;'", b.Open(List))
        ' The argument is "column;operator;value", where the operator names a query class such as
        ' QEquals. The list then shows only C002's rows and the filter text, with apostrophes
        ' HTML-encoded.
        b.Post("__EVENTTARGET", MainPrefix & "spOrders", "__EVENTARGUMENT", "CustomerID;QEquals;C002")
        Assert.Equal(4, Rows(b.Html, "C002"))
        Assert.Equal(0, Rows(b.Html, "C00[13]"))
        Assert.Contains("[CustomerID] = &#39;C002&#39;", b.Html)
        ' A value the column cannot take is told on the list page.
        b.Post("__EVENTTARGET", MainPrefix & "spOrders", "__EVENTARGUMENT", "Total;QGreater;abc")
        Assert.Contains("addOnLoadAlert(", b.Html)
        ' The rejected value leaves the earlier C002 filter in place.
        Assert.Equal(4, Rows(b.Html, "C002"))
        ' Clear removes the filter, so the first page is back at 10 rows.
        Assert.Equal(10, Rows(b.Post("__EVENTTARGET", MainPrefix & "spOrders", "__EVENTARGUMENT", "Clear"), "C00\d"))
        ' A record's lines are filtered in memory.
        b.Open(Detail & "?OrderNumber=1")
        ' The lines search panel on the detail page has no disabled controls, and its filter is
        ' applied to the lines already loaded.
        Assert.DoesNotContain("disabled", Regex.Match(b.PostLink("Lines"), "<table[^>]*spLines.*?</table>", RegexOptions.Singleline).Value)
        b.Post("__EVENTTARGET", MainPrefix & "spLines", "__EVENTARGUMENT", "ItemID;QEquals;ITEM2")
        Assert.Equal(1, Rows(b.Html, "ITEM2"))
        Assert.Equal(0, Rows(b.Html, "ITEM1"))
    End Sub

    <Fact>
    Public Sub WarehouseSelectorWritesLineSavedIntoOrder()
        Dim b = Browser.SignedIn("admin")
        Dim html = b.Open("EnterpriseASPAR/OrderProcessing/OrderDetailDetail.aspx?OrderNumber=1&LineNumber=2")
        ' Opening a line by its keys selects its current warehouse MAIN and bin A2, and other
        ' warehouses are still offered.
        Assert.Matches("<option selected=""selected"" value=""MAIN"">", html)
        Assert.Matches("<option selected=""selected"" value=""A2"">", html)
        Assert.Contains("<option value=""EAST"">", html)
        b.Open("EnterpriseASPAR/OrderProcessing/WarehousePopup.aspx")
        ' Choosing a bin in the popup hands back the display text and the value, a tab between
        ' warehouse and bin.
        Assert.Contains("setFieldData(document, 'EAST/E1', 'EAST\tE1')", b.PostLink("E1"))
        b.Open(Detail & "?OrderNumber=1")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        b.PostLink("Lines")
        b.PostLink("Open line")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' Saving the line returns to the order page. The line reaches the database only with the
        ' order's Save that follows, so both saves are needed for the checks.
        b.Post(MainPrefix & "ActionPanel1$__Save", "Save", MainPrefix & "dvLine$ctl04", "7", MainPrefix & "whSelector-Warehouse", "EAST", MainPrefix & "whSelector-WarehouseBin", "E1")
        Assert.Contains("OrderHeaderDetail.aspx", b.Url.ToString())
        b.Post(MainPrefix & "ActionPanel1$__Save", "Save")
        Assert.Equal("E1", Browser.OrderValue(1, "WarehouseBinID", 1))
        ' CDec converts the stored number so it can be compared with the Decimal 7.
        Assert.Equal(7D, CDec(Browser.OrderValue(1, "Quantity", 1)))
    End Sub

    <Fact>
    Public Sub PopupReturnsChoice()
        Dim b = Browser.SignedIn("admin")
        ' The popup lists three customers, and clicking one hands back its code as both text and
        ' value.
        Assert.Equal(3, Regex.Matches(b.Open("EnterpriseASPAR/OrderProcessing/CustomerPopup.aspx"), ">C00\d<").Count)
        Assert.Contains("setFieldData(document, 'C003', 'C003')", b.PostLink("C003"))
        b.Open(Detail & "?OrderNumber=12")
        b.Post(MainPrefix & "ActionPanel1$__Edit", "Edit")
        ' Posting the popup control with a value sets the customer and fills in its name on the
        ' form.
        Assert.Contains("Alpha Corp", b.Post("__EVENTTARGET", MainPrefix & "fvOrder$popCustomer", MainPrefix & "fvOrder$popCustomer", "C001", MainPrefix & "fvOrder$popCustomer-value", "C001"))
    End Sub

    <Fact>
    Public Sub GroupHeaderOffersNewAndEdit()
        Dim b = Browser.SignedIn("admin")
        b.Open(Detail & "?OrderNumber=2")
        Dim html = b.PostLink("Lines")
        ' The lines group header offers New line, and links of the group header lead back to the
        ' order's edit form.
        Assert.Contains(">New line<", html)
        Assert.Contains("txtCustomerID", b.PostLink("Edit order"))
        Assert.Contains("txtCustomerID", b.PostLink("Invoices"))
    End Sub

    <Fact>
    Public Sub LanguageListSwitchesToGerman()
        Dim b = Browser.SignedIn("admin")
        b.Open("Default.aspx")
        Dim html = b.Post("__EVENTTARGET", "ctl00$cmbLanguage", "ctl00$cmbLanguage", "de_DE")
        Assert.Contains("Auftr", html)
        Assert.Contains("Sitzung", html)
        Assert.Contains(">Suche anzeigen</a>", b.Open(List))
    End Sub

    <Fact>
    Public Sub MenusFollowRights()
        Assert.Contains("Customers", Browser.SignedIn("admin").Open("Menu.ashx?id=Setup"))
        ' The root menu lists submenus by their Menu.ashx address, and the Setup submenu lists
        ' Customers for the admin.
        Assert.Contains("subUrl: '/erp/Menu.ashx?id=Setup'", Browser.SignedIn("admin").Open("Menu.ashx"))
        Dim clerk = Browser.SignedIn("clerk")
        ' The clerk's Order Processing menu holds the orders list. The clerk's root menu has no
        ' Setup, and the home page has no customer popup.
        Assert.Contains("url: '/erp/EnterpriseASPAR/OrderProcessing/OrderHeaderList.aspx?PageTitle=Orders'", clerk.Open("Menu.ashx?id=Order_Processing"))
        Assert.DoesNotContain("Setup", clerk.Open("Menu.ashx"))
        Assert.DoesNotContain("CustomerPopup", clerk.Open("Default.aspx"))
    End Sub

    <Fact>
    Public Sub MenusAreTheSignedInUsers()
        Dim b As New Browser()
        b.Open("Default.aspx")
        ' This browser already visited Default.aspx signed out. Its menus must still be built for
        ' admin and later for clerk, not kept from an earlier visit.
        Browser.SignedIn("admin", Nothing, b)
        Assert.Contains("CustomerPopup", b.Open("Default.aspx"))
        Assert.Contains("Orders", b.Open("Menu.ashx?id=Order_Processing"))
        b.Open("Default.aspx")
        b.Post("ctl00$btnLogOff.x", "1", "ctl00$btnLogOff.y", "1")
        Browser.SignedIn("clerk", Nothing, b)
        Assert.DoesNotContain("CustomerPopup", b.Open("Default.aspx"))
        Assert.DoesNotContain("Setup", b.Open("Menu.ashx"))
    End Sub

    <Fact>
    Public Sub EveryMenuItemOpensAPage()
        Dim b = Browser.SignedIn("admin")
        Dim links = Regex.Matches(b.Open("Default.aspx"), "href=""(EnterpriseASPAR/[^""]+)""")
        Assert.NotEmpty(links)
        For Each m As Match In links
            Assert.DoesNotContain("<title>Error", b.Open(m.Groups(1).Value))
        Next
    End Sub

    <Fact>
    Public Sub TitleOverrideKeepsPageTitle()
        Dim b = Browser.SignedIn("admin")
        Assert.Matches("lblPageHeader"">My Orders<", b.Open(List & "?PageTitle=My%20Orders"))
        ' The title given by PageTitle stays after a paging postback.
        Assert.Matches("lblPageHeader"">My Orders<", b.Post("__EVENTTARGET", MainPrefix & "gvOrders", "__EVENTARGUMENT", "Page$2"))
        ' The theme's master holds the header as the main master does.
        b.Open("Default.aspx?theme=Blue")
        Assert.Matches("lblPageHeader"">My Orders<", b.Open(List & "?PageTitle=My%20Orders"))
        Assert.Contains("blueTheme", b.Html)
    End Sub

    <Fact>
    Public Sub TabIsRestoredWhenFormOpensAgain()
        Dim b = Browser.SignedIn("admin")
        ' tabOrder is not on the page at first. After the Lines tab is chosen, opening the same
        ' address again gives a page that carries it.
        b.Open(Detail & "?OrderNumber=9")
        Dim url = b.Url.ToString()
        Assert.DoesNotContain("tabOrder", b.Html)
        b.PostLink("Lines")
        Assert.Contains("tabOrder", b.Open(url))
    End Sub

    <Fact>
    Public Sub ChartsShowTheListOrNothing()
        Dim b = Browser.SignedIn("admin")
        Dim images = Regex.Matches(b.Open(List), "src=""(/erp/charts/[^""]+\.jpeg)""")
        Assert.Equal(2, images.Count)
        ' The chart is fetched with a fresh request that has none of the browser's cookies and
        ' comes back as a JPEG image.
        Using resp = WebRequest.Create(New Uri(Browser.Root, images(0).Groups(1).Value)).GetResponse()
            Assert.Equal("image/jpeg", resp.ContentType)
        End Using
        ' A list without rows draws no chart.
        Dim html = b.Post("__EVENTTARGET", MainPrefix & "spOrders", "__EVENTARGUMENT", "CustomerID;QEquals;C777")
        ' A filter that matches no row leaves the list empty, and then no chart images are drawn.
        Assert.Contains("[CustomerID] = &#39;C777&#39;", html)
        Assert.DoesNotContain("/erp/charts/", html)
    End Sub
End Class
