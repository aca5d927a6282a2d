Imports System.Web.UI.WebControls

''' <summary>The site's master: the menu is cropped to the employee's rights and the language list shows the current language.</summary>
Public Class MainMaster
    Inherits EnterpriseASPClient.Core.MasterPageBase

    Protected MenuSource As XmlDataSource
    Protected cmbLanguage As DropDownList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        HideDisabledForms(MenuSource)
        ' The list's own change event is not wired: under Mono it also fires on plain requests.
        Dim chosen As String = Request.Form(cmbLanguage.UniqueID)
        If IsPostBack AndAlso chosen IsNot Nothing AndAlso chosen <> EnterpriseASPClient.Core.PageBase.Language.ToString() Then
            cmbLanguage.SelectedValue = chosen
            cmbLanguage_Change(cmbLanguage, e)
        End If
    End Sub

    ''' <summary>Under Mono ExpandDepth applies on the first request only: a postback expands the bound
    ''' tree itself, so its nodes populate (and are translated) again.</summary>
    Protected Sub TreeViewMenu_DataBound(ByVal sender As Object, ByVal e As EventArgs)
        If IsPostBack Then DirectCast(sender, TreeView).ExpandAll()
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        cmbLanguage.SelectedValue = EnterpriseASPClient.Core.PageBase.Language.ToString()
    End Sub
End Class
