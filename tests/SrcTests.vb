Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls
Imports EnterpriseASPClient.Core
Imports Npgsql
Imports Xunit

''' <summary>Jobs of src/ that run without the ASP.NET host: charts, menus, script literals, grid guards, action buttons.</summary>
Public Class SrcTests

    Private Shared Function Render(ByVal ctl As Control) As String
        Dim sw As New StringWriter()
        ctl.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub ChartsWriteJpegOfAskedHeightWithLegendBesideChart()
        Dim t As New DataTable()
        t.Columns.Add("Name", GetType(String))
        t.Columns.Add("Amount", GetType(Decimal))
        t.Rows.Add("North", 120.4D)
        t.Rows.Add("South", DBNull.Value)
        t.Rows.Add("West", 75D)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "charts-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        Dim charts As New List(Of ControlBase)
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
            Assert.Contains("<img src=""/charts/" & chart.ImageFileName & """>", html)
            Using img As Drawing.Image = Drawing.Image.FromFile(dir & chart.ImageFileName)
                Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
                Assert.Equal(160, img.Height)
                Assert.True(img.Width > 245, chart.GetType().Name & " " & img.Width)
            End Using
        Next
        Assert.Equal(5, Directory.GetFiles(dir, "*.jpeg").Length)
        ' Without a data source nothing is drawn or written.
        Assert.Equal("", Render(New PieChart With {.PhysicalPath = dir}))
        Directory.Delete(dir, True)
    End Sub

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
        Assert.Equal("Sales_Orders", menu.Nodes(0).Id)
        Assert.Equal("OrderHeader", menu.Nodes(0).Nodes(0).Id)
        Assert.Same(menu.Nodes(0).Nodes(0), menu.LocateChildById("OrderHeader"))
        menu.SetExpanded("Sales_Orders", True)
        Assert.Equal(
            "[ { name: 'SALES ORDERS', id: 'Sales_Orders', image: '/erp/i.gif', subUrl: '/erp/Menu.ashx?id=Sales_Orders', expanded: true }, " &
            "{ name: 'HELP', image: '', url: '/erp/h.aspx', target: '' } ]", menu.ToJSON(New Mapper()))
        Assert.Equal("[ { name: 'ORDER LIST', image: '', url: '/erp/o.aspx', target: 'main' } ]", menu.Nodes(0).ToJSON(New Mapper()))
        Assert.Equal("[]", menu.Nodes(1).ToJSON(New Mapper()))
    End Sub

    <Fact>
    Public Sub MenuExpandRulesKeepOneChildOpen()
        Dim menu As MenuNode = MenuNode.Load(MenuXml)
        menu.EnsureOneNodeExpanded()
        Assert.Equal({True, False, False}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        menu.Nodes(1).Expanded = True
        menu.Nodes(2).Expanded = True
        menu.EnsureOneNodeExpanded()
        Assert.Equal({True, False, False}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        menu.ExpandOneChild("Help")
        Assert.Equal({False, False, True}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        menu.ExpandOneChild("nothing such")
        Assert.Equal({False, False, False}, Array.ConvertAll(menu.Nodes, Function(n) n.Expanded))
        menu.SetExpanded("OrderHeader", True)
        Assert.True(menu.Nodes(0).Nodes(0).Expanded)
    End Sub

    <Fact>
    Public Sub JsHelperWritesLiteralsAndObjects()
        Assert.Equal("null", JsHelper.ToJs(Nothing))
        Assert.Equal("true", JsHelper.ToJs(True))
        Assert.Equal("1.5", JsHelper.ToJs(1.5D))
        Assert.Equal("'a\'b\\c\t\r\n\x07""'", JsHelper.ToJs("a'b\c" & vbTab & vbCrLf & ChrW(7) & """"))
        Assert.Equal("'x'", JsHelper.ToJs("x"c))
        ' An unsupported type is reported and becomes null.
        Assert.Equal("null", JsHelper.ToJs(New DateTime(2020, 1, 2)))
        Assert.Equal("{ id: 5, text: 'x' }", JsHelper.ToJsObject("id", 5, "skip", Nothing, "text", "x"))
        Assert.ThrowsAny(Of Exception)(Function() JsHelper.ToJsObject("id"))
        Dim call1 As New JsCallBuilder("show")
        call1.AddArgument(1)
        call1.AddArgument("it's")
        Assert.Equal("function() { show(1, 'it\'s'); }", call1.GetResultAsFunction())
        Assert.ThrowsAny(Of Exception)(Function() New JsCallBuilder().GetResult())
    End Sub

    <Fact>
    Public Sub TransactionScreenUrls()
        Assert.Equal("../../EnterpriseASPAR/OrderProcessing/InvoiceHeaderDetail.aspx", TransactionScreenHelper.GetTransactionScreenUrl("InvoiceHeader"))
        Assert.Equal("../../EnterpriseASPAP/Payments/PaymentsHeaderHistoryDetail.aspx", TransactionScreenHelper.GetTransactionScreenUrl("PaymentsHeaderHistory"))
        Assert.Equal("", TransactionScreenHelper.GetTransactionScreenUrl("Customers"))
    End Sub

    Private Shared Function CellButton(ByVal row As GridViewRow, ByVal cell As Integer) As ImageButton
        Return DirectCast(row.Cells(cell).Controls(0), ImageButton)
    End Function

    <Fact>
    Public Sub GridHelperGuardsBuiltRows()
        Web.NewSession(Nothing)
        Dim page As New PageBase()
        Dim grid As New GridView With {.AutoGenerateColumns = False, .DataKeyNames = {"OrderNumber", "LineNumber"}}
        grid.Columns.Add(New CommandField With {.ButtonType = ButtonType.Image, .ShowEditButton = True, .EditImageUrl = "e.gif"})
        grid.Columns.Add(New CommandField With {.ButtonType = ButtonType.Image, .ShowDeleteButton = True, .DeleteImageUrl = "d.gif"})
        Dim post As New ButtonField With {.CommandName = "action:Post", .CausesValidation = False}
        grid.Columns.Add(post)
        page.Controls.Add(grid)
        Dim t As New DataTable()
        t.Columns.Add("OrderNumber", GetType(String))
        t.Columns.Add("LineNumber", GetType(Integer))
        t.PrimaryKey = {t.Columns(0), t.Columns(1)}
        t.Rows.Add("A", 1)
        t.Rows.Add("A", 2)
        grid.DataSource = t.DefaultView
        grid.DataBind()

        GridHelper.AddDeleteConfirmation(page, grid.Rows(0))
        Assert.Equal("if(!confirm('Are you sure?')) return false;", CellButton(grid.Rows(0), 1).OnClientClick)
        GridHelper.DisableEdit(grid.Rows(1), "No edit here")
        Assert.Equal("alert('No edit here'); return false;", CellButton(grid.Rows(1), 0).OnClientClick)
        GridHelper.DisableDelete(grid.Rows(1))
        Assert.False(CellButton(grid.Rows(1), 1).Enabled)
        Assert.True(CellButton(grid.Rows(1), 0).Enabled)

        Assert.Same(t.Rows(1), GridHelper.GetDataRowView(grid, grid.Rows(1), t.DefaultView).Row)
        Assert.Null(GridHelper.GetDataRowView(grid, grid.HeaderRow, t.DefaultView))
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
        Assert.Contains("'chkMemo:' + document.getElementById('chkMemo').checked", box.Attributes("onchange"))
        Dim master As New MasterPageBase()
        Assert.Same(master.Translator, master.Translator)
    End Sub

    ''' <summary>Renders its buttons without the server form that the host's page markup has.</summary>
    Private Class FormlessPage
        Inherits PageBase
        Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
        End Sub
    End Class

    <Fact>
    Public Sub ActionPanelMakesOneTranslatedButtonPerAction()
        Dim act As String = "Post" & Guid.NewGuid().ToString("N")
        Web.NewSession(Nothing).Session("Language") = EnterpriseCommon.Core.SupportedLanguage.de_DE
        Using conn As NpgsqlConnection = EnterpriseClient.Core.DB.DataAccessor.OpenConnection(),
              cmd As New NpgsqlCommand("INSERT INTO ""Translations"" VALUES ('de_DE', @id, 'Buchen')", conn)
            cmd.Parameters.AddWithValue("id", act)
            cmd.ExecuteNonQuery()
        End Using
        Dim page As New FormlessPage With {.EnableEventValidation = False}
        Dim panel As New ActionPanel With {.ID = "ActionPanel1", .Actions = "__Edit; __Save;__Cancel;" & act}
        page.Controls.Add(panel)
        Assert.Equal(4, panel.Controls.Count)
        Assert.Equal("Buchen", DirectCast(panel.GetActionButton(act), Button).Text)
        Dim save As Button = Assert.IsType(Of Button)(panel.GetActionButton("__Save"))
        Assert.Equal(page.Translator.Translate("Save"), save.Text)
        Assert.Null(panel.GetActionButton("Post"))
        panel.HideButton("__Edit")
        Assert.False(panel.GetActionButton("__Edit").Visible)
        Assert.True(save.Visible)
        ' A button answered by a callback does not post the form as well.
        save.Attributes("onclick") = "javascript:cb()"
        Assert.Contains("javascript:cb(); return false;", Render(panel))
    End Sub
End Class
