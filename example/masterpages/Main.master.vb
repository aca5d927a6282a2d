Imports System.Web.UI.WebControls

''' <summary>The site's master: the menu is cropped to the employee's rights and the language list shows the current language.</summary>
Public Class MainMaster
    Inherits EnterpriseASPClient.Core.MasterPageBase

    Protected MenuSource As XmlDataSource
    Protected cmbLanguage As DropDownList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        HideDisabledForms(MenuSource)
        If Not IsPostBack Then
            cmbLanguage.SelectedValue = EnterpriseASPClient.Core.PageBase.Language.ToString()
        End If
    End Sub
End Class
