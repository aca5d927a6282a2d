Imports System.Web
Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub SessionWorks()
        Web.NewSession("alice")
        Web.NewSession("bob")
        HttpContext.Current.Session("x") = 5
        Assert.Equal(5, HttpContext.Current.Session("x"))
        Assert.Equal("Host=127.0.0.1;Database=erp_test;Username=erp;Password=erp", System.Configuration.ConfigurationManager.AppSettings("EnterpriseDB"))
    End Sub
End Class
