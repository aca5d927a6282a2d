''' <summary>Sign-in: the signed-in user starts on a clean session, without the menu or forms of an earlier visit.</summary>
Public Class LoginPage
    Inherits System.Web.UI.Page

    Protected Sub Login1_LoggedIn(ByVal sender As Object, ByVal e As EventArgs)
        Session.Clear()
    End Sub
End Class
