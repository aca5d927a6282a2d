Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls
Imports EnterpriseASPClient.Core
Imports Xunit

''' <summary>Jobs of src/ that run without the ASP.NET host: charts, menus, script literals, grid guards, action buttons, messages, designer lists.</summary>
Public Class SrcTests

    ''' <summary>
    ''' Renders a control's whole HTML into a string through an HtmlTextWriter over a StringWriter,
    ''' so the tests can assert on markup without a request pipeline.
    ''' </summary>
    Private Shared Function Render(ByVal ctl As Control) As String
        Dim sw As New StringWriter()
        ctl.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub ChartsWriteJpegOfAskedHeightWithLegendBesideChart()
        ' Three rows, one with a DBNull amount, so every chart must also cope with a missing
        ' value; Name gives the labels and Amount the values.
        Dim t As New DataTable()
        t.Columns.Add("Name", GetType(String))
        t.Columns.Add("Amount", GetType(Decimal))
        t.Rows.Add("North", 120.4D)
        t.Rows.Add("South", DBNull.Value)
        t.Rows.Add("West", 75D)
        ' A GUID-named folder keeps runs apart, and the trailing separator is needed because the
        ' test joins folder and ImageFileName by plain concatenation.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "charts-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        Dim charts As New List(Of ControlBase)
        ' The four BarChart instances differ only in ChartType, so one loop covers the plain,
        ' gradient, cylinder and gradient-cylinder drawing.
        For Each kind As ChartType In New ChartType() {ChartType.BarChart, ChartType.BarChartGradient, ChartType.CylinderChart, ChartType.CylinderChartGradient}
            charts.Add(New BarChart With {.ChartType = kind})
        Next
        charts.Add(New PieChart())
        For Each chart As ControlBase In charts
            chart.DataSource = t.DefaultView
            chart.DataTextField = "Name"
            chart.DataValueField = "Amount"
            chart.ImageWidth = 240
            chart.ImageHeight = 160
            chart.PhysicalPath = dir
            chart.VirtualPath = "/charts/"
            Dim html As String = Render(chart)
            ' The img tag must match exactly, with VirtualPath "/charts/" before ImageFileName and
            ' "> right after the quoted src.
            Assert.Contains("<img src=""/charts/" & chart.ImageFileName & """>", html)
            ' Using releases the file handle before the folder is deleted at the end.
            Using img As Drawing.Image = Drawing.Image.FromFile(dir & chart.ImageFileName)
                Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
                ' Height equals ImageHeight, 160, but width must exceed 245 although ImageWidth is
                ' 240, because the legend drawn beside the chart widens the picture; the message
                ' gives chart type and actual width.
                Assert.Equal(160, img.Height)
                Assert.True(img.Width > 245, chart.GetType().Name & " " & img.Width)
            End Using
        Next
        ' Five charts and five .jpeg files means no two charts wrote to the same file name.
        Assert.Equal(5, Directory.GetFiles(dir, "*.jpeg").Length)
        ' A bar chart lower than 25 pixels still has a grid line to draw its values on.
        Dim low As New BarChart With {.DataSource = t.DefaultView, .DataTextField = "Name", .DataValueField = "Amount", .ImageHeight = 20, .PhysicalPath = dir}
        ' Running the render on a task with a 30-second limit makes a drawing loop that never ends
        ' at height 20 fail the test instead of hanging it.
        Assert.True(Threading.Tasks.Task.Run(Sub() Render(low)).Wait(30000), "a low chart is drawn")
        ' The designer's defaults are the paths of a new chart, so a path typed in is written to the markup.
        For Each name As String In {"PhysicalPath", "VirtualPath"}
            Assert.False(ComponentModel.TypeDescriptor.GetProperties(GetType(BarChart))(name).ShouldSerializeValue(New BarChart()), name)
        Next
        ' Without a data source nothing is drawn or written.
        Assert.Equal("", Render(New PieChart With {.PhysicalPath = dir}))
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Test mapper: turns "~/" into "/erp/", builds sub-menu URLs from an id, upper-cases text and
    ''' denies Secret and Payroll, so each mapping step is visible in the output.
    ''' </summary>
    Private Class Mapper
        Implements IMenuMapper
        Public Function GetRealUrl(ByVal url As String) As String Implements IMenuMapper.GetRealUrl
            Return url.Replace("~/", "/erp/")
        End Function
        Public Function GetSubUrl(ByVal id As String) As String Implements IMenuMapper.GetSubUrl
            Return "/erp/Menu.ashx?id=" & id
        End Function
        Public Function TranslateText(ByVal text As String) As String Implements IMenuMapper.TranslateText
            Return text.ToUpper()
        End Function
        Public Function ShouldEnable(ByVal objectName As String) As Boolean Implements IMenuMapper.ShouldEnable
            Return objectName <> "Secret" AndAlso objectName <> "Payroll"
        End Function
    End Class

    ''' <summary>
    ''' Three top nodes: Sales Orders with an allowed and a denied leaf, Payroll holding only a
    ''' denied leaf, and Help, a leaf without ObjectName.
    ''' </summary>
    Private Const MenuXml As String =
        "<Menu><Node Text=""Sales Orders"" ImageUrl=""~/i.gif"">" &
        "<Node Text=""Order list"" ObjectName=""OrderHeader"" NavigateUrl=""~/o.aspx"" Target=""main"" />" &
        "<Node Text=""Secret's"" ObjectName=""Secret"" NavigateUrl=""~/s.aspx"" /></Node>" &
        "<Node Text=""Payroll""><Node Text=""Pay"" ObjectName=""Payroll"" /></Node>" &
        "<Node Text=""Help"" NavigateUrl=""~/h.aspx"" /></Menu>"

    <Fact>
    Public Sub MenuLoadsCropsAndWritesJson()
        Dim menu As MenuNode = MenuNode.Load(MenuXml)
        menu.Crop(New Mapper())
        ' The denied leaf goes, the branch left empty goes, a leaf without ObjectName stays.
        Assert.Equal(2, menu.Nodes.Length)
        Assert.Single(menu.Nodes(0).Nodes)
        ' A node without ObjectName takes its text with spaces replaced by underscores as id,
        ' "Sales Orders" giving "Sales_Orders"; a leaf with ObjectName takes that name.
        Assert.Equal("Sales_Orders", menu.Nodes(0).Id)
        Assert.Equal("OrderHeader", menu.Nodes(0).Nodes(0).Id)
        ' The search reaches the grandchild and returns the very same instance.
        Assert.Same(menu.Nodes(0).Nodes(0), menu.LocateChildById("OrderHeader"))
        menu.SetExpanded("Sales_Orders", True)
        ' A branch writes name, id, image, subUrl from GetSubUrl and expanded; a leaf writes name,
        ' image, url and target. Help has no ImageUrl or Target, so both come out as empty quoted
        ' strings, and names pass through TranslateText.
        Assert.Equal(
            "[ { name: 'SALES ORDERS', id: 'Sales_Orders', image: '/erp/i.gif', subUrl: '/erp/Menu.ashx?id=Sales_Orders', expanded: true }, " &
            "{ name: 'HELP', image: '', url: '/erp/h.aspx', target: '' } ]", menu.ToJSON(New Mapper()))
        Assert.Equal("[ { name: 'ORDER LIST', image: '', url: '/erp/o.aspx', target: 'main' } ]", menu.Nodes(0).ToJSON(New Mapper()))
        ' A leaf has no children, so its list is the empty array.
        Assert.Equal("[]", menu.Nodes(1).ToJSON(New Mapper()))
        ' The site's own mapper resolves "~/" against the application path, here the site root.
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.Hosting.SimpleWorkerRequest("/", AppDomain.CurrentDomain.BaseDirectory, "Default.aspx", "", New StringWriter()))
        Assert.Equal("/o.aspx", New MenuMapper(MenuKind.Main).GetRealUrl("~/o.aspx"))
    End Sub

    <Fact>
    Public Sub MenuExpandRulesKeepOneChildOpen()
        Dim menu As MenuNode = MenuNode.Load(MenuXml)
        ' The menu is not cropped here, so there are three top nodes; with none open the first is
        ' opened, and with several open only the first stays open.
        menu.EnsureOneNodeExpanded()
        Assert.Equal({True, False, False}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        menu.Nodes(1).Expanded = True
        menu.Nodes(2).Expanded = True
        menu.EnsureOneNodeExpanded()
        Assert.Equal({True, False, False}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        ' ExpandOneChild opens the matching child and closes its siblings; an id no child has
        ' closes them all, with no fallback to one open node.
        menu.ExpandOneChild("Help")
        Assert.Equal({False, False, True}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        menu.ExpandOneChild("nothing such")
        Assert.Equal({False, False, False}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        ' SetExpanded finds a node at any depth, here the grandchild OrderHeader.
        menu.SetExpanded("OrderHeader", True)
        Assert.True(menu.Nodes(0).Nodes(0).Expanded)
    End Sub

    <Fact>
    Public Sub JsHelperWritesLiteralsAndObjects()
        Assert.Equal("null", JsHelper.ToJs(Nothing))
        Assert.Equal("true", JsHelper.ToJs(True))
        Assert.Equal("1.5", JsHelper.ToJs(1.5D))
        ' The apostrophe becomes \', the backslash \\, tab, CR and LF their letter escapes and
        ' character 7 the hex escape \x07, while the double quote stays as is inside single
        ' quotes.
        Assert.Equal("'a\'b\\c\t\r\n\x07""'", JsHelper.ToJs("a'b\c" & vbTab & vbCrLf & ChrW(7) & """"))
        Assert.Equal("'x'", JsHelper.ToJs("x"c))
        ' Text stays text, even when it reads as a number; "<" cannot close the script block.
        Assert.Equal("'1,234'", JsHelper.ToJs("1,234"))
        ' Writing "<" as \x3c means text such as "</script>" in a literal cannot end the
        ' surrounding script element.
        Assert.Equal("'1 \x3c 2'", JsHelper.ToJs("1 < 2"))
        ' An unsupported type is reported and becomes null.
        Assert.Equal("null", JsHelper.ToJs(New DateTime(2020, 1, 2)))
        ' Arguments are name/value pairs; a pair whose value is Nothing is left out, and an odd
        ' count such as a lone "id" throws.
        Assert.Equal("{ id: 5, text: 'x' }", JsHelper.ToJsObject("id", 5, "skip", Nothing, "text", "x"))
        Assert.ThrowsAny(Of Exception)(Function() JsHelper.ToJsObject("id"))
        ' Arguments become literals in the order added, so "it's" is escaped as by ToJs; a builder
        ' without a function name throws on GetResult.
        Dim call1 As New JsCallBuilder("show")
        call1.AddArgument(1)
        call1.AddArgument("it's")
        Assert.Equal("function() { show(1, 'it\'s'); }", call1.GetResultAsFunction())
        Assert.ThrowsAny(Of Exception)(Function() New JsCallBuilder().GetResult())
    End Sub

    <Fact>
    Public Sub TransactionScreenUrls()
        ' Object names map to a detail page two folders up; a name with no transaction screen,
        ' such as "Customers", maps to an empty string.
        Assert.Equal("../../EnterpriseASPAR/OrderProcessing/InvoiceHeaderDetail.aspx", TransactionScreenHelper.GetTransactionScreenUrl("InvoiceHeader"))
        Assert.Equal("../../EnterpriseASPAP/Payments/PaymentsHeaderHistoryDetail.aspx", TransactionScreenHelper.GetTransactionScreenUrl("PaymentsHeaderHistory"))
        Assert.Equal("", TransactionScreenHelper.GetTransactionScreenUrl("Customers"))
    End Sub

    Private Shared Function CellButton(ByVal row As GridViewRow, ByVal cell As Integer) As ImageButton
        ' Each image-button cell of this grid holds its button as the first control.
        Return DirectCast(row.Cells(cell).Controls(0), ImageButton)
    End Function

    <Fact>
    Public Sub GridHelperGuardsBuiltRows()
        Web.NewSession(Nothing)
        Dim page As New PageBase()
        ' Four fields: image edit, image delete, the post ButtonField with validation off, and one
        ' link field holding both edit and delete, so each guard is checked on both button kinds.
        Dim grid As New GridView With {.AutoGenerateColumns = False, .DataKeyNames = {"OrderNumber", "LineNumber"}}
        grid.Columns.Add(New CommandField With {.ButtonType = ButtonType.Image, .ShowEditButton = True, .EditImageUrl = "e.gif"})
        grid.Columns.Add(New CommandField With {.ButtonType = ButtonType.Image, .ShowDeleteButton = True, .DeleteImageUrl = "d.gif"})
        Dim post As New ButtonField With {.CommandName = "action:Post", .CausesValidation = False}
        grid.Columns.Add(post)
        grid.Columns.Add(New CommandField With {.ButtonType = ButtonType.Link, .ShowEditButton = True, .ShowDeleteButton = True})
        page.Controls.Add(grid)
        Dim t As New DataTable()
        t.Columns.Add("OrderNumber", GetType(String))
        t.Columns.Add("LineNumber", GetType(Integer))
        ' The two-column key matches DataKeyNames; both rows share order "A" and differ only in
        ' LineNumber.
        t.PrimaryKey = {t.Columns(0), t.Columns(1)}
        t.Rows.Add("A", 1)
        t.Rows.Add("A", 2)
        grid.DataSource = t.DefaultView
        grid.DataBind()

        GridHelper.AddDeleteConfirmation(page, grid.Rows(0))
        Assert.Equal("if(!confirm('Are you sure?')) return false;", CellButton(grid.Rows(0), 1).OnClientClick)
        ' DisableEdit leaves the button enabled but makes its click show the message and return
        ' false, so it never posts; DisableDelete disables the button instead.
        GridHelper.DisableEdit(grid.Rows(1), "No edit here")
        Assert.Equal("alert('No edit here'); return false;", CellButton(grid.Rows(1), 0).OnClientClick)
        GridHelper.DisableDelete(grid.Rows(1))
        Assert.False(CellButton(grid.Rows(1), 1).Enabled)
        Assert.True(CellButton(grid.Rows(1), 0).Enabled)
        ' Link buttons, edit and delete in one field: each guard takes its own button.
        Dim links = Function(row As GridViewRow) row.Cells(3).Controls.OfType(Of WebControl)().Where(Function(c) TypeOf c Is IButtonControl).ToArray()
        Assert.False(links(grid.Rows(1))(1).Enabled)
        Assert.True(links(grid.Rows(1))(0).Enabled)
        ' Link buttons carry the guard as an onclick attribute, with the same script as the image
        ' buttons' OnClientClick.
        Assert.Equal("if(!confirm('Are you sure?')) return false;", links(grid.Rows(0))(1).Attributes("onclick"))
        Assert.Equal("alert('No edit here'); return false;", links(grid.Rows(1))(0).Attributes("onclick"))

        ' The view row found for the second grid row wraps the same DataRow instance; the header
        ' row has no data item and gives Nothing.
        Assert.Same(t.Rows(1), GridHelper.GetDataRowView(grid, grid.Rows(1), t.DefaultView).Row)
        Assert.Null(GridHelper.GetDataRowView(grid, grid.HeaderRow, t.DefaultView))
        ' FixButtonFields turns CausesValidation on for the ButtonField created with it off.
        GridHelper.FixButtonFields(grid)
        Assert.True(post.CausesValidation)
    End Sub

    <Fact>
    Public Sub CheckBoxCallbackSendsCheckedStateAndMasterKeepsOneTranslator()
        Web.NewSession(Nothing)
        Dim page As New PageBase()
        Dim box As New CheckBox With {.ID = "chkMemo"}
        page.Controls.Add(box)
        page.Controls.Add(New Label With {.ID = "lblMemo"})
        Dim link As New CallbackLink With {.Source = "chkMemo", .Target = "lblMemo"}
        link.RegisterScript(page)
        ' RegisterScript puts an onchange handler on the box that sends its id and checked state.
        Assert.Contains("'chkMemo:' + document.getElementById('chkMemo').checked", box.Attributes("onchange"))
        ' A memorize link whose panel has no such button sets up nothing.
        page.Controls.Add(New ActionPanel With {.ID = "ActionPanel1", .Actions = "__Edit"})
        Dim memo As New MemorizeCallbackLink With {.Source = "ActionPanel1:Memorize", .Target = "chkMemo"}
        memo.RegisterScript(page)
        Assert.False(page.ClientScript.IsClientScriptBlockRegistered(GetType(String), "memorize_callback_handler"))
        ' A copy of the links keeps the column a list callback returns.
        Dim links As New CallbackLinkCollection()
        links.Add(New CallbackLink With {.Source = "cmbWarehouse", .DataViewTarget = "OrderDetail.Bins", .DataFieldTarget = "WarehouseID", .ValueMemberTarget = "WarehouseBinID"})
        Assert.Equal("WarehouseBinID", links.Clone()(0).ValueMemberTarget)
        Dim master As New MasterPageBase()
        ' Two reads yield the same instance, so the master page creates its translator once.
        Assert.Same(master.Translator, master.Translator)
    End Sub

    <Fact>
    Public Sub IdleSignalReachesTheBusinessObjectsOfItsOwnSessionOnly()
        Web.NewSession(Nothing)
        ' Each manager is created after its own NewSession; SignalIdleState runs while the second
        ' session is current, so only the second counts an Idle event.
        Dim first As New ASPIdleManager(), firstIdle As Integer
        AddHandler first.Idle, Sub() firstIdle += 1
        Web.NewSession(Nothing)
        Dim second As New ASPIdleManager(), secondIdle As Integer
        AddHandler second.Idle, Sub() secondIdle += 1
        ASPIdleManager.SignalIdleState()
        Assert.Equal({0, 1}, {firstIdle, secondIdle})
    End Sub

    ''' <summary>Renders its buttons without the server form that the host's page markup has.</summary>
    Private Class FormlessPage
        Inherits PageBase
        ''' <summary>
        ''' The empty override skips the server-form check so buttons render from a bare page.
        ''' </summary>
        Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
        End Sub
    End Class

    <Fact>
    Public Sub ActionPanelMakesOneTranslatedButtonPerAction()
        ' A unique action name cannot clash with translations inserted by earlier runs.
        Dim act As String = "Post" & Guid.NewGuid().ToString("N")
        Web.NewSession(Nothing).Session("Language") = EnterpriseCommon.Core.SupportedLanguage.de_DE
        EnterpriseClient.Core.DB.DataAccessor.Query("INSERT INTO ""Translations"" VALUES ('de_DE', @p0, 'Buchen')", New Object() {act})
        Dim page As New FormlessPage With {.EnableEventValidation = False}
        ' Names are split on semicolons and trimmed of spaces, so "__Edit; __Save" gives two
        ' entries and four buttons in all.
        Dim panel As New ActionPanel With {.ID = "ActionPanel1", .Actions = "__Edit; __Save;__Cancel;" & act}
        page.Controls.Add(panel)
        Assert.Equal(4, panel.Controls.Count)
        Assert.Equal("Buchen", DirectCast(panel.GetActionButton(act), Button).Text)
        Dim save As Button = Assert.IsType(Of Button)(panel.GetActionButton("__Save"))
        Assert.Equal(page.Translator.Translate("Save"), save.Text)
        ' Lookup is by exact name, so the prefix "Post" of the unique name finds nothing.
        Assert.Null(panel.GetActionButton("Post"))
        panel.HideButton("__Edit")
        Assert.False(panel.GetActionButton("__Edit").Visible)
        Assert.True(save.Visible)
        ' A button answered by a callback does not post the form as well.
        save.Attributes("onclick") = "javascript:cb()"
        ' A javascript: onclick gets "; return false;" appended on render, so the callback runs
        ' without submitting the form.
        Assert.Contains("javascript:cb(); return false;", Render(panel))
    End Sub

    <Fact>
    Public Sub MessagesBecomeScriptsRunOnLoadOrTheStoredError()
        Dim ctx As System.Web.HttpContext = Web.NewSession(Nothing)
        Dim page As New FormlessPage()
        page.Controls.Add(New HtmlControls.HtmlForm With {.ID = "form1"})
        OnLoadActions.Alert(page, "it's done")
        OnLoadActions.Redirect(page, "Report.aspx?id=7")
        OnLoadActions.Redirect(page, "Report.aspx?name=O'Brien")
        ASPError.ShowModal("Not allowed", page)
        ASPError.ShowError(New EnterpriseCommon.Core.ErrorBase(EnterpriseCommon.Core.ErrorKind.User, "Bad date"), page)
        Dim html As String = Render(page)
        Assert.Contains("<script>addOnLoadAlert('it\'s done');</script>", html)
        ' Redirect opens the URL with window.open, and the URL is escaped like any script string,
        ' as the O'Brien case shows.
        Assert.Contains("<script>window.open('Report.aspx?id=7')</script>", html)
        Assert.Contains("<script>window.open('Report.aspx?name=O\'Brien')</script>", html)
        Assert.Contains("<script>addOnLoadAlert('Not allowed');</script>", html)
        ' A user error shown with a page becomes an on-load alert, the same as ShowModal.
        Assert.Contains("<script>addOnLoadAlert('Bad date');</script>", html)
        ' Application errors, and errors without a page, are kept for the error page with where they happened.
        Dim appErr As New EnterpriseCommon.Core.ErrorBase(EnterpriseCommon.Core.ErrorKind.Application, "Disk full")
        ASPError.ShowError(appErr, New FormlessPage())
        Assert.Same(appErr, ctx.Items("Error"))
        ' The stored error records the current request path, "/Default.aspx" from the fake worker
        ' request, as its module.
        Assert.Equal("/Default.aspx", appErr.ErrorModule)
        Dim userErr As New EnterpriseCommon.Core.ErrorBase(EnterpriseCommon.Core.ErrorKind.User, "Late")
        ASPError.ShowError(userErr)
        Assert.Same(userErr, ctx.Items("Error"))
    End Sub

    <Fact>
    Public Sub DesignerListsControlIdsAndCallbackEntriesOfTheContainer()
        Web.NewSession(Nothing)
        Dim page As New PageBase()
        Dim callbacks As New ClientCallbackControl With {.ID = "ccc"}
        Dim name As New TextBox With {.ID = "txtName"}
        Dim city As New TextBox With {.ID = "txtCity"}
        ' Each control joins both a page and a design container: converters list IDs from the
        ' container, and the finder resolves them on the page.
        Dim controls As Control() = {name, New GridView With {.ID = "gvOrders"}, New SearchPanel With {.ID = "spOrders"},
                                     city, New GridView With {.ID = "gvLines"}, New Label(), callbacks}
        Dim container As New ComponentModel.Container()
        For Each c As Control In controls
            page.Controls.Add(c)
            container.Add(c)
        Next
        Dim context As New DesignContext With {.Owner = container}
        ' ControlConverter lists every control with an ID, sorted, so the Label without one is
        ' left out; the other two converters also filter by type, and a missing context gives
        ' Nothing.
        Assert.Equal({"ccc", "gvLines", "gvOrders", "spOrders", "txtCity", "txtName"}, New ControlConverter().GetStandardValues(context).Cast(Of String)())
        Assert.Equal({"gvLines", "gvOrders"}, New GridViewConverter().GetStandardValues(context).Cast(Of String)())
        Assert.Equal({"spOrders"}, New SearchPanelConverter().GetStandardValues(context).Cast(Of String)())
        Assert.Null(New ControlConverter().GetStandardValues(Nothing))
        ' The finder resolves the converters' IDs on the page and checks their type.
        Assert.Same(controls(4), ControlFinder.FindGridView(name, "gvLines"))
        Assert.Same(controls(2), New ControlFinder(city).FindSearchPanel("spOrders"))
        Assert.Null(ControlFinder.FindControl(New TextBox(), "gvLines"))
        Assert.Throws(Of InvalidCastException)(Function() ControlFinder.FindGridView(name, "txtCity"))
        ' A control's callback entry is the one read from markup, or a new one added once.
        callbacks.Callbacks.Add(New CallbackLink With {.Target = "txtCity", .Source = "txtName"})
        ' GetCallback returns the link whose Target is the control's ID, else adds one; the second
        ' call for txtName returns the added link, so the collection holds only two.
        Assert.Same(callbacks.Callbacks(0), callbacks.GetCallback(city))
        Dim added As CallbackLink = callbacks.GetCallback(name)
        Assert.Same(added, callbacks.GetCallback(name))
        Assert.Equal({"txtCity", "txtName"}, callbacks.Callbacks.Cast(Of CallbackLink)().Select(Function(l) l.Target))
        ' The editor of a <%$ Translation: Orders %> expression edits and evaluates its text as typed.
        Dim editor As New TranslationExpressionEditor()
        ' The sheet keeps the text with its spaces, and design-time evaluation returns the text
        ' unchanged rather than a translation.
        Dim sheet = DirectCast(editor.GetExpressionEditorSheet(" Orders ", context), TranslationExpressionEditorSheet)
        Assert.Equal(" Orders ", sheet.GetExpression())
        sheet.Text = "Order lines"
        Assert.Equal("Order lines", sheet.GetExpression())
        Assert.Equal(" Orders ", editor.EvaluateExpression(" Orders ", Nothing, GetType(String), context))
    End Sub

    ''' <summary>The property grid's context; the converters read only its design container.</summary>
    Private Class DesignContext
        Implements ComponentModel.ITypeDescriptorContext
        ''' <summary>
        ''' Only the container is read; Instance and PropertyDescriptor stay Nothing and GetService
        ''' returns Nothing.
        ''' </summary>
        Public Owner As ComponentModel.IContainer
        Public ReadOnly Property Container As ComponentModel.IContainer Implements ComponentModel.ITypeDescriptorContext.Container
            Get
                Return Owner
            End Get
        End Property
        Public ReadOnly Property Instance As Object Implements ComponentModel.ITypeDescriptorContext.Instance
        Public ReadOnly Property PropertyDescriptor As ComponentModel.PropertyDescriptor Implements ComponentModel.ITypeDescriptorContext.PropertyDescriptor
        Public Function OnComponentChanging() As Boolean Implements ComponentModel.ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Sub OnComponentChanged() Implements ComponentModel.ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class
End Class
