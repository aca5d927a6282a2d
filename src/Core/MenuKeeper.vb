' Loads the main and reports menus from XML files under the application root, prunes each to items
' the user may open, and caches the tree in session per kind. GetMenu picks a session key and file
' by kind, and on a cache miss CreateMenu deserializes the file and crops it. MenuMapper supplies
' MenuNode with access checks, URL resolution, sub-menu URLs and translated text.
Imports System.IO
Imports System.Web
Imports EnterpriseCommon.Core

Namespace Core
Public Class MenuKeeper
    Private Const menuPath As String = "masterpages/MainMenu.xml"
    Private Const reportsMenuPath As String = "masterpages/ReportsNavigatePanel.xml"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only the main menu is cleared; a cached reports menu stays until the session ends.
    ''' </summary>
    Public Shared Sub Reset()
        HttpContext.Current.Session("MainMenuNode") = Nothing
    End Sub

    Private Shared Function CreateMenu(ByVal kind As MenuKind, ByVal xmlPath As String) As MenuNode
        Using reader As New StreamReader(Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, xmlPath))
            Dim raw As MenuNode = MenuNode.Load(reader)
            raw.Crop(New MenuMapper(kind))
            Return raw
        End Using
    End Function

    Public Shared Function GetMenu(ByVal kind As MenuKind) As MenuNode
        Dim sessionKey As String
        Dim xmlFile As String
        ' Any kind other than Main uses the reports key and file.
        If kind = MenuKind.Main Then
            sessionKey = "MainMenuNode"
            xmlFile = MenuKeeper.menuPath
        Else
            sessionKey = "ReportsMenuNode"
            xmlFile = MenuKeeper.reportsMenuPath
        End If

        ' The cached tree is the same instance on each request, so Expanded changes made to it
        ' carry over.
        Dim result As MenuNode = CType(HttpContext.Current.Session(sessionKey), MenuNode)
        If result Is Nothing Then
            result = CreateMenu(kind, xmlFile)
            HttpContext.Current.Session(sessionKey) = result
        End If
        Return result
    End Function
End Class

Public Class MenuMapper
    Implements IMenuMapper

    Private m_Translator As PageTranslator
    Private m_Kind As MenuKind

    Public Sub New(ByVal kind As MenuKind)
        m_Kind = kind
    End Sub

    ''' <summary>
    ''' The language is reread on every access, so one mapper follows language changes.
    ''' </summary>
    Private ReadOnly Property Translator() As PageTranslator
        Get
            If m_Translator Is Nothing Then
                m_Translator = New PageTranslator
            End If
            m_Translator.Language = PageBase.Language
            Return m_Translator
        End Get
    End Property

    Public Function GetRealUrl(ByVal url As String) As String Implements IMenuMapper.GetRealUrl
        If url.StartsWith("~/") Then
            ' With ApplicationPath "/app", "~/x.aspx" becomes "/app/x.aspx"; with "/", "/x.aspx".
            Return VirtualPathUtility.AppendTrailingSlash(HttpContext.Current.Request.ApplicationPath) & url.Substring(2)
        End If
        Return url
    End Function

    Public Function GetSubUrl(ByVal id As String) As String Implements IMenuMapper.GetSubUrl
        ' The id is URL-encoded; for example, id "a b" for the reports menu under "/app" gives
        ' "/app/Menu.ashx?id=a+b&reports=1".
        Dim result As String = "~/Menu.ashx?id=" & HttpUtility.UrlEncode(id)
        If m_Kind = MenuKind.Reports Then
            result &= "&reports=1"
        End If
        Return GetRealUrl(result)
    End Function

    Public Function ShouldEnable(ByVal objectName As String) As Boolean Implements IMenuMapper.ShouldEnable
        Try
            ' Any exception from the access check is logged and hides the item rather than failing
            ' the whole menu.
            Return EnterpriseClient.Core.DB.IsAccessible(objectName)
        Catch e As Exception
            EnterpriseCommon.Diagnostics.Diag.Dbg("problem handling objectName = {0}:" & vbCrLf & "{1}", objectName, e.Message)
            Return False
        End Try
    End Function

    Public Function TranslateText(ByVal text As String) As String Implements IMenuMapper.TranslateText
        Return Translator.Translate(text)
    End Function
End Class
End Namespace
