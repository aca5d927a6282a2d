Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Security.Principal
Imports System.Web
Imports System.Web.SessionState
Imports Xunit

' The tests share HttpContext.Current, the configuration and the databases: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Test helper: an ASP.NET request context with a session, as the host gives the library.</summary>
Public Module Web
    Sub New()
        ' Outside a host, Mono's web configuration has no file: hand it the test assembly's appSettings.
        Dim own = ConfigurationManager.OpenExeConfiguration(GetType(Web).Assembly.Location).AppSettings.Settings
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        NewSession(Nothing)
        Dim settings As NameValueCollection = ConfigurationManager.AppSettings
        GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(settings, False)
        For Each k As String In own.AllKeys
            settings(k) = own(k).Value
        Next
    End Sub

    ''' <summary>Makes HttpContext.Current a new request of a new session; userName Nothing is signed out.</summary>
    Public Function NewSession(ByVal userName As String) As HttpContext
        Dim ctx As New HttpContext(New HttpRequest("Default.aspx", "http://127.0.0.1/Default.aspx", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString(), New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        If userName IsNot Nothing Then ctx.User = New GenericPrincipal(New GenericIdentity(userName, "Forms"), New String() {})
        HttpContext.Current = ctx
        Return ctx
    End Function
End Module
