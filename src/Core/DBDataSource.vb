' Acts as an ASP.NET data source control that binds a page to one edit state from EditFacade. The
' state is found by a 'state' index in the query string, or built as a child of a parent state
' from this control's object name, table name, table type and the key or filter values in the
' request. InitState opens the state on first use, records its URL, may refill list data and may
' remember it in session for recovery. Views are created per table name and cached. Command and
' grid events are routed into actions, saves, accepts, rejects and redirects. Errors become
' alerts, or for validation errors a session message plus a redirect to the failing state, which
' OnLoad there shows.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics

Namespace Core
    ''' <summary>
    ''' Each instance holds at most one edit state per request; the fields below cache it, the views
    ''' built on it and the view names, so repeated lookups within a request reuse them.
    ''' </summary>
    <ToolboxData("<{0}:DBDataSource runat=""server""></{0}:DBDataSource>")> _
    Public Class DBDataSource
        Inherits DataSourceControl

        ''' <summary>
        ''' Filled once by GetViewNames and only assigned there, so a result computed before the
        ''' state was opened stays an empty array.
        ''' </summary>
        Private m_ViewNames As String() = Nothing
        ''' <summary>
        ''' Nothing until DoInitState runs; once set it is kept for the control's lifetime, so later
        ''' InitState calls return early.
        ''' </summary>
        Private m_State As IDataEditState = Nothing
        Private m_ObjectName As String = Nothing
        Private m_TableName As String = Nothing
        ''' <summary>
        ''' Decides whether the request supplies list filters (through ListKeys) or the table's key
        ''' fields.
        ''' </summary>
        Private m_TableType As DBTableType = DBTableType.List
        ''' <summary>
        ''' One DBDataSourceView per view name, created on the first GetView for that name.
        ''' </summary>
        Private m_ViewDict As New Dictionary(Of String, DBDataSourceView)
        Private m_Transient As Boolean = False
        ''' <summary>
        ''' Comma-separated request parameter names, read only for List tables; every named
        ''' parameter must be present.
        ''' </summary>
        Private m_ListKeys As String
        ''' <summary>
        ''' Set by the first 'action:' grid command so any later grid action command in the same
        ''' request is ignored.
        ''' </summary>
        Private m_GotGridAction As Boolean = False

        Public Sub New()
            ' Replaces the idle manager factory on DB each time a control is constructed.
            DB.IdleManagerFactory = New ASPIdleManagerFactory()
        End Sub

#Region "Client API - state"
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property [State]() As IDataEditState
            Get
                ' Reading State opens the state on demand, so page code can use it before any view
                ' is requested.
                InitState()
                Return m_State
            End Get
        End Property

        Public Property ObjectName() As String
            Get
                Return m_ObjectName
            End Get
            Set(ByVal value As String)
                m_ObjectName = value
            End Set
        End Property

        Public Property TableName() As String
            Get
                ' Falls back to ObjectName when no table name is set.
                If m_TableName Is Nothing Then
                    Return m_ObjectName
                Else
                    Return m_TableName
                End If
            End Get
            Set(ByVal value As String)
                m_TableName = value
            End Set
        End Property

        <Global.System.ComponentModel.DefaultValue(DBTableType.List)> _
        Public Property TableType() As DBTableType
            Get
                Return m_TableType
            End Get
            Set(ByVal value As DBTableType)
                m_TableType = value
            End Set
        End Property

        ''' <summary>
        ''' True when the opened state's key marks a record not yet stored; opening the state first
        ''' lets this work before any view is bound.
        ''' </summary>
        Public ReadOnly Property NewRecord() As Boolean
            Get
                InitState()
                Return m_State.Key.IsNewRecord
            End Get
        End Property

        <Global.System.ComponentModel.DefaultValue(False)> _
        Public Property Transient() As Boolean
            Get
                Return m_Transient
            End Get
            Set(ByVal value As Boolean)
                m_Transient = value
            End Set
        End Property

        Public Property ListKeys() As String
            Get
                Return m_ListKeys
            End Get
            Set(ByVal value As String)
                m_ListKeys = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Shows a validation message that a redirect from Save, Accept, PartialAccept,
        ''' PerformAction or GridRowUpdated left in session, then clears it so it appears only once.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)

            If Me.Page.Session("ValidationError") IsNot Nothing Then
                OnLoadActions.Alert(Page, CStr(Me.Page.Session("ValidationError")))
                Me.Page.Session("ValidationError") = Nothing
            End If

            ' SessionWarning is set by RecoverState before its redirect and only cleared here.
            If Me.Page.Session("SessionWarning") IsNot Nothing Then
                Me.Page.Session("SessionWarning") = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Tags the DataSet with an extended property on first look: returns True that first time
        ''' and False on every later call, so each business object counts as fresh once.
        ''' </summary>
        Private Function CheckFreshness() As Boolean
            If m_State.BusinessObject.DataSet.ExtendedProperties("__NonFresh") Is Nothing Then
                Diag.Dbg("list data is fresh")
                m_State.BusinessObject.DataSet.ExtendedProperties("__NonFresh") = True
                Return True
            Else
                Diag.Dbg("list data is not fresh")
                Return False
            End If
        End Function

        ''' <summary>
        ''' Refill applies only to non-postback requests for List states whose data was already
        ''' seen. Example: the first load of a list marks it and keeps the data; opening the same
        ''' state again later returns False from CheckFreshness, so the list is re-filled.
        ''' </summary>
        Private Function ShouldRefill() As Boolean
            If Page.IsPostBack OrElse m_State.Key.TableType <> DBTableType.List Then
                Return False
            Else
                Return Not CheckFreshness()
            End If
        End Function

        Private Sub RefillIfNecessary()
            If ShouldRefill() Then
                Diag.Dbg("re-filling business object")
                ' Fill(Nothing) reloads the business object; postbacks and detail states never
                ' reach this.
                m_State.BusinessObject.Fill(Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Every public entry needing the state goes through here; ObjectName is then overwritten
        ''' from the key, so a state reached by index sets ObjectName from its own key, whatever the
        ''' markup gave.
        ''' </summary>
        Private Sub InitState()
            DoInitState()
            m_ObjectName = m_State.Key.ObjectName
        End Sub

        Private Sub RememberState()
            ' Only lists, direct children of the root and children of a list are remembered;
            ' deeper detail states leave the earlier session values in place.
            If m_State.Key.TableType = DBTableType.List OrElse EditFacade.IsRoot(m_State.Parent) OrElse m_State.Parent.Key.TableType = DBTableType.List Then
                Me.Page.Session("LastUrl") = Me.Page.Request.Url.AbsolutePath
                Me.Page.Session("LastState") = m_State.Key
            End If
        End Sub

        ''' <summary>
        ''' Used when the 'state' index no longer resolves: rebuilds a root child for the remembered
        ''' key and returns to the remembered URL, or to the root's own URL when nothing was
        ''' remembered.
        ''' </summary>
        Private Sub RecoverState()
            Dim newParent As IDataEditState = EditFacade.Root
            Dim url As String = newParent.Url
            If Me.Page.Session("LastState") IsNot Nothing Then
                url = CStr(Me.Page.Session("LastUrl"))
                newParent = newParent.GetChildState(CType(Me.Page.Session("LastState"), DBDataKey))
            End If
            Me.Page.Session("SessionWarning") = True
            ' Response.Redirect without a second argument ends the response, so DoInitState does
            ' not continue past RecoverState.
            Me.Page.Response.Redirect([String].Format("{0}?state={1}", url, newParent.Index))
        End Sub

        ''' <summary>
        ''' Two ways in: a 'state' parameter selects an existing state by index; otherwise a new
        ''' child state is built under the 'parent' state or the root, from a key made of this
        ''' control's properties and request values.
        ''' </summary>
        Private Sub DoInitState()
            Diag.Trace()
            Diag.Dbg("URL: {0}", Me.Page.Request.Url.ToString())
            ' Idempotent: the first call within the request decides the state.
            If m_State IsNot Nothing Then
                Diag.Dbg("already initialized")
                Exit Sub
            End If
            Diag.Dbg("initializing state")

            ' Both names must be set in markup or code before the state is first requested.
            Diag.Assert(m_ObjectName IsNot Nothing AndAlso Me.TableName IsNot Nothing, _
                        "object and/or table name not specified")

            If Me.Page.Request("state") IsNot Nothing Then
                ' Integer.Parse throws on a non-numeric 'state' value.
                m_State = EditFacade.GetStateByIndex(Integer.Parse(Me.Page.Request("state")))
                If m_State Is Nothing Then
                    RecoverState()
                End If
                Diag.Assert(m_State IsNot Nothing, "no such state: <{0}>", Me.Page.Request("state"))
                ' The stored URL is what JumpToState later redirects to when returning to this
                ' page.
                m_State.Url = Me.Page.Request.Url.ToString()
                RefillIfNecessary()
                RememberState()
            Else
                Dim parentState As IDataEditState

                If Me.Page.Request("parent") IsNot Nothing Then
                    Diag.Dbg("trying to reach via parent state: <{0}>", Me.Page.Request("parent"))
                    parentState = EditFacade.GetStateByIndex(Integer.Parse(Me.Page.Request("parent")))
                    If parentState Is Nothing Then
                        Diag.Dbg("parent not found, using Root")
                        parentState = EditFacade.Root
                    ElseIf Not EditFacade.IsRoot(parentState) Then
                        ' The given parent is replaced by the root when this control is a list,
                        ' when the parent belongs to another business object, or when the parent
                        ' is a detail state and this control is on the object's main table
                        ' (ObjectName equals TableName).
                        If Me.m_TableType = DBTableType.List OrElse parentState.BusinessObject.ObjectInfo.Name <> Me.m_ObjectName OrElse _
                           (parentState.Key.TableType = DBTableType.Detail AndAlso m_ObjectName = TableName) Then
                            Diag.Dbg("invalid parent, using Root")
                            parentState = EditFacade.Root
                        End If
                    End If
                Else
                    Diag.Dbg("parent not specified, using Root")
                    parentState = EditFacade.Root
                End If

                ' Keys start in View mode. Lists take filters from ListKeys; other table types
                ' read their key fields unless 'new' is present in the request, in which case no
                ' key values are read.
                Dim key As New DBDataKey(m_ObjectName, Me.TableName, m_TableType, m_Transient, EditMode.View)
                If m_TableType = DBTableType.List Then
                    PopulateListFilterFromRequest(key)
                ElseIf Me.Page.Request("new") Is Nothing Then
                    PopulateKeyFromRequest(key)
                End If

                ' The child state comes from the chosen parent for this key, and its URL is
                ' refreshed as on the indexed path.
                m_State = parentState.GetChildState(key)
                m_State.Url = Me.Page.Request.Url.ToString()
                RefillIfNecessary()
                RememberState()
            End If
        End Sub

        Private Sub PopulateListFilterFromRequest(ByVal key As DBDataKey)
            ' Empty or blank ListKeys means an unfiltered list.
            If m_ListKeys Is Nothing OrElse m_ListKeys.Trim() = "" Then
                Exit Sub
            End If

            ' Names are split on commas without trimming, so 'CustId, Region' would look for a
            ' parameter named ' Region'.
            Dim listKeys As [String]() = m_ListKeys.Split(","c)

            For Each lk As [String] In listKeys
                Dim val = Me.Page.Request(lk)
                If val Is Nothing Then
                    Throw New DataException("mandatory key field not specified: " & lk)
                End If

                ' Example: ListKeys 'CustId,Region' with CustId=@NULL and Region=North@@East gives
                ' filters CustId=DBNull and Region='North@East'; a literal '@NULL' can be sent as
                ' '@@NULL'.
                If val = "@NULL" Then
                    key.FilterSet(lk) = DBNull.Value
                Else
                    key.FilterSet(lk) = val.Replace("@@", "@")
                End If
            Next
        End Sub

        ''' <summary>
        ''' Key fields come from the table metadata. A field missing from the request falls back to
        ''' a session filter of the same name, used as is; otherwise the request fails.
        ''' </summary>
        Private Sub PopulateKeyFromRequest(ByVal key As DBDataKey)
            Dim table As ObjectInfo = DB.DataAccessor.GetObjectInfo(m_ObjectName)
            Dim keyFields As KeyFieldInfo() = table.GetTableInfo(TableName).Key
            For Each kf As KeyFieldInfo In keyFields
                Dim val = Me.Page.Request(kf.Name)
                If val Is Nothing Then
                    If SessionData.ActiveInstance.SessionFilters.ContainsKey(kf.Name) Then
                        key.FilterSet(kf.Name) = SessionData.ActiveInstance.SessionFilters(kf.Name)
                    Else
                        Throw New DataException("mandatory key field not specified: " & kf.Name)
                    End If
                Else
                    If val = "@NULL" Then
                        key.FilterSet(kf.Name) = DBNull.Value
                    Else
                        ' Converted to the field's declared type, e.g. '42' for an Int32 field
                        ' becomes 42; an unconvertible value throws from Convert.ChangeType.
                        key.FilterSet(kf.Name) = Convert.ChangeType(val.Replace("@@", "@"), kf.Type)
                    End If
                End If
            Next
        End Sub
#Region "Client API - object actions and decision making"

        ''' <summary>
        ''' Pending page edits reach the state before an action the business object reports as a
        ''' database action; non-PageBase pages are never saved here.
        ''' </summary>
        Private Sub SaveIfDBAction(ByVal name As String)
            If m_State.BusinessObject.IsDBAction(name) AndAlso TypeOf Me.Page Is PageBase Then
                DirectCast(Me.Page, PageBase).Save()
            End If
        End Sub

        ''' <summary>
        ''' Command names are prefixes: 'action:X' runs X on one row or on the session filters,
        ''' 'batch:X' runs X for each selected row of the grid whose ID is the argument, and
        ''' 'redirect:URL' saves and redirects. Other names do nothing.
        ''' </summary>
        Private Sub DoHandleCommand(ByVal name As String, ByVal arg As Object, Optional ByVal gridView As GridView = Nothing)
            If name Is Nothing Then
                Return
            End If
            If name.StartsWith("action:") Then
                Dim keys As FilterSet() = Nothing
                ' Without an argument the action targets the current session filters instead of a
                ' grid row.
                If arg Is Nothing OrElse arg.ToString() = "" Then
                    keys = New FilterSet() {SessionData.ActiveInstance.SessionFilters}
                Else
                    Dim rowNum As Integer = Integer.Parse(arg.ToString())
                    If gridView IsNot Nothing Then
                        ' The argument is a row index on the current grid page; adding the page
                        ' offset gives the index in the whole DataView, e.g. argument 3 on page
                        ' index 2 with page size 10 gives row 23.
                        rowNum += gridView.PageIndex * gridView.PageSize
                    End If
                    ' An index past the end of the DataView is logged and the command is dropped.
                    If rowNum >= m_State.DataView.Count Then
                        Diag.Dbg("WARNING: rowNum is {0}, but m_State.DataView.Count is {1}", rowNum, m_State.DataView.Count)
                        Return
                    End If
                    Dim row = m_State.DataView(rowNum)
                    keys = New FilterSet() {FilterSet.CreateFromPrimaryKey(row.Row)}
                End If

                ' Strips the 7-character 'action:' prefix, so 'action:approve' becomes 'approve'.
                Dim actionName = name.Substring(7)
                SaveIfDBAction(actionName)
                PerformAction(actionName, keys)
            ElseIf name.StartsWith("batch:") Then
                Diag.Assert(arg IsNot Nothing, "arg not specified")
                ' The argument names the GridView whose selection drives the batch.
                Dim ctl = ControlHelper.GetControl(Me.Page, arg.ToString())
                Diag.Assert(ctl IsNot Nothing, "GridView not found: {0}", arg)
                Diag.Assert(TypeOf ctl Is GridView, "{0} is not GridView", arg)
                ' Strips the 6-character 'batch:' prefix.
                Dim actionName = name.Substring(6)
                SaveIfDBAction(actionName)
                PerformActionForSelected(DirectCast(ctl, System.Web.UI.WebControls.GridView), actionName)
            ElseIf name.StartsWith("redirect:") Then
                ' Unlike action and batch, a redirect saves a PageBase page whatever the target.
                If TypeOf Me.Page Is PageBase Then
                    DirectCast(Me.Page, PageBase).Save()
                End If
                OnLoadActions.Redirect(Page, name.Substring(Len("redirect:")))
            End If
        End Sub

        ''' <summary>
        ''' Table-level update permission is checked first; an existing detail record also needs the
        ''' row-level check on the current row. Lists and new records rely on the table permission
        ''' alone. Reads m_State directly, so the state must already be open.
        ''' </summary>
        Public ReadOnly Property CanUpdate() As Boolean
            Get
                If Not m_State.BusinessObject.AccessPermissions.CanUpdate Then
                    Return False
                End If
                If m_State.Key.TableType = DBTableType.Detail AndAlso Not m_State.Key.IsNewRecord Then
                    Return m_State.BusinessObject.AccessPermissions.CanUpdateRow(m_State.RowView.Row)
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property CanInsert() As Boolean
            Get
                Return m_State.BusinessObject.AccessPermissions.CanInsert
            End Get
        End Property

        Public ReadOnly Property CanDelete() As Boolean
            Get
                Return m_State.BusinessObject.AccessPermissions.CanDelete
            End Get
        End Property

        ''' <summary>
        ''' Builds a child of the current state for the key and redirects to formName with that
        ''' child's index, which the target page's DBDataSource resolves through its 'state'
        ''' parameter.
        ''' </summary>
        Public Overloads Sub JumpToKey(ByVal formName As String, ByVal key As DBDataKey)
            Diag.Trace(key)
            InitState()
            Dim state = m_State.GetChildState(key)
            Page.Response.Redirect([String].Format("{0}?state={1}", formName, state.Index))
        End Sub

        ''' <summary>
        ''' Returns to a state's page through the URL recorded when that state was last opened.
        ''' </summary>
        Private Sub JumpToState(ByVal state As IDataEditState)
            Diag.Trace()
            Diag.Dbg("redirecting to {0}", state.Url)
            Page.Response.Redirect(state.Url)
        End Sub

        ''' <summary>
        ''' Saves a PageBase page, then accepts the state partially. Returns False after showing any
        ''' error; a validation error also sends the browser to the failing state with the message
        ''' in session for its OnLoad.
        ''' </summary>
        Public Function PartialAccept() As Boolean
            If TypeOf Page Is PageBase Then
                DirectCast(Page, PageBase).Save()
            End If
            Try
                m_State.PartialAccept()
                Return True
            Catch ex As DuplicateKeyException
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
                Return False
            Catch ex As StateValidationException
                Page.Session("ValidationError") = New ClientError(ex).Message
                JumpToState(ex.TargetState)
                Return False
            Catch ex As Exception
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' When a PageBase page's Save reports failure the page goes back into edit mode and
        ''' nothing is accepted. On success detail forms release locks after Accept, unless IsUnlock
        ''' is False, and the browser returns to the parent state's page.
        ''' </summary>
        Public Sub Accept(Optional ByVal IsUnlock As Boolean = True)
            Diag.Trace()
            Try
                If TypeOf Page Is PageBase AndAlso Not DirectCast(Page, PageBase).Save() Then
                    DirectCast(Page, PageBase).Edit()
                    Exit Sub
                End If

                m_State.Accept()
                If m_TableType = DBTableType.Detail AndAlso IsUnlock = True Then
                    UnlockAll()
                End If
                JumpToState(m_State.Parent)
            Catch ex As DuplicateKeyException
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
            Catch ex As StateValidationException
                Page.Session("ValidationError") = New ClientError(ex).Message
                JumpToState(ex.TargetState)
            Catch ex As Exception
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
            End Try
        End Sub

        ''' <summary>
        ''' Releases detail locks first, discards the state's changes and returns to the parent
        ''' state's page; no save is attempted.
        ''' </summary>
        Public Sub Reject(Optional ByVal IsUnlock As Boolean = True)
            Diag.Trace()
            If m_TableType = DBTableType.Detail AndAlso IsUnlock = True Then
                UnlockAll()
            End If

            m_State.Reject()
            JumpToState(m_State.Parent)
        End Sub

        ''' <summary>
        ''' On success signals the idle manager and returns True.
        ''' </summary>
        Public Function Save(Optional ByVal forceJumpOnError As Boolean = True) As Boolean
            Try
                m_State.Save()
                ASPIdleManager.SignalIdleState()
                Return True
            Catch ex As StateValidationException
                ' A validation error for another state always redirects there; one for this state
                ' redirects only when forceJumpOnError is set, otherwise it alerts and returns
                ' False.
                If forceJumpOnError OrElse ex.TargetState IsNot Me.State Then
                    Page.Session("ValidationError") = New ClientError(ex).Message
                    JumpToState(ex.TargetState)
                Else
                    OnLoadActions.Alert(Page, New ClientError(ex).Message)
                    Return False
                End If
            Catch ex As Exception
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
            End Try
        End Function

        ''' <summary>
        ''' Collects and clears field handler errors from the business object and shows them in one
        ''' alert, one per line.
        ''' </summary>
        Public Sub DisplayFieldHandlerErrors()
            Dim errors = State.BusinessObject.DataEventManager.CheckAndClearErrors()
            If errors.Length > 0 Then
                OnLoadActions.Alert(Page, StringHelper.Join(ControlChars.NewLine, errors))
            End If
        End Sub

        ''' <summary>
        ''' Delegates to the state and turns each failure into an alert, or for validation errors
        ''' into a redirect. Field handler errors are shown in Finally whether or not the action
        ''' succeeded. Returns Nothing after any failure.
        ''' </summary>
        Public Function PerformAction(ByVal name As String, Optional ByVal keys() As FilterSet = Nothing, _
                                                             Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, _
                                                             Optional ByVal needFlush As Boolean = True) As IAction
            Try
                Dim action = m_State.PerformAction(name, keys, additionalParams, outputParams, needFlush)
                ' An action that changed the data asks the page to bind its controls again (a
                ' PageBase page; other pages bind as they do).
                If (action IsNot Nothing) AndAlso action.NeedRebind AndAlso TypeOf Page Is PageBase Then
                    DirectCast(Page, PageBase).ForceRebind = True
                End If
                Return action
            Catch ex As DuplicateKeyException
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
            Catch ex As StoredProcedureException
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
            Catch ex As StateValidationException
                Page.Session("ValidationError") = New ClientError(ex).Message
                JumpToState(ex.TargetState)
            Catch ex As Exception
                OnLoadActions.Alert(Page, New ClientError(ex).Message)
            Finally
                DisplayFieldHandlerErrors()
            End Try
            Return Nothing
        End Function

        Public Sub PerformActionForSelected(ByVal grid As GridView, ByVal name As String, _
                                            Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, _
                                            Optional ByVal needFlush As Boolean = True)
            ' Each selected row runs the action separately with its own primary key; since
            ' PerformAction catches errors, a row that fails with an alert does not stop the
            ' remaining rows.
            For Each row As GridViewRow In grid.Rows
                ' Selection is read from the first cell, which DirectCast requires to be a
                ' DataControlFieldCell; rows whose first field is not an ISelectionField are
                ' skipped.
                Dim cell As DataControlFieldCell = DirectCast(row.Cells(0), DataControlFieldCell)
                If TypeOf cell.ContainingField Is ISelectionField Then
                    If DirectCast(cell.ContainingField, ISelectionField).IsSelected(cell) Then
                        ' Rows GetDataRowView can't map back to the DataView are skipped.
                        Dim rowView = GridHelper.GetDataRowView(grid, row, m_State.DataView)
                        If rowView Is Nothing Then
                            Continue For
                        End If
                        Dim key = FilterSet.CreateFromPrimaryKey(rowView.Row)
                        PerformAction(name, New FilterSet() {key}, additionalParams, outputParams, needFlush)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Walks from this state up through its parents, stopping before the root or a List state;
        ''' if any state on that path is a new record it returns True without locking. Example: a
        ''' detail under a new detail under a list returns True. Otherwise tableName is locked for
        ''' the signed-in membership user.
        ''' </summary>
        Public Overloads Function Lock(ByVal tableName As String, ByVal bLock As Boolean) As Boolean
            Diag.Assert(m_TableType = DBTableType.Detail, "trying to lock a List form")
            Dim state = m_State
            Do
                If state.Key.IsNewRecord Then
                    Return True
                End If
                state = state.Parent
            Loop While Not EditFacade.IsRoot(state) AndAlso state.Key.TableType <> DBTableType.List
            Return m_State.Lock(System.Web.Security.Membership.GetUser().UserName, tableName, bLock)
        End Function

        Public Overloads Function Lock(ByVal bLock As Boolean) As Boolean
            Return Lock(TableName, bLock)
        End Function

        ''' <summary>
        ''' Releases locks on every table of the business object; an access-denied failure on one
        ''' table is logged and the loop goes on, while other exceptions propagate.
        ''' </summary>
        Public Sub UnlockAll()
            For Each tableName As String In GetViewNames()
                Try
                    Lock(tableName, False)
                Catch ex As AccessDeniedException
                    Diag.Dbg("WARNING: got AccessDeniedException during unlock")
                End Try
            Next
        End Sub

        Public ReadOnly Property RowView() As DataRowView
            Get
                ' Opens the state like State does: the WarehouseSelector reads the row while the
                ' posted data loads, before any view has asked for the state.
                InitState()
                Return m_State.RowView
            End Get
        End Property

        Public ReadOnly Property DataView() As DataView
            Get
                ' Reads m_State directly, so the state must already be open.
                Return m_State.DataView
            End Get
        End Property

#End Region

#Region "Client API - views"

        ''' <summary>
        ''' Selects all rows (start 0, maximum -1) and checks only whether a first row exists.
        ''' </summary>
        Public Function IsViewEmpty(ByVal viewName As String) As Boolean
            Dim view As IView = DirectCast(GetView(viewName), DBDataSourceView).View

            Return Not view.ExecuteSelect(Nothing, 0, -1, Nothing).GetEnumerator().MoveNext()
        End Function

        Public Function IsTableEditable(ByVal tableName As String) As Boolean
            ' Editable means update permission and at least one row in that table; the name must
            ' be a table of the business object's DataSet.
            Return CanUpdate AndAlso State.BusinessObject.DataSet.Tables(tableName).Rows.Count > 0
        End Function

        Public Function GetClientView(ByVal viewName As String) As IView
            Dim view As DBDataSourceView = DirectCast(GetView(viewName), DBDataSourceView)
            Return view.View
        End Function

        ''' <summary>
        ''' Opens the state, then creates one DBDataSourceView per name through ViewFacade and
        ''' caches it; later calls with the same name reuse it.
        ''' </summary>
        Protected Overrides Function GetView(ByVal viewName As String) As DataSourceView
            InitState()
            Dim dsView As DBDataSourceView
            If Not m_ViewDict.ContainsKey(viewName) Then
                Dim view As IView = ViewFacade.CreateView(m_State, viewName)
                dsView = New DBDataSourceView(Me, viewName, view)
                m_ViewDict.Add(viewName, dsView)
            Else
                dsView = m_ViewDict(viewName)
            End If
            Return dsView
        End Function

        ''' <summary>
        ''' Names are the DataSet's table names, cached on first call.
        ''' </summary>
        Protected Overrides Function GetViewNames() As ICollection
            If m_ViewNames Is Nothing Then
                Dim names = New System.Collections.Generic.List(Of String)()

                If m_State IsNot Nothing Then
                    For Each table As DataTable In m_State.BusinessObject.DataSet.Tables
                        names.Add(table.TableName)
                    Next
                End If

                m_ViewNames = names.ToArray()
            End If

            Return m_ViewNames
        End Function
#End Region

#Region "Client API - event handlers"

        ''' <summary>
        ''' Only the first 'action:' command in a request is handled; other command names always
        ''' pass through. The sender must be a GridView so the row argument can be offset by its
        ''' paging.
        ''' </summary>
        Public Sub HandleGridCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs)
            FixDoublePostbackForImageButton(sender, e)

            If e.CommandName.StartsWith("action:") Then
                If m_GotGridAction Then
                    Return
                End If

                m_GotGridAction = True
            End If
            DoHandleCommand(e.CommandName, e.CommandArgument, DirectCast(sender, GridView))
        End Sub

        Public Sub HandleCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
            DoHandleCommand(e.CommandName, e.CommandArgument)
        End Sub

        ''' <summary>
        ''' Delete is disabled without delete or update permission; otherwise stored rows also face
        ''' the row-level delete check, and PageBase pages get a delete confirmation. Edit is
        ''' disabled likewise from CanUpdate and the row-level update check.
        ''' </summary>
        Public Sub GridRowDataBound(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.GridViewRowEventArgs)
            Dim rowView As DataRowView = DirectCast(args.Row.DataItem, DataRowView)
            If rowView Is Nothing Then
                Return
            End If
            If Not CanDelete OrElse Not CanUpdate Then
                Diag.Dbg("disabling delete: {0}", rowView.Row)
                GridHelper.DisableDelete(args.Row, "You have no access permissions to delete this item.")
            ElseIf ((rowView.Row.RowState <> DataRowState.Added) And Not m_State.BusinessObject.AccessPermissions.CanDeleteRow(rowView.Row)) Then
                GridHelper.DisableDelete(args.Row, "This item can't be deleted.")
            ElseIf TypeOf Page Is PageBase Then
                GridHelper.AddDeleteConfirmation(DirectCast(Page, PageBase), args.Row)
            End If
            If Not CanUpdate OrElse ((rowView.Row.RowState <> DataRowState.Added) And Not m_State.BusinessObject.AccessPermissions.CanUpdateRow(rowView.Row)) Then
                Diag.Dbg("disabling edit: {0}", rowView.Row)
                GridHelper.DisableEdit(args.Row, "You have no access permissions to edit this item.")
            End If
        End Sub

        ''' <summary>
        ''' Any update exception is marked handled and the row stays in edit mode; only a validation
        ''' error for another state leaves the page.
        ''' </summary>
        Public Sub GridRowUpdated(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.GridViewUpdatedEventArgs)
            If args.Exception IsNot Nothing Then
                If TypeOf args.Exception Is DuplicateKeyException Then
                    OnLoadActions.Alert(Page, New ClientError(args.Exception).Message)
                ElseIf TypeOf args.Exception Is StateValidationException Then
                    Dim targetState = DirectCast(args.Exception, StateValidationException).TargetState
                    If targetState IsNot Me.State Then
                        Page.Session("ValidationError") = New ClientError(args.Exception).Message
                        JumpToState(targetState)
                    Else
                        OnLoadActions.Alert(Page, New ClientError(args.Exception).Message)
                    End If
                Else
                    OnLoadActions.Alert(Page, New ClientError(args.Exception).Message)
                End If
                args.ExceptionHandled = True
                args.KeepInEditMode = True
            End If
            DisplayFieldHandlerErrors()
        End Sub

        ''' <summary>
        ''' Any delete exception becomes an alert and is marked handled so the page goes on
        ''' rendering.
        ''' </summary>
        Public Sub GridRowDeleted(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.GridViewDeletedEventArgs)
            If args.Exception IsNot Nothing Then
                If TypeOf args.Exception Is StoredProcedureException Then
                    OnLoadActions.Alert(Page, New ClientError(args.Exception).Message)
                Else
                    OnLoadActions.Alert(Page, New ClientError(args.Exception).Message)
                End If
                args.ExceptionHandled = True
            End If
        End Sub

        ''' <summary>
        ''' Cancelling an edit in a grid bound to a named data member drops a pending new row in
        ''' that view.
        ''' </summary>
        Public Sub GridRowCancelingEdit(ByVal sender As Object, ByVal args As GridViewCancelEditEventArgs)
            Dim grid As GridView = DirectCast(sender, GridView)
            If grid.DataMember IsNot Nothing Then
                Dim view = GetClientView(grid.DataMember)
                view.CancelNew()
            End If
        End Sub

        Public Sub GridRowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
            Dim grid As GridView = DirectCast(sender, GridView)

            ' Runs only for the header row of a grid that has a sort expression.
            If e.Row.RowType = DataControlRowType.Header AndAlso Not StringHelper.Nihil(grid.SortExpression, False) Then
                Dim strGifFile As String
                If grid.SortDirection = SortDirection.Ascending Then
                    strGifFile = "../../images/sortdown.gif"
                Else
                    strGifFile = "../../images/sortup.gif"
                End If
                ' Appends the direction image after the header link whose CommandArgument equals
                ' the current sort expression.
                For i As Integer = 0 To e.Row.Cells.Count - 1
                    If (e.Row.Cells(i).Controls.Count > 0) AndAlso (TypeOf e.Row.Cells(i).Controls(0) Is LinkButton) Then
                        Dim lnkCtl As LinkButton = DirectCast(e.Row.Cells(i).Controls(0), LinkButton)
                        If grid.SortExpression = lnkCtl.CommandArgument Then
                            Dim objImage As New Image()
                            objImage.ImageUrl = strGifFile
                            e.Row.Cells(i).Controls.Add(objImage)
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Asks the client view for dataMember whether fieldName is enabled; the view is created on
        ''' demand through GetView.
        ''' </summary>
        Public Function ShouldEnableField(ByVal dataMember As String, ByVal fieldName As String) As Boolean
            Dim view = GetClientView(dataMember)
            Return view.ShouldEnableField(fieldName)
        End Function

#End Region

#Region "EventHandlers for post back of ImageButton controls that are inside GridView controls"

        ''' <summary>
        ''' Acts only for the browser named in the check at major version 6 or later, for Delete,
        ''' Update, Edit or Cancel with a non-negative row argument, and when the request has no 'x'
        ''' or 'y' values.
        ''' </summary>
        Private Sub FixDoublePostbackForImageButton(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs)
            If Page.Request.Browser.Browser <> "IE" OrElse Page.Request.Browser.MajorVersion < 6 Then
                Return
            End If
            If Page.Request("x") IsNot Nothing OrElse Page.Request("y") IsNot Nothing OrElse (Not (e.CommandName = "Delete" OrElse e.CommandName = "Update" OrElse e.CommandName = "Edit" OrElse e.CommandName = "Cancel") OrElse DataHelper.ToInt(e.CommandArgument, -1) < 0) Then
                Return
            End If

            Dim grid As GridView = DirectCast(sender, GridView)
            ' CommandArgument is the row index within the current page.
            Dim row As GridViewRow = grid.Rows(CInt(e.CommandArgument))
            Dim isDoublePostBack As Boolean = False
            For Each cell As TableCell In row.Cells
                For Each ctl As Control In cell.Controls
                    ' A matching grid-generated DataControlImageButton ends the response, dropping
                    ' this postback; any other matching image button, or none, lets the command
                    ' proceed.
                    If (TypeOf ctl Is System.Web.UI.WebControls.ImageButton) AndAlso DirectCast(ctl, System.Web.UI.WebControls.ImageButton).CommandName = e.CommandName Then
                        If ctl.GetType().Name = "DataControlImageButton" Then
                            Page.Response.[End]()
                        Else
                            Return
                        End If
                    End If
                Next
            Next
        End Sub

#End Region

    End Class

End Namespace
