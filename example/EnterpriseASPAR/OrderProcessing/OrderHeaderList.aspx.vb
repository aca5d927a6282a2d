Imports System.Drawing
Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls
Imports EnterpriseASPClient.Core

''' <summary>The order list: page commands go to the data source; the charts draw the listed totals in a few colours (?chart= picks the bar chart's type).</summary>
Public Class OrderHeaderListPage
    Inherits PageBase

    Protected dsOrders As DBDataSource
    Protected barTotals As BarChart
    Protected pieTotals As PieChart

    Protected Sub Command(ByVal sender As Object, ByVal e As CommandEventArgs)
        dsOrders.HandleCommand(sender, e)
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        If Request("chart") IsNot Nothing Then
            barTotals.ChartType = CType([Enum].Parse(GetType(ChartType), Request("chart")), ChartType)
        End If
        For Each chart As ControlBase In New ControlBase() {barTotals, pieTotals}
            chart.PhysicalPath = Server.MapPath("~/charts") & "/"
            chart.VirtualPath = ResolveUrl("~/charts/")
            chart.Colors = New Color() {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple}
            ' A chart needs at least one value (DBDynaImageControl.SetMaxMin).
            If dsOrders.DataView.Count > 0 Then chart.DataSource = dsOrders.DataView
        Next
    End Sub
End Class
