' Provides the base master page that translates control text, switches the UI language, trims the
' menu XML to what the user may open, and signs the user off. RegisterTranslation either
' translates text immediately or records it per control ID in a session dictionary. Translate
' applies those recorded entries at PreRender, and SetLanguage applies them again when the
' language changes. HideDisabledForms builds the pruned menu XML once per session and serves the
' cached string on later requests.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Core
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web
Imports System.Web.Security
Imports Microsoft.VisualBasic
Imports EnterpriseCommon.Diagnostics


Namespace Core

Public Class MasterPageBase
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' The dictionary lives in session, so entries persist across requests and are shared by every
    ''' page using this master; registering the same control ID again replaces the earlier entry.
    ''' </summary>
    Protected ReadOnly Property ControlsToTranslate() As Dictionary(Of String, ControlInfo)
        Get
            If SessionWrapper.Item("MasterTranslationControls") Is Nothing Then
                SessionWrapper.Item("MasterTranslationControls") = New Dictionary(Of String, ControlInfo)
            End If
            Return CType(SessionWrapper.Item("MasterTranslationControls"), Dictionary(Of String, ControlInfo))
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState and created only when ViewState holds none, so every access in a request
    ''' uses the same instance.
    ''' </summary>
    Public ReadOnly Property Translator() As PageTranslator
        Get
            If ViewState("MasterPageTranslator") Is Nothing Then
                ViewState("MasterPageTranslator") = New PageTranslator()
            End If
            Return CType(ViewState("MasterPageTranslator"), PageTranslator)
        End Get
    End Property

    ''' <summary>
    ''' With no control ID the text is translated now and returned; otherwise the untranslated text
    ''' is returned and recorded so Translate can later apply it to that control's property.
    ''' </summary>
    Public Function RegisterTranslation(ByVal ControlType As Type, ByVal ControlID As String, ByVal TextToTranslate As String, ByVal PropertyName As String) As String
        If ControlID Is Nothing OrElse ControlID = "" Then
            ' The language is set before each immediate translation so that a language change
            ' earlier in the request is honoured.
            Translator.Language = PageBase.Language
            Return Translator.Translate(TextToTranslate, DesignMode) 'in design mode translate will just return input
        Else
            ControlsToTranslate(ControlID) = New ControlInfo(ControlType, PropertyName, TextToTranslate)
            Return TextToTranslate
        End If
    End Function

    ''' <summary>
    ''' PreRender runs after postback event handlers, so registrations made during events are
    ''' included.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Translate()
    End Sub

    Public Sub Translate()
        Translator.Translate(Me, ControlsToTranslate)
    End Sub

    ''' <summary>
    ''' SelectedValue must name a SupportedLanguage member, because Enum.Parse throws on any other
    ''' value; senders that are not DropDownList controls are ignored.
    ''' </summary>
    Public Sub cmbLanguage_Change(ByVal sender As Object, ByVal e As System.EventArgs)
        If (TypeOf sender Is DropDownList) Then
            Dim cBox As DropDownList = CType(sender, DropDownList)
            SetLanguage(CType([Enum].Parse(GetType(SupportedLanguage), cBox.SelectedValue), SupportedLanguage))
        End If
    End Sub

    Private Sub SetLanguage(ByVal Lang As SupportedLanguage)
        ' During a callback nothing changes, not even the stored language.
        If Page.IsCallback Then Return
        PageBase.Language = Lang

        'if TreeViewMenu exists rebind it
        Dim CurrentControl As Control = FindControl("TreeViewMenu")
        If CurrentControl IsNot Nothing AndAlso TypeOf CurrentControl Is TreeView Then
            CType(CurrentControl, TreeView).DataBind()
        End If

        ' Single-argument Response.Redirect ends the current response, so the page reloads in the
        ' new language. It reloads at the data source's state URL when the page has one, and
        ' otherwise at its own app-relative path.
        Translate()
        If TypeOf Page Is PageBase Then
            Dim mlbase As PageBase = CType(Page, PageBase)

            Dim ds As DBDataSource = mlbase.GetDataSource(Nothing, Nothing)
            If ds IsNot Nothing Then
                Page.Response.Redirect(ds.State.Url)
            Else
                Response.Redirect(Page.AppRelativeVirtualPath)
            End If
        Else
            Response.Redirect(Page.AppRelativeVirtualPath)
        End If
    End Sub

    Public ReadOnly Property SessionParams() As String
        Get
            ' For example, company 1, division 2, department 3 and employee 42 give "1/2/3/42".
            If Not SessionData.ActiveInstance.LoggedIn Then
                Return "Not logged in"
            End If
            Return String.Format("{0}/{1}/{2}/{3}", _
                SessionData.ActiveInstance.SessionFilters("CompanyID"), _
                SessionData.ActiveInstance.SessionFilters("DivisionID"), _
                SessionData.ActiveInstance.SessionFilters("DepartmentID"), _
                SessionData.ActiveInstance.EmployeeID)
        End Get
    End Property

    ''' <summary>
    ''' Does a depth-first walk that collects each "Node" element whose ObjectName attribute
    ''' DB.IsAccessible rejects. It stops descending at a collected element, because its children go
    ''' with it. Removal is left to the caller so that ChildNodes is not modified while being
    ''' enumerated.
    ''' </summary>
    Private Sub ScanNode(ByVal node As System.Xml.XmlNode, ByVal toDelete As List(Of System.Xml.XmlElement))
        If TypeOf node Is System.Xml.XmlElement Then
            Dim xel As System.Xml.XmlElement = CType(node, System.Xml.XmlElement)
            If xel.Name = "Node" AndAlso xel.HasAttribute("ObjectName") AndAlso Not DB.IsAccessible(xel.GetAttribute("ObjectName")) Then
                toDelete.Add(xel)
                Return
            End If
        End If
        For Each child As System.Xml.XmlNode In node.ChildNodes
            ScanNode(child, toDelete)
        Next
    End Sub

    ''' <summary>
    ''' Once the pruned menu string is in session, it replaces the data file for the rest of the
    ''' session, so access changes are not reflected until Session("MenuTree") is cleared.
    ''' </summary>
    Protected Sub HideDisabledForms(ByVal aDataSource As XmlDataSource)
        If Me.Session("MenuTree") IsNot Nothing Then
            aDataSource.DataFile = ""
            aDataSource.Data = CType(Me.Session("MenuTree"), String)
        Else
            Dim toDelete As New List(Of System.Xml.XmlElement)
            Dim xDoc As System.Xml.XmlDocument = aDataSource.GetXmlDocument()
            ScanNode(xDoc, toDelete)
            For Each xel As System.Xml.XmlElement In toDelete
                xel.ParentNode.RemoveChild(xel)
            Next
            ' After the access pass, drops childless Node elements that have no NavigateUrl or an
            ' empty one, such as a group emptied by the pass above.
            For Each node As System.Xml.XmlNode In xDoc.SelectNodes("//Node[not(Node) and (not(@NavigateUrl) or @NavigateUrl = '')]")
                If Not node.ParentNode Is Nothing Then
                    node.ParentNode.RemoveChild(node)
                End If
            Next
            'save scanned menutree to session
            Dim stringWriter As New System.IO.StringWriter
            ' Serializes the pruned document so that later requests take the cached branch above.
            aDataSource.GetXmlDocument().Save(stringWriter)
            Me.Session("MenuTree") = stringWriter.ToString()
            stringWriter.Close()
        End If
    End Sub

    Protected Sub TreeViewMenu_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs)
        ' Each node's text is translated as the node is populated on demand.
        e.Node.Text = Translator.Translate(e.Node.Text)
    End Sub

    Protected Sub LogOff_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        ' Clears the forms authentication ticket, then sends the user to the configured login page
        ' with no extra query string.
        FormsAuthentication.SignOut()
        FormsAuthentication.RedirectToLoginPage("")
    End Sub

End Class
End Namespace
