' Adapts an IView to ASP.NET data binding for the DBDataSource that owns it. The Can flags are
' read from the view, and select, insert, update and delete are handed to it. Every call goes to
' whatever view is current, and the View property can swap that view between calls. Paged selects
' ask the view for one row beyond the page. A delete refused with AccessDeniedException is shown
' as an alert on the owner's page rather than thrown.
Imports EnterpriseCommon.Security
Imports EnterpriseClient.Views
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Core

   Public Class DBDataSourceView
      Inherits DataSourceView

      ''' <summary>
      ''' The owner is used only for its Page, which is where a refused delete shows its alert.
      ''' </summary>
      Private m_Owner As DBDataSource
      Private m_View As IView

      Public Sub New(ByVal owner As DBDataSource, ByVal name As String, ByVal view As IView)
         MyBase.New(owner, name)
         m_Owner = owner
         m_View = view
      End Sub

      Public Property View() As IView
         Get
            Return m_View
         End Get
         Set(ByVal value As IView)
            m_View = value
         End Set
      End Property

      Public Overrides ReadOnly Property CanDelete() As Boolean
         Get
            Return m_View.CanDelete
         End Get
      End Property

      Public Overrides ReadOnly Property CanInsert() As Boolean
         Get
            Return m_View.CanInsert
         End Get
      End Property

      Public Overrides ReadOnly Property CanUpdate() As Boolean
         Get
            Return m_View.CanUpdate
         End Get
      End Property

      Public Overrides ReadOnly Property CanPage() As Boolean
         Get
            Return m_View.CanPage
         End Get
      End Property

      ''' <summary>
      ''' The total row count is reported as available exactly when the view pages, so it switches
      ''' on and off together with CanPage; ExecuteSelect likewise adds both capabilities together.
      ''' </summary>
      Public Overrides ReadOnly Property CanRetrieveTotalRowCount() As Boolean
         Get
            Return m_View.CanPage
         End Get
      End Property

      Protected Overrides Function ExecuteSelect( _
          ByVal selectArgs As DataSourceSelectArguments) As System.Collections.IEnumerable

         If CanPage Then
            selectArgs.AddSupportedCapabilities(DataSourceCapabilities.Page)
            selectArgs.AddSupportedCapabilities(DataSourceCapabilities.RetrieveTotalRowCount)
         End If

         ' One row more than MaximumRows is requested, e.g. 11 rows for a page of 10; a grid that
         ' does not page (MaximumRows 0) asks for 0, all rows.
         Return m_View.ExecuteSelect( _
            selectArgs.SortExpression, _
            selectArgs.StartRowIndex, _
            selectArgs.MaximumRows + Math.Sign(selectArgs.MaximumRows), _
            selectArgs.TotalRowCount)
      End Function

      Protected Overrides Function ExecuteInsert( _
         ByVal values As System.Collections.IDictionary) As Integer

         ' Whatever AddNew does, one inserted row is always reported.
         m_View.AddNew(values)
         Return 1
      End Function

      Protected Overrides Function ExecuteDelete(ByVal keys As System.Collections.IDictionary, ByVal values As System.Collections.IDictionary) As Integer
         Try
            ' On AccessDeniedException the alert is shown and the function falls through to the
            ' Integer default, so 0 rows are reported deleted; any other exception still
            ' propagates.
            Return m_View.ExecuteDelete(keys)
         Catch e As AccessDeniedException
            OnLoadActions.Alert(m_Owner.Page, "The record cannot be deleted")
         End Try
      End Function

      Protected Overrides Function ExecuteUpdate( _
         ByVal keys As System.Collections.IDictionary, _
         ByVal values As System.Collections.IDictionary, _
         ByVal oldValues As System.Collections.IDictionary) As Integer

         ' oldValues is not passed on; the view gets only the keys and the new values.
         Return m_View.ExecuteUpdate(keys, values)
      End Function

   End Class

End Namespace
