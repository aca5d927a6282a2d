Imports EnterpriseClient.Edit
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Validation

Namespace Views
    ''' <summary>One bindable view of a state.</summary>
    Public Interface IView
        ReadOnly Property CanDelete As Boolean
        ReadOnly Property CanInsert As Boolean
        ReadOnly Property CanUpdate As Boolean
        ReadOnly Property CanPage As Boolean
        ''' <summary>DataRowView items sorted by the expression; a view that pages returns the rows from
        ''' startRowIndex (maximumRows &lt;= 0: all) and sets totalRowCount.</summary>
        Function ExecuteSelect(ByVal sortExpression As String, ByVal startRowIndex As Integer, ByVal maximumRows As Integer, ByRef totalRowCount As Integer) As IEnumerable
        ''' <summary>A new row; the DataRowView returned is the one the next select enumerates.</summary>
        Function AddNew(ByVal values As IDictionary) As Object
        Function ExecuteDelete(ByVal keys As IDictionary) As Integer
        Function ExecuteUpdate(ByVal keys As IDictionary, ByVal values As IDictionary) As Integer
        ''' <summary>Removes the row the last AddNew made.</summary>
        Sub CancelNew()
        Function ShouldEnableField(ByVal fieldName As String) As Boolean
    End Interface

    Public Class ViewFacade
        Private Sub New()
        End Sub

        ''' <summary>The view of the name (a leading "*" ignored): the state's table, another table of its
        ''' object (rows related to the state's row) or "Table.Relation" (lookup rows, read only).</summary>
        Public Shared Function CreateView(ByVal state As IDataEditState, ByVal viewName As String) As IView
            ' TrimStart strips every leading "*", so "**Orders" and "Orders" name the same view; a
            ' Nothing name throws before any view is built.
            Return New View(state, viewName.TrimStart("*"c))
        End Function
    End Class

    ''' <summary>
    ''' The kind of view is fixed in the constructor from the name alone: the state's own table, a
    ''' list of it, a lookup ("Table.Relation") or another table of the object.
    ''' </summary>
    Friend Class View
        Implements IView

        Private ReadOnly m_State As IDataEditState
        Private ReadOnly m_Name As String
        ''' <summary>
        ''' Any name with a dot counts as a lookup, which makes the view read only and disables
        ''' every field.
        ''' </summary>
        Private ReadOnly m_IsLookup As Boolean
        ''' <summary>
        ''' Matches the state's table name case-insensitively, so "orders" and "Orders" both give
        ''' the own view.
        ''' </summary>
        Private ReadOnly m_IsOwn As Boolean
        ''' <summary>
        ''' The DataRowView that AddNew returned; ExecuteSelect hands this instance back in place of
        ''' a fresh view of the same row.
        ''' </summary>
        Private m_NewRowView As DataRowView

        Public Sub New(ByVal state As IDataEditState, ByVal name As String)
            m_State = state
            m_Name = name
            m_IsLookup = name.Contains(".")
            m_IsOwn = String.Equals(name, state.Key.TableName, StringComparison.OrdinalIgnoreCase)
        End Sub

        Private ReadOnly Property BO As BusinessObject
            Get
                Return m_State.BusinessObject
            End Get
        End Property

        ''' <summary>
        ''' Only own views of a List state page their rows and write through PartialAccept.
        ''' </summary>
        Private ReadOnly Property IsList As Boolean
            Get
                Return m_IsOwn AndAlso m_State.Key.TableType = DBTableType.List
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the state has no current row view, which several callers treat as "no row".
        ''' </summary>
        Private ReadOnly Property StateRow As DataRow
            Get
                Dim drv As DataRowView = m_State.RowView
                Return If(drv Is Nothing, Nothing, drv.Row)
            End Get
        End Property

        ''' <summary>The rows of the view, unsorted.</summary>
        Private Function Rows() As DataView
            ' A list view returns the state's own DataView, so a sort set by ExecuteSelect stays
            ' on the state's view.
            If IsList Then Return m_State.DataView
            If m_IsOwn Then
                Dim r As DataRow = StateRow
                ' With no current row the filter "false" gives an empty view; otherwise a new
                ' DataView over the same table keeps only the row with the state row's primary
                ' key, leaving the state's view unsorted.
                Dim filter As String = If(r Is Nothing, "false", BusinessObject.RowFilter(FilterSet.CreateFromPrimaryKey(r)))
                Return New DataView(m_State.DataView.Table, filter, "", DataViewRowState.CurrentRows)
            End If
            ' With state table Orders, "Customers.X" is read with no parent row, while "Orders.X"
            ' and plain child tables get the rows related to the state's current row.
            If m_IsLookup AndAlso Not m_Name.StartsWith(m_State.Key.TableName & ".", StringComparison.OrdinalIgnoreCase) Then
                Return BO.GetDataView(Nothing, m_Name)
            End If
            Return BO.GetDataView(StateRow, m_Name)
        End Function

        Public ReadOnly Property CanPage As Boolean Implements IView.CanPage
            Get
                Return IsList
            End Get
        End Property

        Public ReadOnly Property CanDelete As Boolean Implements IView.CanDelete
            Get
                ' Lookup views never allow changes, whatever the object's permissions say; the
                ' same rule holds for insert and update below.
                Return Not m_IsLookup AndAlso BO.AccessPermissions.CanDelete
            End Get
        End Property

        Public ReadOnly Property CanInsert As Boolean Implements IView.CanInsert
            Get
                Return Not m_IsLookup AndAlso BO.AccessPermissions.CanInsert
            End Get
        End Property

        Public ReadOnly Property CanUpdate As Boolean Implements IView.CanUpdate
            Get
                Return Not m_IsLookup AndAlso BO.AccessPermissions.CanUpdate
            End Get
        End Property

        Public Function ExecuteSelect(ByVal sortExpression As String, ByVal startRowIndex As Integer, ByVal maximumRows As Integer, ByRef totalRowCount As Integer) As IEnumerable Implements IView.ExecuteSelect
            Dim dv As DataView = Rows()
            ' Nothing keeps the view's current sort, while an empty string clears it.
            If sortExpression IsNot Nothing Then dv.Sort = sortExpression
            Dim first As Integer = 0
            Dim last As Integer = dv.Count - 1
            ' Only list views page; the others return every row and leave totalRowCount untouched.
            ' With 25 rows, start 20 and maximumRows 10, last = Min(24, 29) = 24, so rows 20 to 24
            ' are returned; a start past the end returns none.
            If CanPage Then
                totalRowCount = dv.Count
                first = startRowIndex
                If maximumRows > 0 Then last = Math.Min(last, startRowIndex + maximumRows - 1)
            End If
            Dim result As New List(Of DataRowView)
            For i As Integer = first To last
                Dim drv As DataRowView = dv(i)
                ' Each enumeration of a DataView can yield new DataRowView objects, so the one
                ' handed out by AddNew is substituted to keep the caller's reference valid.
                If m_NewRowView IsNot Nothing AndAlso drv.Row Is m_NewRowView.Row Then drv = m_NewRowView
                result.Add(drv)
            Next
            Return result
        End Function

        Public Function AddNew(ByVal values As IDictionary) As Object Implements IView.AddNew
            ' Own-table rows have no parent; rows of other tables are created below the state's
            ' current row.
            Dim parentRow As DataRow = If(m_IsOwn, Nothing, StateRow)
            Dim row As DataRow = BO.NewRow(m_Name, parentRow, values)
            ' Marked pending so that CancelNew can remove it, and so that an update of this row
            ' can clear the mark.
            BO.PendingNew(m_Name) = row
            ' A list row given initial values is written at once; an insert with no values waits
            ' for the update.
            If IsList AndAlso values IsNot Nothing AndAlso values.Count > 0 Then WriteList()
            ' Scans the view that holds the new row (the state's view or the parent's related
            ' rows) to find its DataRowView.
            For Each drv As DataRowView In If(m_IsOwn, m_State.DataView, BO.GetDataView(parentRow, m_Name))
                If drv.Row Is row Then m_NewRowView = drv
            Next
            Return m_NewRowView
        End Function

        ''' <summary>The row of the keys (the state's row when no keys are given).</summary>
        Private Function FindRow(ByVal keys As IDictionary) As DataRow
            ' With no keys, an own view uses the state's row; other views find none, so delete and
            ' update then return 0.
            If keys Is Nothing OrElse keys.Count = 0 Then Return If(m_IsOwn, StateRow, Nothing)
            Dim key As New Dictionary(Of String, Object)
            For Each entry As DictionaryEntry In keys
                key(CStr(entry.Key)) = entry.Value
            Next
            Return BusinessObject.FindRow(BO.DataSet.Tables(m_Name), key)
        End Function

        Private Sub WriteList()
            ' Changes in views other than a list stay in the dataset and are not written here.
            If IsList Then m_State.PartialAccept()
        End Sub

        Public Function ExecuteDelete(ByVal keys As IDictionary) As Integer Implements IView.ExecuteDelete
            Dim row As DataRow = FindRow(keys)
            If row Is Nothing Then Return 0
            ' A missing row returns 0 before this check; otherwise the view's flag and the row's
            ' own permission must both allow the delete.
            If Not CanDelete OrElse Not BO.AccessPermissions.CanDeleteRow(row) Then Throw New AccessDeniedException("The record cannot be deleted")
            row.Delete()
            WriteList()
            Return 1
        End Function

        Public Function ExecuteUpdate(ByVal keys As IDictionary, ByVal values As IDictionary) As Integer Implements IView.ExecuteUpdate
            Dim row As DataRow = FindRow(keys)
            If row Is Nothing Then Return 0
            ' Every value is converted and checked before any is set, so a bad one leaves the row as it was.
            Dim converted As New Dictionary(Of DataColumn, Object)
            For Each entry As DictionaryEntry In values
                Dim column As DataColumn = row.Table.Columns(CStr(entry.Key))
                If column Is Nothing OrElse Not ShouldEnableField(column.ColumnName) AndAlso Array.IndexOf(row.Table.PrimaryKey, column) < 0 Then Continue For
                Dim value As Object = entry.Value
                ' Nothing and "" both become DBNull, so an emptied input clears the field and
                ' meets the required check below.
                If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then value = DBNull.Value
                Try
                    converted(column) = BusinessObject.ToColumnType(column, value)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                    Throw New ArgumentException(String.Format("'{0}' is not a valid value for {1}.", entry.Value, column.ColumnName))
                End Try
                ' The required-field check is skipped while the object suppresses validation.
                If Not BO.SupressValidation AndAlso TypeOf converted(column) Is DBNull AndAlso BusinessObject.IsRequired(column) Then
                    Throw New ValidationException(String.Format("The field {0} is required.", column.ColumnName))
                End If
            Next
            For Each pair As KeyValuePair(Of DataColumn, Object) In converted
                ' Only changed columns are assigned; Object.Equals treats two boxed 5s, or two
                ' DBNulls, as equal.
                If Not Object.Equals(row(pair.Key), pair.Value) Then row(pair.Key) = pair.Value
            Next
            ' A successful update of the pending new row keeps it, so a later CancelNew no longer
            ' deletes it.
            If BO.PendingNew.ContainsKey(m_Name) AndAlso BO.PendingNew(m_Name) Is row Then BO.PendingNew.Remove(m_Name)
            WriteList()
            Return 1
        End Function

        Public Sub CancelNew() Implements IView.CancelNew
            Dim row As DataRow = Nothing
            If BO.PendingNew.TryGetValue(m_Name, row) Then
                BO.PendingNew.Remove(m_Name)
                ' Only a row still in the Added state is removed; a row already accepted is left
                ' in place.
                If row.RowState = DataRowState.Added Then row.Delete()
            End If
        End Sub

        ''' <summary>False for LockedBy/LockTS, for the key columns of an existing row and in lookup views.</summary>
        Public Function ShouldEnableField(ByVal fieldName As String) As Boolean Implements IView.ShouldEnableField
            ' The lock columns are compared case-sensitively, so "lockedby" is not disabled by
            ' this test.
            If m_IsLookup OrElse fieldName = "LockedBy" OrElse fieldName = "LockTS" Then Return False
            Dim row As DataRow = If(m_IsOwn, StateRow, Nothing)
            ' Without a state row, the view's first row is the sample; an own view with no state
            ' row is empty and so enables the field.
            If row Is Nothing Then
                Dim dv As DataView = Rows()
                If dv.Count > 0 Then row = dv(0).Row
            End If
            ' New rows, empty views and field names the table lacks are all enabled.
            If row Is Nothing OrElse row.RowState = DataRowState.Added OrElse Not row.Table.Columns.Contains(fieldName) Then Return True
            ' For an existing row, only primary-key columns are disabled.
            Return Array.IndexOf(row.Table.PrimaryKey, row.Table.Columns(fieldName)) < 0
        End Function
    End Class
End Namespace
