Public Class DefaultPage
    Inherits System.Web.UI.Page
    Protected lblHello As System.Web.UI.WebControls.Label
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        lblHello.Text = "Hello from VB"
    End Sub
End Class
