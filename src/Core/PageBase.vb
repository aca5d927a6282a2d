' Base page whose life-cycle overrides drive the screens built on it. PreInit applies the session
' theme, Init ends the response for an expired session, Load wires views, and LoadComplete saves
' after an AutoPostBack, rebinds, enables views and restores the active MultiView tab.
' PreRenderComplete translates registered controls, registers callback scripts and sets the header
' title. A FormHelper over the first DBDataSource in the tree does the view work, and that data
' source's State carries the view index and page title between requests. Translation expressions
' in markup reach RegisterTranslation through TranslationExpressionBuilder, and client callbacks
' are routed to callback links.
Imports EnterpriseASPClient.Controls
Imports EnterpriseCommon.Core
Imports System.Web.UI
Imports EnterpriseCommon.Util
Imports System.Web.UI.WebControls
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseClient.Core
Imports System.Web
Imports System.ComponentModel
Imports System.Web.Compilation
Imports System.CodeDom
Imports System.Web.UI.Design

Namespace Core
    Public Class PageBase
        Inherits PostBackPageBase

        ''' <summary>
        ''' Created on the first use of Helper. OnInit is the first caller, so the helper wraps
        ''' whatever data source GetDataSource finds at that point.
        ''' </summary>
        Dim m_FormHelper As FormHelper = Nothing
        ''' <summary>
        ''' Data handed back by callback links through DataSourceViewSelectCallback. It is passed to
        ''' each later link in the same callback request.
        ''' </summary>
        Dim m_Data As System.Collections.IEnumerable
        Protected ReadOnly Property Helper() As FormHelper
            Get
                If m_FormHelper Is Nothing Then
                    m_FormHelper = New FormHelper(GetDataSource)
                End If
                Return m_FormHelper
            End Get
        End Property

        ''' <summary>
        ''' CheckSession drops the leading slash before appending this to the application path, so
        ''' the link never gets a double slash.
        ''' </summary>
        Private Const LoginUrl As String = "/Login.aspx"

        ''' <summary>
        ''' Empty unless the first data source holds a BusinessLogic table and its current row has
        ''' LockedBy set. In that case it gives the translated "Locked By" label, the locker and
        ''' LockTS separated by spaces, for example "Locked By &lt;user&gt; &lt;LockTS&gt;".
        ''' </summary>
        Public ReadOnly Property LockInfo() As String
            Get
                Dim ds As DBDataSource = GetDataSource()

                If ds.State.Key.TableType <> DBTableType.BusinessLogic Then
                    Return ""
                End If

                Dim view As Data.DataRowView = ds.State.RowView
                Dim row As Data.DataRow = view.Row
                Dim msg As String = ""

                If Not row Is Nothing Then
                    If Not IsDBNull(row("LockedBy")) Then
                        msg = String.Format("{0} {1} {2}", Translator.Translate("Locked By"), row("LockedBy").ToString, row("LockTS"))
                    End If
                End If
                Return msg
            End Get
        End Property

        ''' <summary>
        ''' Keyed by control ID and filled by RegisterTranslation while the control tree is built.
        ''' Translate applies all of it in one batch at PreRenderComplete. A second registration for
        ''' the same ID replaces the first.
        ''' </summary>
        Private m_ControlsToTranslate As New Dictionary(Of String, ControlInfo)


        Private Sub CheckSession()
            If Not NeedsSession() Then
                Return
            End If
            If Not SessionData.ActiveInstance.LoggedIn Then
                ' Response.End aborts the request, so no later page stage runs for an expired
                ' session. The link is built from the application path so it works from any
                ' folder, and from an application at the site root ("/").
                Response.Write(String.Format("<html><title>Session Expired</title><body>Session expired. Click <a href=""{0}"">here</a> to log in again.", VirtualPathUtility.AppendTrailingSlash(Request.ApplicationPath) & LoginUrl.Substring(1)))
                Response.End()
            End If
        End Sub

        ''' <summary>
        ''' Derived pages override this to return False and skip the login check in CheckSession.
        ''' </summary>
        Protected Overridable Function NeedsSession() As Boolean
            Return True
        End Function


        ''' <summary>
        ''' The session check runs before Helper is first touched, so an expired session ends the
        ''' response before the FormHelper is created or grid paging is set.
        ''' </summary>
        Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
            MyBase.OnInit(e)
            CheckSession()
            Helper.SetGridPageSize(Me)
        End Sub

        ''' <summary>
        ''' One-shot request to DataBind at the next LoadComplete even without an AutoPostBack.
        ''' OnLoadComplete resets it after binding.
        ''' </summary>
        Dim m_ForceRebind As Boolean = False
        Public Property ForceRebind() As Boolean
            Get
                Return m_ForceRebind
            End Get
            Set(ByVal Value As Boolean)
                m_ForceRebind = Value
            End Set
        End Property

        ''' <summary>
        ''' When False, OnLoadComplete skips both DataBind and EnsureChildControls and leaves
        ''' binding to the derived page.
        ''' </summary>
        Dim m_OrderRebind As Boolean = True
        Public Property Orderbind() As Boolean
            Get
                Return m_OrderRebind
            End Get
            Set(ByVal Value As Boolean)
                m_OrderRebind = Value
            End Set
        End Property

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)

            ' Views are wired here. EnableViews runs later in OnLoadComplete, after any save and
            ' rebind.
            Helper.WireViews(Me)
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
            MyBase.OnPreRender(e)
        End Sub

        Protected Overrides Sub OnPreRenderComplete(ByVal e As System.EventArgs)
            ' MyBase raises the PreRenderComplete event first, so the translation and script
            ' registration in Page_PreRenderComplete run before the header title is set.
            MyBase.OnPreRenderComplete(e)
            SetHeaderTitle()
        End Sub

        Protected Overrides Sub OnLoadComplete(ByVal e As System.EventArgs)
            MyBase.OnLoadComplete(e)
            ' With callbacks turned off, the callback scripts are registered already at this
            ' stage. Page_PreRenderComplete registers them again at the end of the cycle.
            If ConfigSettings.NoCallbacks Then
                SetScripts()
            End If

            Dim posted As Boolean

            ' True only for a postback raised by an AutoPostBack control. In that case
            ' CheckPostBack has already saved the edit with validation suppressed.
            posted = CheckPostBack()

            ' A StoredProcedureException from the idle signal is shown to the user as an alert and
            ' the page carries on. Other exceptions propagate.
            Try
                ASPIdleManager.SignalIdleState()
            Catch se As StoredProcedureException
                OnLoadActions.Alert(Me, New EnterpriseClient.Core.ClientError(se).Message)
            End Try

            If m_OrderRebind Then
                ' A postback from an ordinary submit button, for example, leaves posted False and
                ' takes the EnsureChildControls branch unless ForceRebind is set.
                If posted OrElse ForceRebind Then
                    Me.DataBind()
                    Me.ForceRebind = False
                Else
                    Me.EnsureChildControls()
                End If
            End If
            ' Runs on every request after the binding step, whether or not Orderbind is set.
            Helper.EnableViews(Me)
            RestoreActiveView()
        End Sub

        ''' <summary>
        ''' Active only when the TitleOverride setting is "true", ignoring case and surrounding
        ''' spaces. The default "false" skips it.
        ''' </summary>
        Private Sub SetHeaderTitle()
            Dim [overrides] As String = Config.GetSetting("TitleOverride", "false")
            Dim ctl As Control, toSet As Label

            If Not [overrides] Is Nothing Then
                If [overrides].Trim.ToLower = "true" Then
                    ctl = FindControl("ctl00$_header$lblPageHeader")
                    If Not ctl Is Nothing Then
                        toSet = DirectCast(ctl, Label)
                        If Not toSet Is Nothing Then
                            Dim ds As DBDataSource = GetDataSource()
                            If Not ds Is Nothing Then
                                ' The first request takes PageTitle from the request, URL-decodes
                                ' it and stores the plain text in the data source State. Later
                                ' requests with the same State reuse the stored value. For
                                ' example, "Open%20Orders" is stored as "Open Orders" and is
                                ' HTML-encoded only when written to the label.
                                If ds.State("PageTitle") Is Nothing Then
                                    Dim title As String = Request("PageTitle")
                                    If Not title Is Nothing And Not (title = "") Then

                                        Dim value As String = HttpUtility.UrlDecode(title)
                                        toSet.Text = HttpUtility.HtmlEncode(value)
                                        ds.State("PageTitle") = value

                                    End If
                                Else
                                    Dim savedTitle As String = CStr(ds.State("PageTitle"))
                                    toSet.Text = HttpUtility.HtmlEncode(savedTitle)
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Uses the first MultiView found depth-first. A postback records its ActiveViewIndex in
        ''' the data source State, and a fresh request sets the MultiView back to that index, so the
        ''' last tab shown is reopened. A failed assignment is only logged.
        ''' </summary>
        Private Sub RestoreActiveView()
            Dim ds As DBDataSource = GetDataSource()

            If ds Is Nothing Then
                Exit Sub
            End If

            Dim activeMultiView As MultiView = GetChildControl(Of MultiView)()

            If activeMultiView Is Nothing Then
                Exit Sub
            End If

            If IsPostBack = True Then ' if we got here thru posting, we save multiview index
                ds.State("ViewIndex") = activeMultiView.ActiveViewIndex
            Else ' if this is not a postback, we restore multiview index if any
                If ds.State("ViewIndex") IsNot Nothing Then

                    Try
                        activeMultiView.ActiveViewIndex = CType(ds.State("ViewIndex"), Integer) ' set active view from state
                    Catch
                        Dbg("failed to set multiView index")
                    End Try

                End If
            End If
        End Sub


        Private Function CheckPostBack() As Boolean
            Diag.Trace()
            ' postEventSourceID is the __EVENTTARGET field, which holds the unique ID of the
            ' control that raised the postback. Ordinary submit buttons leave it empty.
            Dim targetID As String = Me.Request.Params.Get(Me.postEventSourceID)
            Dim target As Control
            If StringHelper.Nihil(targetID) Then
                Dbg("event target not specified")
                Return False
            End If
            Dbg("got event target: {0}", targetID)
            target = FindControl(targetID)
            If target Is Nothing Then
                Dbg("unable to locate event target: {0}", targetID)
                Return False
            End If
            ' Only targets for which ControlHelper.UsesAutoPostBack is true go on to the save.
            If Not ControlHelper.UsesAutoPostBack(target) Then
                Dbg("{0} doesn't use AutoPostBack", targetID)
                Return False
            End If


            Dbg("got postback from AutoPostBack control {0}!", targetID)
            ' The True argument sets Helper.SupressValidation for the duration of the save, so the
            ' in-progress edit is stored while the user keeps editing.
            SaveAndContinueEdit(True)
            Return True

        End Function

        ''' <summary>
        ''' ASP.NET allows Theme and MasterPageFile to change only at PreInit. Report and
        ''' lookup-list masters keep their own look. Otherwise a session theme such as "Blue" sets
        ''' Theme to "Blue" and, when the page has a master, swaps it to "~/masterpages/Blue.master"
        ''' unless the path already ends with that name.
        ''' </summary>
        Private Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
            Dim themeName As String

            If (MasterPageFile IsNot Nothing AndAlso (MasterPageFile.EndsWith("Reports.master") OrElse MasterPageFile.EndsWith("lookup-list.master"))) Then
                Exit Sub
            End If
            themeName = Session("Theme")
            If themeName IsNot Nothing Then
                Me.Theme = themeName 'Me.Theme is in Page. Note that this is not the SytleSheetTheme, which the pages can override
                If MasterPageFile IsNot Nothing AndAlso (Not MasterPageFile.EndsWith(themeName & ".master")) Then
                    MasterPageFile = "~/masterpages/" & themeName & ".master"
                End If
            End If
        End Sub

        Public Overridable Function Save() As Boolean
            Return Helper.SaveViews(Me)
        End Function

        ''' <summary>
        ''' Validation suppression is switched on only around this save and switched off afterwards,
        ''' so later saves validate normally.
        ''' </summary>
        Public Overridable Sub SaveAndContinueEdit(Optional ByVal SupressValidation As Boolean = False)
            If SupressValidation Then
                Helper.SupressValidation = True
            End If

            Helper.SaveViewsAndContinueEdit(Me)

            If SupressValidation Then
                Helper.SupressValidation = False
            End If
        End Sub

        Public Overridable Function Edit() As Boolean
            ' Lock(True) on the data source decides the mode. On success the views switch to edit
            ' and the "__Edit" button of ActionPanel1 is hidden. If the lock fails, the user gets
            ' an alert and the result is False.
            If GetDataSource().Lock(True) Then
                Helper.EditViews(Me)
                Dim ctl As Control
                ctl = ControlHelper.GetControl(Me, "ActionPanel1")
                If Not ctl Is Nothing Then
                    DirectCast(ctl, ActionPanel).HideButton("__Edit")
                End If

                Return True
            Else
                OnLoadActions.Alert(Me, "Can't switch to edit mode because the object is locked by other user.")
                Return False
            End If
        End Function


        ''' <summary>
        ''' Translation is applied here, after the control tree is complete, so every control
        ''' registered by RegisterTranslation can be found by its ID.
        ''' </summary>
        Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
            Translate()
            SetScripts()
        End Sub

        Public Shared Property Language() As SupportedLanguage
            Get
                'return hard-coded English for designer mode 
                If HttpContext.Current Is Nothing Then
                    Return SupportedLanguage.en_US
                End If

                'return hard-coded English if Session("Language") is not set
                If HttpContext.Current.Session("Language") Is Nothing Then
                    Return SupportedLanguage.en_US
                End If

                Return CType(HttpContext.Current.Session("Language"), SupportedLanguage)
            End Get
            Set(ByVal Value As SupportedLanguage)
                If Not HttpContext.Current Is Nothing Then
                    HttpContext.Current.Session("Language") = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' PageTranslator is serializable and kept in ViewState, so it is created once and travels
        ''' with postbacks. Its database translator is not serialized and is fetched again when
        ''' needed.
        ''' </summary>
        ReadOnly Property Translator() As PageTranslator
            Get
                If ViewState("PageTranslator") Is Nothing Then
                    ViewState("PageTranslator") = New PageTranslator
                End If
                Return CType(ViewState("PageTranslator"), PageTranslator)
            End Get
        End Property

        'called from Translate Expression
        Public Function RegisterTranslation(ByVal ControlType As Type, ByVal ControlID As String, ByVal TextToTranslate As String, ByVal PropertyName As String) As String
            ' Called from the code that TranslationExpressionBuilder emits. With no control ID the
            ' text is translated at once and returned. With an ID the raw text is returned for now
            ' and remembered, to be replaced when Translate runs at PreRenderComplete.
            If ControlID Is Nothing OrElse ControlID = "" Then
                Translator.Language = Language
                Return Translator.Translate(TextToTranslate, Me.DesignMode)
            Else
                m_ControlsToTranslate(ControlID) = New ControlInfo(ControlType, PropertyName, TextToTranslate)
                Return TextToTranslate
            End If
        End Function

        'this is called at PreRenderComplete time from Page_PreRenderComplete
        'implements actual translation
        Public Sub Translate()
            ' All registered phrases go to the translator in one dataset instead of one lookup per
            ' control.
            Translator.Translate(Me.Page, m_ControlsToTranslate)
        End Sub

        ''' <summary>
        ''' Walks the whole tree depth-first and registers the client script of each CallbackLink on
        ''' each ClientCallbackControl, including callback controls nested inside other ones.
        ''' </summary>
        Private Sub SetScripts(ByVal container As Control)
            For Each ctl As Control In container.Controls
                If TypeOf ctl Is ClientCallbackControl Then
                    With DirectCast(ctl, ClientCallbackControl)
                        For Each link As CallbackLink In .Callbacks
                            link.RegisterScript(Page)
                        Next
                    End With
                End If
                SetScripts(ctl)
            Next
        End Sub

        Private Sub SetScripts()
            SetScripts(Me)
        End Sub

        ''' <summary>
        ''' Depth-first, pre-order search that returns the first control of the given type,
        ''' optionally with a matching ID. FormTree and CompositeDataBoundControl containers are not
        ''' searched, and passing one as the container gives Nothing. In VB an empty string compares
        ''' equal to Nothing, so an id of "" also matches any control.
        ''' </summary>
        Public Function GetChildControl(Of ControlType As Control)(Optional ByVal id As String = Nothing, Optional ByVal container As Control = Nothing) As ControlType
            If container Is Nothing Then container = Me
            If TypeOf container Is FormTree OrElse TypeOf container Is CompositeDataBoundControl Then
                Return Nothing
            End If

            For Each ctl As Control In container.Controls
                If TypeOf ctl Is ControlType Then
                    If id = Nothing OrElse ctl.ID = id Then
                        Return DirectCast(ctl, ControlType)
                    End If
                End If

                Dim temp As ControlType = GetChildControl(Of ControlType)(id, ctl)
                If Not temp Is Nothing Then
                    Return temp
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The first DBDataSource found this way serves the whole page: Helper, LockInfo, the
        ''' title, the view index, Edit and callbacks.
        ''' </summary>
        Public Function GetDataSource(Optional ByVal id As String = Nothing, Optional ByVal container As Control = Nothing) As DBDataSource
            Return GetChildControl(Of DBDataSource)(id, container)
        End Function

        ''' <summary>
        ''' Handed to callback links so that a link which selects data can store it here for the
        ''' links that run after it.
        ''' </summary>
        Protected Sub DataSourceViewSelectCallback(ByVal data As System.Collections.IEnumerable)
            m_Data = data
        End Sub

        ''' <summary>
        ''' Depth-first over the tree, each link of each ClientCallbackControl is offered the
        ''' callback, and the first non-Nothing result is returned at once. When no link answers,
        ''' the function falls through and returns Nothing.
        ''' </summary>
        Private Function DoRaiseCallback(ByVal container As Control, ByVal ds As DBDataSource, ByVal callback_control As String, ByVal callback_value As String) As String
            For Each ctl As Control In container.Controls
                If TypeOf ctl Is ClientCallbackControl Then
                    With DirectCast(ctl, ClientCallbackControl)
                        Dim result As String
                        For Each link As CallbackLink In .Callbacks
                            result = link.DoRaiseCallback(container, ds, callback_control, callback_value, m_Data, AddressOf DataSourceViewSelectCallback)
                            If Not result Is Nothing Then
                                Return result
                            End If
                        Next
                    End With
                End If

                Dim calldata As String = DoRaiseCallback(ctl, ds, callback_control, callback_value)
                If Not calldata Is Nothing Then
                    Return calldata
                End If
            Next
        End Function

        Protected Overrides Function RaiseCallback(ByVal eventArgument As String) As String
            ' The argument has the form "control:value". For "grid1:42" the callback control is
            ' "grid1" and the value is "42". Only the segment between the first and second colon
            ' is passed as the value.
            Dim parts() As String = eventArgument.Split(":")
            Dim ds As DBDataSource = GetDataSource()
            Return DoRaiseCallback(Me, ds, parts(0), parts(1))
        End Function

    End Class


    ''' <summary>
    ''' For each Translation expression in markup, this emits at page compile time a cast of
    ''' Me.RegisterTranslation(declaring type, control ID, text, property name) to the property's
    ''' type, so the page class must provide RegisterTranslation as PageBase does. If building that
    ''' code throws, the literal text is emitted instead and the property stays untranslated.
    ''' </summary>
    <ExpressionPrefix("Translation"), ExpressionEditorAttribute("EnterpriseASPClient.Core.TranslationExpressionEditor")> _
    Public Class TranslationExpressionBuilder
        Inherits ExpressionBuilder


        Dim m_Translator As New PageTranslator

        Public Shared Function GetEvalData(ByVal expression As String, ByVal target As Type, ByVal entry As String) As Object
            ' Return the expression to be translated.
            Return expression
        End Function

        Public Overrides Function GetCodeExpression(ByVal entry As BoundPropertyEntry, ByVal parsedData As Object, ByVal context As ExpressionBuilderContext) As System.CodeDom.CodeExpression
            Try
                Dim ControlID As String
                Dim eTargetClass As Type
                Dim prop As System.ComponentModel.PropertyDescriptor

                eTargetClass = entry.DeclaringType
                ControlID = entry.ControlID
                If ControlID Is Nothing Then
                    ControlID = ""
                End If
                prop = TypeDescriptor.GetProperties(eTargetClass)(entry.PropertyInfo.Name)
                ' For Text="<%$ Translation:Save %>" on a control with ID btnSave, the generated
                ' call is RegisterTranslation(<declaring type>, "btnSave", "Save", "Text").
                Dim Params() As CodeExpression = {New CodeTypeOfExpression(eTargetClass), New CodePrimitiveExpression(ControlID), New CodePrimitiveExpression(entry.Expression), New CodePrimitiveExpression(entry.Name)}
                Return New CodeCastExpression(prop.PropertyType, New CodeMethodInvokeExpression(New CodeThisReferenceExpression, "RegisterTranslation", Params))
            Catch ex As Exception
                Dbg("Exception in GetCodeExpression: " & ex.Message & vbCrLf & ex.StackTrace.ToString)
                Return New CodePrimitiveExpression(entry.Expression)
            End Try
        End Function

        ''' <summary>
        ''' ASP.NET uses this path for pages that are not compiled. It returns the raw expression
        ''' text, so no translation happens there.
        ''' </summary>
        Public Overrides Function EvaluateExpression(ByVal target As Object, ByVal entry As BoundPropertyEntry, ByVal parsedData As Object, ByVal context As ExpressionBuilderContext) As Object
            Dbg("EvaluateExpression: expression: {0}", entry.Expression)
            Return GetEvalData(entry.Expression, target.GetType(), entry.Name)
        End Function

        Public Overrides ReadOnly Property SupportsEvaluate As Boolean
            Get
                Dbg("SupportsEvaluate: true")
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Designer sheet that only holds the expression text. Text edits it, and GetExpression returns
    ''' it unchanged.
    ''' </summary>
    Public Class TranslationExpressionEditorSheet
        Inherits ExpressionEditorSheet
        Private _owner As TranslationExpressionEditor
        Private _expression As String

        Public Sub New(ByVal expression As String, ByVal owner As TranslationExpressionEditor, ByVal provider As IServiceProvider)
            MyBase.New(provider)

            _owner = owner
            _expression = expression
        End Sub

        Public Overrides Function GetExpression() As String

            Return _expression

        End Function

        <DefaultValue("")> _
        Public Property Text() As String

            Get
                Return _expression
            End Get
            Set(ByVal value As String)
                _expression = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Gives the designer the plain-text sheet above, so a Translation expression is edited and
    ''' previewed as its raw text.
    ''' </summary>
    Public Class TranslationExpressionEditor
        Inherits ExpressionEditor

        Public Overrides Function GetExpressionEditorSheet(ByVal expression As String, ByVal serviceProvider As IServiceProvider) As ExpressionEditorSheet

            ' For a more sophisticated expression builder, you would create a
            ' new form to collect various bits of input from the user.
            ' For our purposes, we will be extremely trivial
            Return New TranslationExpressionEditorSheet(expression, Me, serviceProvider)

        End Function

        Public Overrides Function EvaluateExpression(ByVal expression As String, ByVal parseTimeData As Object, ByVal propertyType As Type, ByVal serviceProvider As IServiceProvider) As Object

            ' Simply return our expression, whatever it is
            Return expression

        End Function
    End Class
End Namespace
