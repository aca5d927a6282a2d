Imports System.Web.UI
Imports System.Web

Namespace Core
Public Class OnLoadActions

    Private Sub New()
    End Sub

    Private Shared Sub AddScriptBlock(ByVal page As Page, ByVal scriptBlock As String)
        ' Counter keeps script keys unique, because a second registration with the same type and
        ' key is ignored. It is shared by all pages and requests.
        Static index As Integer = 0
        page.ClientScript.RegisterClientScriptBlock(GetType(String), "scriptBlockReg" & index.ToString(), String.Format("<script>{0}</script>", scriptBlock))
        index += 1
    End Sub

    Public Shared Sub Alert(ByVal page As Page, ByVal message As String)
        Dim jcb As New JsCallBuilder("addOnLoadAlert")
        ' The message is passed as a call argument built by JsCallBuilder.
        jcb.AddArgument(message)
        AddScriptBlock(page, jcb.GetResult())
    End Sub

    Public Shared Sub Redirect(ByVal page As Page, ByVal url As String)
        ' The URL is written as a JavaScript literal, so a quote or "</script>" in it stays text.
        AddScriptBlock(page, "window.open(" & JsHelper.ToJs(url) & ")")
    End Sub
End Class
End Namespace
