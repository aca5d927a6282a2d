''' <summary>Root: the form tree and the way in; ?theme=Name chooses the session's theme (empty for none).</summary>
Public Class DefaultPage
    Inherits EnterpriseASPClient.Core.PageBase

    Protected Overrides Sub OnPreInit(ByVal e As EventArgs)
        If Request.QueryString("theme") IsNot Nothing Then
            Session("Theme") = If(Request.QueryString("theme") = "", Nothing, Request.QueryString("theme"))
        End If
        MyBase.OnPreInit(e)
    End Sub

    ''' <summary>Root opens signed out too, showing "Not logged in".</summary>
    Protected Overrides Function NeedsSession() As Boolean
        Return False
    End Function
End Class
