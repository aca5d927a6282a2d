Imports EnterpriseASPClient.Core

''' <summary>The order line: the WarehouseSelector reads the data source's row while the posted data is
''' loaded, before any form asks the data source for a view, so the page opens its state at InitComplete.</summary>
Public Class OrderDetailDetailPage
    Inherits PageBase

    Protected dsLine As DBDataSource

    Protected Overrides Sub OnInitComplete(ByVal e As EventArgs)
        MyBase.OnInitComplete(e)
        dsLine.State.ToString()
    End Sub
End Class
