Imports System.Web.UI.WebControls

''' <summary>The site's master: the menu is cropped to the employee's rights and the language list shows the current language.</summary>
Public Class MainMaster
    Inherits EnterpriseASPClient.Core.MasterPageBase

    Protected MenuSource As XmlDataSource
    Protected cmbLanguage As DropDownList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        HideDisabledForms(MenuSource)
    End Sub

    ' Set at PreRender: set at Load, Mono raises SelectedIndexChanged (and the language switch) at once.
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        cmbLanguage.SelectedValue = EnterpriseASPClient.Core.PageBase.Language.ToString()
    End Sub
End Class
