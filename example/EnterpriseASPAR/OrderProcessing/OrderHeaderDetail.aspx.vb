Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls
Imports EnterpriseASPClient.Core

''' <summary>The order: a customer chosen in the popup goes into the customer box, the one field that
''' writes CustomerID, so a typed and a chosen customer are saved alike.</summary>
Public Class OrderHeaderDetailPage
    Inherits PageBase

    Protected Sub popCustomer_Change(ByVal sender As Object, ByVal e As EventArgs)
        Dim popup As PopupControl = DirectCast(sender, PopupControl)
        DirectCast(popup.NamingContainer.FindControl("txtCustomerID"), TextBox).Text = popup.Value
    End Sub
End Class
