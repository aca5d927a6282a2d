' Routes errors either to a per-request slot for later display or to a browser alert on the page
' given; both ShowModal overloads alert directly.
Imports System.Web.UI

Namespace Core

    Public Class ASPError

        Public Overloads Shared Sub ShowError(ByVal err As EnterpriseCommon.Core.ErrorBase, Optional ByVal aPage As System.Web.UI.Page = Nothing)
            ' Application-kind errors, or any error passed with no page, are tagged with the
            ' request path and query and stored in HttpContext.Items("Error") only while a session
            ' exists; other errors are shown as an alert on aPage.
            If err.Kind = EnterpriseCommon.Core.ErrorKind.Application Or aPage Is Nothing Then
                err.ErrorModule = System.Web.HttpContext.Current.Request.Url.PathAndQuery
                If Not System.Web.HttpContext.Current.Session Is Nothing Then
                    System.Web.HttpContext.Current.Items("Error") = err
                End If
            Else
                If Not aPage Is Nothing Then
                    OnLoadActions.Alert(aPage, err.Message)
                End If
            End If
        End Sub

        Public Overloads Shared Sub ShowModal(ByVal err As EnterpriseCommon.Core.ErrorBase, ByVal aPage As System.Web.UI.Page)
            OnLoadActions.Alert(aPage, err.Message)
        End Sub

        Public Overloads Shared Sub ShowModal(ByVal msg As String, ByVal aPage As System.Web.UI.Page)
            ' A plain message is first wrapped in a ClientError, and that object's Message is what
            ' the alert shows.
            OnLoadActions.Alert(aPage, New EnterpriseClient.Core.ClientError(msg).Message)
        End Sub

    End Class

End Namespace
