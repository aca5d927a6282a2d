Imports System.Web
Imports System.Web.SessionState
Imports EnterpriseASPClient.Core

''' <summary>The menus as JSON: ?id= picks a branch (its children), ?reports=1 the reports menu.</summary>
Public Class MenuHandler
    Implements IHttpHandler, IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Only reports=1 selects the reports menu; any other value, or none, gives the main menu.
        Dim kind As MenuKind = If(context.Request("reports") = "1", MenuKind.Reports, MenuKind.Main)
        Dim menu As MenuNode = MenuKeeper.GetMenu(kind)
        If Not String.IsNullOrEmpty(context.Request("id")) Then
            ' The branch found by id replaces the whole menu, so only that node's subtree is
            ' written.
            menu = menu.LocateChildById(context.Request("id"))
        End If
        context.Response.ContentType = "application/json"
        ' A lookup that yields Nothing is answered with an empty JSON array.
        context.Response.Write(If(menu Is Nothing, "[]", menu.ToJSON(New MenuMapper(kind))))
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' The handler keeps no fields, so one instance can serve many requests.
            Return True
        End Get
    End Property
End Class
