Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls
Imports EnterpriseASPClient.Core

''' <summary>The order: a customer chosen in the popup goes into the customer box, the one field that
''' writes CustomerID, so a typed and a chosen customer are saved alike; the lines are searched in memory.</summary>
Public Class OrderHeaderDetailPage
    Inherits PageBase

    Protected spLines As SearchPanel

    Protected Sub popCustomer_Change(ByVal sender As Object, ByVal e As EventArgs)
        Dim popup As PopupControl = DirectCast(sender, PopupControl)
        DirectCast(popup.NamingContainer.FindControl("txtCustomerID"), TextBox).Text = popup.Value
    End Sub

    ''' <summary>SearchPanel disables at its load a panel that doesn't search the form's main list.</summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        spLines.Enabled = True
    End Sub
End Class
