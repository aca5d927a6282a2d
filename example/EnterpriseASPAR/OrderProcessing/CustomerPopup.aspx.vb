Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Controls

''' <summary>The popup list of customers: choosing one returns its ID, as text and value, to the PopupControl that opened it.</summary>
Public Class CustomerPopupPage
    Inherits EnterpriseASPClient.Core.PageBase

    Protected gvCustomers As GridView

    Protected Sub Choose(ByVal sender As Object, ByVal e As EventArgs)
        Dim key As DataKey = gvCustomers.SelectedDataKey
        PopupControl.ReturnValue(CStr(key("CustomerID")), CStr(key("CustomerID")))
    End Sub
End Class
