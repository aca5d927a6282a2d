Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls

''' <summary>The WarehouseSelector's popup: choosing a bin returns "warehouse TAB bin" as the value.</summary>
Public Class WarehousePopupPage
    Inherits EnterpriseASPClient.Core.PageBase

    Protected gvBins As GridView

    Protected Sub Choose(ByVal sender As Object, ByVal e As EventArgs)
        Dim bin As String = DirectCast(gvBins.SelectedRow.Cells(0).Controls(0), IButtonControl).Text
        Dim warehouse As String = gvBins.SelectedRow.Cells(1).Text
        PopupControl.ReturnValue(warehouse & "/" & bin, warehouse & vbTab & bin)
    End Sub
End Class
