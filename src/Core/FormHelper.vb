' Walks a page's control tree to find FormView and DetailsView controls, and GridView controls for
' some operations, and applies one action to each: enabling, switching to edit, saving, wiring
' events or setting the grid page size. Each public method hands a visitor delegate to VisitViews,
' which recurses through child controls but stops at each data-bound view. Save results flow
' through the shared m_SaveSuccessful flag. SaveViews sets it to True, and SaveVisit or the
' ItemUpdated handlers clear it. Locking on entry to edit mode happens only in the ModeChanging
' handlers, so it takes effect only once WireViews has attached them. Every public method does
' nothing, or returns False, when no data source was given.
Imports EnterpriseCommon
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Data
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core
Imports EnterpriseClient.Metadata
Imports EnterpriseClient.Views
Imports EnterpriseClient.Controls
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Core

   Partial Public Class FormHelper

      ''' <summary>
      ''' Shared by every visitor and handler; when it is Nothing each public method returns at
      ''' once, so no visit runs.
      ''' </summary>
      Private m_DataSource As DBDataSource
      Private m_SupressValidation As Boolean = False
      ''' <summary>
      ''' Outcome of the current SaveViews pass: set to True at its start and cleared by SaveVisit
      ''' or an ItemUpdated handler when an update fails.
      ''' </summary>
      Private m_SaveSuccessful As Boolean

      Public Sub New(ByVal dataSource As DBDataSource)
         m_DataSource = dataSource
      End Sub

      ''' <summary>
      ''' Reading returns the local flag; setting also pushes the value to the data source's
      ''' business object, but only when a data source was given. SaveAndContinueEditVisit reads it
      ''' to choose whether UpdateItem validates.
      ''' </summary>
      Public Property SupressValidation() As Boolean
         Get
            Return m_SupressValidation
         End Get
         Set(ByVal value As Boolean)
            m_SupressValidation = value
            If m_DataSource IsNot Nothing Then
               m_DataSource.State.BusinessObject.SupressValidation = value
            End If
         End Set
      End Property

      ''' <summary>
      ''' Action applied to each view that VisitViews finds.
      ''' </summary>
      Private Delegate Sub ViewVisitor(ByVal view As DataBoundControl)

      ''' <summary>
      ''' Depth-first search from startFrom. A FormView or DetailsView, or a GridView when
      ''' visitGrids is True, is handed to visitView and its children are not searched, so a view
      ''' nested inside another is never reached. Any other CompositeDataBoundControl, including a
      ''' GridView when visitGrids is False, is skipped with its children; all other controls are
      ''' searched recursively.
      ''' </summary>
      Private Sub VisitViews( _
            ByVal startFrom As Control, _
            ByVal visitView As ViewVisitor, _
            Optional ByVal visitGrids As Boolean = False)

         Diag.Trace(startFrom.GetType().ToString(), visitView, visitGrids)

         If TypeOf startFrom Is FormView OrElse _
            TypeOf startFrom Is DetailsView OrElse _
            (visitGrids AndAlso TypeOf startFrom Is GridView) Then

            visitView(DirectCast(startFrom, DataBoundControl))
         ElseIf Not TypeOf startFrom Is CompositeDataBoundControl Then
            For Each ctrl As Control In startFrom.Controls
               VisitViews(ctrl, visitView, visitGrids)
            Next
         Else
            Diag.Dbg("skipping {0}", startFrom.GetType().ToString())
         End If

      End Sub

      ''' <summary>
      ''' True when the view's DataMember is Nothing or names a table other than the data source's
      ''' own. For example, with TableName "Orders", DataMember "Orders" gives False, while
      ''' "OrderLines" or no DataMember gives True.
      ''' </summary>
      Private Function RefersToLinkedTable(ByVal control As DataBoundControl) As Boolean
         Return Not (control.DataMember IsNot Nothing AndAlso _
                     control.DataMember = m_DataSource.TableName)
      End Function

      Private Sub EnableVisit(ByVal view As DataBoundControl)
         Diag.Trace(view.ID)

         ' Only views on the main table follow the data source's CanUpdate; views on linked tables
         ' keep their current Enabled state.
         If Not RefersToLinkedTable(view) Then
            view.Enabled = m_DataSource.CanUpdate
         End If

         ' A DetailsView also gets per-field enabling from ControlHelper, whichever table it
         ' shows.
         If TypeOf view Is DetailsView Then
            ControlHelper.ApplyFieldEnabling(m_DataSource, DirectCast(view, DetailsView))
         End If
      End Sub

      Private Sub SaveVisit(ByVal view As DataBoundControl)
         Diag.Trace(view.ID)

         ' A grid row in edit is updated with validation off (second argument False) and its
         ' result is not read, so only the DetailsView and FormView path here and the ItemUpdated
         ' handlers clear m_SaveSuccessful.
         If TypeOf view Is GridView Then
            Dim grid As GridView = DirectCast(view, GridView)
            If grid.EditIndex >= 0 Then
               grid.UpdateRow(grid.EditIndex, False)
            End If
         Else
            ' A view that is not in edit mode has nothing to save and leaves the flag as it is.
            If ControlHelper.InEditMode(view) Then
               If Not ControlHelper.UpdateItem(view, True) Then
                  m_SaveSuccessful = False
               End If
            End If
         End If
      End Sub

      Private Sub SaveAndContinueEditVisit(ByVal view As DataBoundControl)
         Diag.Trace(view.ID)

         If TypeOf view Is GridView Then
            Dim grid As GridView = DirectCast(view, GridView)
            If grid.EditIndex >= 0 Then
               ' Updating a grid row normally ends its edit mode and sets EditIndex back to -1;
               ' restoring the saved index keeps the same row open for editing.
               Dim editIndex As Integer = grid.EditIndex
               grid.UpdateRow(grid.EditIndex, False)
               grid.EditIndex = editIndex
            End If
         Else
            If ControlHelper.InEditMode(view) Then
               ' Validation is skipped only when SupressValidation is set. The result of
               ' UpdateItem is not read, and the view is put back into edit mode afterwards so the
               ' user keeps editing.
               If SupressValidation Then
                  ControlHelper.UpdateItem(view, False)
               Else
                  ControlHelper.UpdateItem(view, True)
               End If
               ControlHelper.SwitchToEditMode(m_DataSource, view)
            End If
         End If
      End Sub


      Private Sub EditVisit(ByVal view As DataBoundControl)
         Diag.Trace(view.ID)

         ' Linked-table views are left in their current mode.
         If Not RefersToLinkedTable(view) Then
            ControlHelper.SwitchToEditMode(m_DataSource, view)
         End If
      End Sub

      Private Sub SetGridPageSizeVisit(ByVal view As DataBoundControl)
         If TypeOf view Is GridView Then
            Dim grid As GridView = DirectCast(view, GridView)
            ' Only grids are changed; FormView and DetailsView visits pass through untouched.
            grid.PageSize = ConfigSettings.PageSize
         End If
      End Sub

      ''' <summary>
      ''' Attaches a view's handlers: the update and mode handlers of a DetailsView or FormView,
      ''' and for a GridView bound to a DBDataSource that data source's grid handlers, with
      ''' validation forced on its button fields.
      ''' </summary>
      Private Sub WireEventsVisit(ByVal view As DataBoundControl)
         Diag.Trace(view.ID)

         If TypeOf view Is DetailsView Then
            Dim details As DetailsView = DirectCast(view, DetailsView)
            ' AddHandler adds a new subscription on each call, so running WireViews twice on the
            ' same controls makes each handler fire twice.
            AddHandler details.ItemUpdated, AddressOf DetailsViewItemUpdated
            AddHandler details.ModeChanging, AddressOf DetailsViewModeChanging
            AddHandler details.ModeChanged, AddressOf ViewModeChanged
         ElseIf TypeOf view Is FormView Then
            Dim form As FormView = DirectCast(view, FormView)
            AddHandler form.ItemUpdated, AddressOf FormViewItemUpdated
            AddHandler form.ModeChanging, AddressOf FormViewModeChanging
            AddHandler form.ModeChanged, AddressOf ViewModeChanged
         ElseIf TypeOf view Is GridView Then
            Dim grid As GridView = DirectCast(view, GridView)
            ' The grid's own data source answers its events; a grid bound otherwise gets none.
            Dim ds As DBDataSource = TryCast(grid.DataSourceObject, DBDataSource)
            If ds IsNot Nothing Then
               AddHandler grid.RowCommand, AddressOf ds.HandleGridCommand
               AddHandler grid.RowDataBound, AddressOf ds.GridRowDataBound
               AddHandler grid.RowUpdated, AddressOf ds.GridRowUpdated
               AddHandler grid.RowDeleted, AddressOf ds.GridRowDeleted
               AddHandler grid.RowCancelingEdit, AddressOf ds.GridRowCancelingEdit
               AddHandler grid.RowCreated, AddressOf ds.GridRowCreated
            End If
            ' Runs for every grid reached, including one whose data source is not a DBDataSource.
            GridHelper.FixButtonFields(grid)
         End If
      End Sub

      Private Sub DetailsViewItemUpdated( _
         ByVal sender As Object, _
         ByVal e As System.Web.UI.WebControls.DetailsViewUpdatedEventArgs)

         ' Marking the exception handled keeps it from propagating. The user sees the ClientError
         ' message as an alert instead, and the save fails.
         If e.Exception IsNot Nothing Then
            Dim err As New ClientError(e.Exception)
            OnLoadActions.Alert(m_DataSource.Page, err.Message)
            e.ExceptionHandled = True
            m_SaveSuccessful = False
         End If

         ' Runs whether or not the update failed, so field handler errors are shown after every
         ' update attempt.
         m_DataSource.DisplayFieldHandlerErrors()
      End Sub

      ''' <summary>
      ''' Same handling as DetailsViewItemUpdated, for the FormView event arguments.
      ''' </summary>
      Private Sub FormViewItemUpdated( _
         ByVal sender As Object, _
         ByVal e As System.Web.UI.WebControls.FormViewUpdatedEventArgs)

         If e.Exception IsNot Nothing Then
            Dim err As New ClientError(e.Exception)
            OnLoadActions.Alert(m_DataSource.Page, err.Message)
            e.ExceptionHandled = True
            m_SaveSuccessful = False
         End If

         m_DataSource.DisplayFieldHandlerErrors()
      End Sub

      Private Sub DetailsViewModeChanging( _
         ByVal sender As Object, _
         ByVal e As DetailsViewModeEventArgs)

         Diag.Trace()
         ' Only a switch into Edit is checked; switches to ReadOnly or Insert pass through.
         ' Cancelling keeps the view in its current mode.
         If e.NewMode = DetailsViewMode.Edit AndAlso Not ViewModeChanging(DirectCast(sender, DataBoundControl)) Then
            e.Cancel = True
         End If
      End Sub

      Private Sub FormViewModeChanging( _
         ByVal sender As Object, _
         ByVal e As FormViewModeEventArgs)

         Diag.Trace()
         If e.NewMode = FormViewMode.Edit AndAlso Not ViewModeChanging(DirectCast(sender, DataBoundControl)) Then
            e.Cancel = True
         End If
      End Sub

      ''' <summary>
      ''' attempts locking data source on entering edit mode
      ''' </summary>
      ''' <returns>True if new view mode is enabled, False if cancelled</returns>
      Private Function ViewModeChanging(ByVal view As DataBoundControl) As Boolean
         Diag.Trace(view.ID)

         ' A view without a DataMember gives no lock target, so editing it is refused.
         If view.DataMember Is Nothing Then
            Return False
         End If

         Dim dataMember As String = view.DataMember

         ' A leading asterisk is dropped before locking: DataMember "*Orders" locks "Orders".
         If dataMember.StartsWith("*") Then
            dataMember = dataMember.Substring(1)
         End If

         ' An empty view is refused before the lock, so refusing it leaves no lock behind.
         If m_DataSource.IsViewEmpty(view.DataMember) Then
            Return False
         End If

         ' A False result from Lock means the lock was not obtained. The user gets a translated
         ' alert and the mode change is cancelled. The view's page must derive from PageBase for
         ' the translator.
         If Not m_DataSource.Lock(dataMember, True) Then
            OnLoadActions.Alert(view.Page, _
                                DirectCast(view.Page, PageBase). _
                                   Translator. _
                                   Translate("Object is locked by other user"))
            Return False
         End If

         Return True
      End Function

      Private Sub ViewModeChanged(ByVal sender As Object, ByVal e As EventArgs)
         ' The sender must be a Control. Only a view that ended up in edit mode is rebound, so its
         ' edit template is filled with the current data.
         Dim view As Control = DirectCast(sender, Control)
         Diag.Trace(view.ID, e)
         If ControlHelper.InEditMode(view) Then
            view.DataBind()
         End If
      End Sub

      Public Sub EnableViews(ByVal page As Page)
         Diag.Trace(page.Title)
         If m_DataSource Is Nothing Then
            Exit Sub
         End If
         VisitViews(page, AddressOf EnableVisit)
      End Sub

      ''' <summary>
      ''' The result is False if any update during the visit cleared the flag, or when no data
      ''' source was given.
      ''' </summary>
      Public Function SaveViews(ByVal page As Page) As Boolean
         Diag.Trace(page.Title)
         If m_DataSource Is Nothing Then
            Return False
         End If
         m_SaveSuccessful = True
         VisitViews(page, AddressOf SaveVisit, True)
         Return m_SaveSuccessful
      End Function

      ''' <summary>
      ''' Same visit as SaveViews, grids included, but every edited view is left in edit mode and no
      ''' result is reported.
      ''' </summary>
      Public Sub SaveViewsAndContinueEdit(ByVal page As Page)
         Diag.Trace(page.Title)
         If m_DataSource Is Nothing Then
            Exit Sub
         End If
         VisitViews(page, AddressOf SaveAndContinueEditVisit, True)
      End Sub

      Public Sub EditViews(ByVal page As Page)
         Diag.Trace(page.Title)
         If m_DataSource Is Nothing Then
            Exit Sub
         End If
         ' Grids are not visited, so they stay in their current mode.
         VisitViews(page, AddressOf EditVisit)
      End Sub

      Public Sub WireViews(ByVal page As Page)
         Diag.Trace(page.Title)
         If m_DataSource Is Nothing Then
            Exit Sub
         End If
         ' Must run before users switch views into edit mode, since the record locking on
         ' ModeChanging comes only from the handlers attached here.
         VisitViews(page, AddressOf WireEventsVisit, True)
      End Sub

      Public Sub SetGridPageSize(ByVal page As Page)
         Diag.Trace(page.Title)
         If m_DataSource Is Nothing Then
            Exit Sub
         End If
         VisitViews(page, AddressOf SetGridPageSizeVisit, True)
      End Sub


   End Class
End Namespace
