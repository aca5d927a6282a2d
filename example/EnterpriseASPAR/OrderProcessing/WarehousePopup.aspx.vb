Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls

''' <summary>The WarehouseSelector's popup: choosing a bin returns "warehouse TAB bin" as the value.</summary>
Public Class WarehousePopupPage
    Inherits EnterpriseASPClient.Core.PageBase

    Protected gvBins As GridView

    Protected Sub Choose(ByVal sender As Object, ByVal e As EventArgs)
        Dim key As DataKey = gvBins.SelectedDataKey
        PopupControl.ReturnValue(key("WarehouseID") & "/" & key("WarehouseBinID"), key("WarehouseID") & vbTab & key("WarehouseBinID"))
    End Sub
End Class
