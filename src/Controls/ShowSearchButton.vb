' Renders a hyperlink that shows or hides a search panel and labels itself to match. On load it
' finds the panel, registers a page-wide doShowSearch script and points NavigateUrl at it, so the
' toggle normally happens in the browser by switching the panel's visibility and display styles
' and rewriting the link text. Button_Click offers a server-side toggle of Visible instead, and
' SetText() keeps the text in line with the panel's server visibility. The panel found is cached
' in m_SearchPanel and shared by every path.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Core

Namespace Controls

    <DefaultProperty("Text")> _
    <ToolboxData("<{0}:ShowSearchButton runat=server></{0}:ShowSearchButton>")> _
    Public Class ShowSearchButton
        Inherits System.Web.UI.WebControls.HyperLink

        Const ShowSearchText As String = "Show Search"
        Const HideSearchText As String = "Hide Search"

        ''' <summary>
        ''' Filled in Load and embedded in the client script only; the server-side labels are
        ''' translated separately through SetText(txt).
        ''' </summary>
        Dim m_TranslatedShowSearchText As String
        Dim m_TranslatedHideSearchText As String
        Private m_SearchPanelID As String
        ''' <summary>
        ''' Set by FindSearchPanel; once it holds a panel it is never looked up again, so a later
        ''' SearchPanelID change keeps the first panel.
        ''' </summary>
        Private m_SearchPanel As SearchPanel = Nothing

        Public Sub SetText(ByVal txt As String)
            ' On a PageBase page, or a page derived from it, txt is translated. Other pages show
            ' txt as passed.
            If TypeOf Me.Page Is EnterpriseASPClient.Core.PageBase Then
                Me.Text = CType(Me.Page, PageBase).Translator.Translate(txt, DesignMode)
            Else
                Me.Text = txt
            End If
        End Sub


        <IDReferenceProperty(GetType(SearchPanel))> _
       <Browsable(True)> _
        <Themeable(False)> _
        <TypeConverter(GetType(SearchPanelConverter))> _
        Public Property SearchPanelID() As String
            Get
                Return m_SearchPanelID
            End Get

            Set(ByVal Value As String)
                m_SearchPanelID = Value
                ' Looking up and labeling here gives the link a Show or Hide text as soon as the
                ' ID is set, provided the panel can already be found.
                FindSearchPanel()
                SetText()
            End Set
        End Property

        Private Function FindSearchPanel() As SearchPanel
            If m_SearchPanel Is Nothing Then
                ' A failed lookup leaves the field Nothing, so the next call tries again.
                m_SearchPanel = ControlFinder.FindSearchPanel(Me, m_SearchPanelID)
            End If
            Return m_SearchPanel
        End Function

        Protected Sub Button_Click(ByVal sender As Object, _
                ByVal e As System.EventArgs)
            FindSearchPanel()
            If Not m_SearchPanel Is Nothing Then
                ' Enabled is forced True whichever way Visible flips.
                m_SearchPanel.Visible = Not m_SearchPanel.Visible
                m_SearchPanel.Enabled = True
            End If
            SetText()
        End Sub

        ''' <summary>
        ''' With no panel found the text is left unchanged; otherwise a visible panel gives the Hide
        ''' label and a hidden one the Show label, each passed through SetText(txt) for translation.
        ''' </summary>
        Public Sub SetText()

            If Not m_SearchPanel Is Nothing Then
                If m_SearchPanel.Visible Then
                    SetText(HideSearchText)
                Else
                    SetText(ShowSearchText)
                End If
            End If
        End Sub

        Private Sub ShowSearchButton_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            FindSearchPanel()
            ' Unlike SetText(txt), this casts Page to PageBase directly, so Load expects the
            ' control to sit on a PageBase page.
            m_TranslatedShowSearchText = CType(Me.Page, PageBase).Translator.Translate(ShowSearchText, Me.DesignMode)
            m_TranslatedHideSearchText = CType(Me.Page, PageBase).Translator.Translate(HideSearchText, Me.DesignMode)

            If Not m_SearchPanel Is Nothing Then
                ' The script hides the panel only when its style.visibility is exactly 'visible';
                ' a panel whose inline visibility is unset is shown by the first click. The labels
                ' go through JsHelper.ToJs before being placed in the script text.
                Dim searchPanelScriptString As String = "function doShowSearch(searchPanelId,showSearchButtonId){" & _
                                "var el = document.getElementById(searchPanelId);" & _
                                "var el1 = document.getElementById(showSearchButtonId);" & _
                                "if(el != null){" & _
                                "if(el.style.visibility == 'visible'){" & _
                                "el.style.visibility = 'hidden';" & _
                                "el.style.display = 'none';" & _
                                "el1.innerText = " & _
                                            JsHelper.ToJs(m_TranslatedShowSearchText) & _
                                ";}" & _
                                "else{" & _
                                "el.style.visibility = 'visible';" & _
                                "el.style.display = 'block';" & _
                                "el1.innerText = " & _
                                JsHelper.ToJs(m_TranslatedHideSearchText) & _
                                ";}}}"

                ' The key and page type are fixed, so the block is registered once per page even
                ' with several buttons; the function takes both IDs as arguments so one copy
                ' serves them all.
                Me.Page.ClientScript.RegisterClientScriptBlock( _
                        Me.Page.GetType(), "ShowSearchString", _
                        "<script>" & vbCrLf & "<!--" & vbCrLf & _
                         searchPanelScriptString & _
                        vbCrLf & "// -->" & vbCrLf & _
                        "</script>")

                Dim searchPanelID As String = m_SearchPanel.ClientID
                ' ClientID values are used because the script finds elements by their rendered id,
                ' e.g. doShowSearch('ctl00_Panel1', 'ctl00_Btn1').
                Me.NavigateUrl = "javascript:doShowSearch('" & _
                                    searchPanelID & "', '" & Me.ClientID & "');"
            End If
            ' Runs even without a panel, so the link starts labeled Show; this replaces any Hide
            ' text the SearchPanelID setter chose.
            SetText(ShowSearchText)
        End Sub

    End Class

End Namespace
