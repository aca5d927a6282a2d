Imports System.Globalization
Imports System.Text.RegularExpressions
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Util

Namespace Edit
    ''' <summary>The data of one business object: a DataSet with a table per table of the object, filled
    ''' from the database and written back in one transaction. States of the same object share it.</summary>
    Public Class BusinessObject
        ''' <summary>ExtendedProperties flag of a NOT NULL column without a database default.</summary>
        Private Const Required As String = "Required"

        ''' <summary>
        ''' Catalog description of the object's tables, taken from the shared cache. Its table order
        ''' (main table first, each parent before its children) becomes the order of DataSet.Tables.
        ''' </summary>
        Private ReadOnly m_Info As ObjectInfo
        ''' <summary>
        ''' Changes are queued here by OnColumnChanged and ForceChange and drained by OnIdle. The
        ''' same row and column may appear more than once and is then handled once per entry.
        ''' </summary>
        Private ReadOnly m_Pending As New List(Of KeyValuePair(Of DataRow, String))
        ''' <summary>
        ''' In-memory filters keyed by table name, compared case-insensitively; only GetDataView
        ''' applies them.
        ''' </summary>
        Private ReadOnly m_Filters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_Idle As IIdleManager
        ''' <summary>
        ''' True while Quietly runs an action, so ColumnChanged events raised by the object's own
        ''' writes are not queued.
        ''' </summary>
        Private m_Quiet As Boolean

        ''' <summary>The states that use this object (the first one owns it).</summary>
        Friend ReadOnly States As New List(Of DataEditState)
        ''' <summary>The list keys when the object is filled as a list; Nothing otherwise.</summary>
        Friend ListKey As FilterSet
        ''' <summary>The row each table's last AddNew made, until it is updated or cancelled.</summary>
        Friend ReadOnly PendingNew As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Everything is read at construction: the object's tables, their empty schemas and the
        ''' employee's rights. A state made later therefore sees the rights as they were when the
        ''' object was built.
        ''' </summary>
        Friend Sub New(ByVal objectName As String)
            m_Info = DB.DataAccessor.GetObjectInfo(objectName)
            DataSet = New DataSet(m_Info.Name)
            For Each t As TableInfo In m_Info.Tables
                DataSet.Tables.Add(BuildTable(t))
            Next
            ' AccessPermissions reads the current session's employee, so the rights belong to the
            ' session that builds the object.
            AccessPermissions = New AccessPermissions(m_Info.Name)
            ' Without a factory no Idle handler is attached, so queued changes are never drained
            ' and FillLookups never runs.
            If DB.IdleManagerFactory IsNot Nothing Then
                m_Idle = DB.IdleManagerFactory.CreateIdleManager()
                AddHandler m_Idle.Idle, AddressOf OnIdle
            End If
        End Sub

        Public ReadOnly Property DataSet As DataSet
        Public ReadOnly Property AccessPermissions As AccessPermissions
        ''' <summary>
        ''' One instance per object, shared by every state that uses it; FillLookups reports its
        ''' errors into it.
        ''' </summary>
        Public ReadOnly Property DataEventManager As New DataEventManager()
        ''' <summary>
        ''' Read by FillList for the list's search condition.
        ''' </summary>
        Public ReadOnly Property DataPump As New DataPump()
        Public Property SupressValidation As Boolean

        Public ReadOnly Property ObjectInfo As ObjectInfo
            Get
                Return m_Info
            End Get
        End Property

        Private Function BuildTable(ByVal info As TableInfo) As DataTable
            ' WHERE false returns no rows but still gives the adapter the columns and their types.
            Dim table As DataTable = DB.DataAccessor.Query("SELECT * FROM " & DataAccessor.QuoteName(info.Name) & " WHERE false", Nothing)
            table.TableName = info.Name
            ' For each column, r(1) is true for NOT NULL without a default, r(2) is true for a
            ' nextval default (a serial), and r(3) is the default's text.
            Dim cols As DataTable = DB.DataAccessor.Query("SELECT column_name::text, is_nullable = 'NO' AND column_default IS NULL, COALESCE(column_default LIKE 'nextval(%', false), column_default::text " &
                "FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @p0", New Object() {info.Name})
            For Each r As DataRow In cols.Rows
                Dim c As DataColumn = table.Columns(CStr(r(0)))
                c.ExtendedProperties(Required) = CBool(r(1))
                If CBool(r(2)) Then
                    ' Serial columns number new rows -1, -2, ... until the database gives the real value.
                    c.AutoIncrement = True
                    ' Example: two new rows get -1 and -2. Database serials are positive, so the
                    ' temporary values cannot meet a loaded row, and WriteChanges leaves negative
                    ' values out of the INSERT so the database numbers the row.
                    c.AutoIncrementSeed = -1
                    c.AutoIncrementStep = -1
                ElseIf Not TypeOf r(3) Is DBNull Then
                    ' A constant default (false, 0, 'text'::text) fills new rows; an expression is left to the database.
                    Try
                        ' Example: 'open'::character varying loses its cast to become 'open', then
                        ' its quotes to become open, and 0 converts to the column's number type.
                        ' now() cannot be converted to DateTime, so the FormatException is
                        ' swallowed and the column keeps no default.
                        c.DefaultValue = Convert.ChangeType(Regex.Replace(CStr(r(3)), "::[\w ]+$", "").Trim("'"c), c.DataType, CultureInfo.InvariantCulture)
                    Catch ex As FormatException
                    End Try
                End If
            Next
            Dim key As New List(Of DataColumn)
            For Each k As KeyFieldInfo In info.Key
                key.Add(table.Columns(k.Name))
            Next
            ' The primary key lets Fill with PreserveChanges merge loaded rows into existing ones
            ' by key, and lets Rows.Find work. A table without a key gets an empty key, and Fill
            ' then appends rows.
            table.PrimaryKey = key.ToArray()
            ' Every table reports its column changes into m_Pending unless the change is made
            ' inside Quietly.
            AddHandler table.ColumnChanged, AddressOf OnColumnChanged
            Return table
        End Function

#Region "Filling"
        ''' <summary>Fills the list again (session filters, list keys, DataPump.SearchExpr) and reloads the
        ''' records of the object's states; pending changes of reloaded rows are kept.</summary>
        Public Sub Fill(ByVal arg As Object)
            ' ListKey is set only when the object serves as a list; record states reload their own
            ' rows either way.
            If ListKey IsNot Nothing Then FillList()
            For Each s As DataEditState In States.ToArray()
                ' New records are skipped because they have no database row yet, and list states
                ' are covered by FillList.
                If s.Key.TableType <> DBTableType.List AndAlso Not s.Key.IsNewRecord Then LoadRecord(s.Key.TableName, s.Key.FilterSet)
            Next
        End Sub

        Friend Sub FillList()
            ' The list is always the first table, which is the object's main table.
            Dim table As DataTable = DataSet.Tables(0)
            Dim filter As New Dictionary(Of String, Object)
            For Each pair As KeyValuePair(Of String, Object) In SessionData.ActiveInstance.SessionFilters
                If table.Columns.Contains(pair.Key) Then filter(pair.Key) = pair.Value
            Next
            ' List keys are added after the session filters, so a list key overrides a session
            ' filter on the same column.
            For Each pair As KeyValuePair(Of String, Object) In ListKey
                filter(pair.Key) = pair.Value
            Next
            Dim params As New List(Of Object)
            ' Example: a session filter CompanyID C1 and a list key DivisionID D1 give "CompanyID"
            ' = @p0 AND "DivisionID" = @p1. An empty filter gives true.
            Dim where As String = DataAccessor.KeyCondition(Typed(table, filter), params)
            ' ToSql appends its values to the same list, so its parameter numbers follow those of
            ' the key condition.
            If DataPump.SearchExpr IsNot Nothing Then where &= " AND (" & DataPump.SearchExpr.ToSql(params) & ")"
            Quietly(Sub()
                        ' Rows with pending changes stay (an open record form may share them).
                        For Each r As DataRow In table.Select("", "", DataViewRowState.Unchanged)
                            table.Rows.Remove(r)
                        Next
                        ' Rows are ordered by the primary key, or by the first column when the
                        ' table has no key.
                        DB.DataAccessor.Fill(table, String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {2}", DataAccessor.QuoteName(table.TableName), where, KeyOrder(table)), params)
                    End Sub)
        End Sub

        ''' <summary>Loads the row of the key and, below it, the related rows of the object's other tables.</summary>
        Friend Sub LoadRecord(ByVal tableName As String, ByVal key As IDictionary(Of String, Object))
            Dim table As DataTable = DataSet.Tables(tableName)
            ' Values are converted to the column types first, so the parameters and the in-memory
            ' match in FindRows compare like with like. For example, a key "42" given as text
            ' matches an Int32 column.
            Dim typedKey As Dictionary(Of String, Object) = Typed(table, key)
            Dim params As New List(Of Object)
            Quietly(Sub() DB.DataAccessor.Fill(table, String.Format("SELECT * FROM {0} WHERE {1}", DataAccessor.QuoteName(tableName), DataAccessor.KeyCondition(typedKey, params)), params))
            ' Children are loaded for each loaded, non-deleted row. The recursion follows
            ' ParentTable links, which form a tree because the catalog walk queues each table
            ' once, under a parent queued earlier.
            For Each row As DataRow In FindRows(table, typedKey, False)
                For Each child As TableInfo In ChildTables(tableName)
                    LoadRecord(child.Name, ParentValues(child, row))
                Next
            Next
        End Sub

        Private Shared Function KeyOrder(ByVal table As DataTable) As String
            Dim names As New List(Of String)
            For Each c As DataColumn In table.PrimaryKey
                names.Add(DataAccessor.QuoteName(c.ColumnName))
            Next
            ' ORDER BY 1 sorts by the first column when the table has no key.
            Return If(names.Count = 0, "1", String.Join(", ", names))
        End Function
#End Region

#Region "Rows"
        ''' <summary>The value converted to the column's type (DBNull for Nothing).</summary>
        Friend Shared Function ToColumnType(ByVal column As DataColumn, ByVal value As Object) As Object
            ' Nothing and DBNull both become DBNull, so callers can pass either for an empty
            ' value.
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If value.GetType() Is column.DataType Then Return value
            ' Values are converted with the current culture, so under de-DE the text 1,5 becomes
            ' Decimal 1.5. Text that does not fit the type makes ChangeType throw.
            Return Convert.ChangeType(value, column.DataType, CultureInfo.CurrentCulture)
        End Function

        Private Shared Function Typed(ByVal table As DataTable, ByVal values As IDictionary(Of String, Object)) As Dictionary(Of String, Object)
            Dim result As New Dictionary(Of String, Object)
            For Each pair As KeyValuePair(Of String, Object) In values
                ' Each key must name a column of the table.
                result(pair.Key) = ToColumnType(table.Columns(pair.Key), pair.Value)
            Next
            Return result
        End Function

        ''' <summary>Rows of the table whose columns equal every value (deleted rows by their original values).</summary>
        Friend Shared Function FindRows(ByVal table As DataTable, ByVal values As IDictionary(Of String, Object), ByVal includeDeleted As Boolean) As List(Of DataRow)
            Dim result As New List(Of DataRow)
            For Each row As DataRow In table.Rows
                ' A deleted row has no current version, so it is matched by its original values,
                ' and only when includeDeleted is set.
                Dim deleted As Boolean = row.RowState = DataRowState.Deleted
                If deleted AndAlso Not includeDeleted Then Continue For
                If DataHelper.Matches(row, values, If(deleted, DataRowVersion.Original, DataRowVersion.Current)) Then result.Add(row)
            Next
            Return result
        End Function

        Friend Shared Function FindRow(ByVal table As DataTable, ByVal values As IDictionary(Of String, Object)) As DataRow
            Dim rows As List(Of DataRow) = FindRows(table, values, False)
            ' Returns the first match in table order, or Nothing when no row matches.
            Return If(rows.Count = 0, Nothing, rows(0))
        End Function

        Private Function ChildTables(ByVal tableName As String) As List(Of TableInfo)
            Dim result As New List(Of TableInfo)
            For Each t As TableInfo In m_Info.Tables
                ' Finds direct children only; Descendants and LoadRecord recurse for deeper
                ' levels.
                If String.Equals(t.ParentTable, tableName, StringComparison.OrdinalIgnoreCase) Then result.Add(t)
            Next
            Return result
        End Function

        ''' <summary>The child table's parent columns with the values of the parent row.</summary>
        Private Shared Function ParentValues(ByVal child As TableInfo, ByVal parentRow As DataRow) As Dictionary(Of String, Object)
            ' A deleted parent has only original values, so these are used and its children can
            ' still be found.
            Dim version As DataRowVersion = If(parentRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
            Dim values As New Dictionary(Of String, Object)
            For i As Integer = 0 To child.ParentColumns.Length - 1
                ' Example: child ParentColumns {OrderID} and ParentKeyColumns {ID} with parent ID
                ' 7 give {OrderID: 7}.
                values(child.ParentColumns(i)) = parentRow(child.ParentKeyColumns(i), version)
            Next
            Return values
        End Function

        ''' <summary>The rows below the row in the object's other tables, recursively.</summary>
        Friend Function Descendants(ByVal row As DataRow, ByVal includeDeleted As Boolean) As List(Of DataRow)
            Dim result As New List(Of DataRow)
            For Each child As TableInfo In ChildTables(row.Table.TableName)
                ' The walk is depth first: each child row is followed at once by its own
                ' descendants.
                For Each r As DataRow In FindRows(DataSet.Tables(child.Name), ParentValues(child, row), includeDeleted)
                    result.Add(r)
                    result.AddRange(Descendants(r, includeDeleted))
                Next
            Next
            Return result
        End Function

        ''' <summary>A new row of the table with the session filters' values and the parent row's key.</summary>
        Friend Function NewRow(ByVal tableName As String, ByVal parentRow As DataRow, ByVal values As IDictionary) As DataRow
            Dim table As DataTable = DataSet.Tables(tableName)
            Dim row As DataRow = table.NewRow()
            ' Runs quietly, so the values set here are not queued as user changes for the idle
            ' lookups.
            Quietly(Sub()
                        ' Values are assigned in this order: session filters, then the parent's
                        ' key, then the caller's values. A later source therefore overrides an
                        ' earlier one for the same column.
                        For Each pair As KeyValuePair(Of String, Object) In SessionData.ActiveInstance.SessionFilters
                            If table.Columns.Contains(pair.Key) Then row(pair.Key) = pair.Value
                        Next
                        Dim info As TableInfo = m_Info.GetTableInfo(tableName)
                        ' The parent row gives values only when it belongs to the table's parent
                        ' table; any other row is ignored.
                        If parentRow IsNot Nothing AndAlso String.Equals(info.ParentTable, parentRow.Table.TableName, StringComparison.OrdinalIgnoreCase) Then
                            For Each pair As KeyValuePair(Of String, Object) In ParentValues(info, parentRow)
                                row(pair.Key) = pair.Value
                            Next
                        End If
                        If values IsNot Nothing Then
                            For Each entry As DictionaryEntry In values
                                ' Keys that name no column of the table are ignored; the others
                                ' are converted by ToColumnType.
                                If table.Columns.Contains(CStr(entry.Key)) Then row(CStr(entry.Key)) = ToColumnType(table.Columns(CStr(entry.Key)), entry.Value)
                            Next
                        End If
                        ' A serial column already holds its next negative number from NewRow. Add
                        ' throws a ConstraintException when the key duplicates a row already
                        ' present.
                        table.Rows.Add(row)
                    End Sub)
            Return row
        End Function

        ''' <summary>True for a NOT NULL column without a database default.</summary>
        Friend Shared Function IsRequired(ByVal column As DataColumn) As Boolean
            ' Columns without the flag count as not required.
            Return CBool(If(column.ExtendedProperties(Required), False))
        End Function

        ''' <summary>The first NOT NULL column (without a database default) the row leaves empty, or Nothing.</summary>
        Friend Shared Function MissingRequired(ByVal row As DataRow) As DataColumn
            For Each c As DataColumn In row.Table.Columns
                ' Empty text counts as missing, and the first such column in column order is
                ' returned.
                If IsRequired(c) AndAlso (TypeOf row(c) Is DBNull OrElse Convert.ToString(row(c)) = "") Then Return c
            Next
            Return Nothing
        End Function

        ''' <summary>RowFilter text matching every value: [Column] = literal AND ...</summary>
        Friend Shared Function RowFilter(ByVal values As IDictionary(Of String, Object)) As String
            Dim parts As New List(Of String)
            For Each pair As KeyValuePair(Of String, Object) In values
                If pair.Value Is Nothing OrElse TypeOf pair.Value Is DBNull Then
                    ' A null value becomes an IS NULL test rather than a comparison with a
                    ' literal.
                    parts.Add(New QField(pair.Key).ToString() & " IS NULL")
                Else
                    parts.Add(New QEquals(New QField(pair.Key), New QValue(pair.Value)).ToString())
                End If
            Next
            ' An empty dictionary gives an empty string, which DataView takes as no filter.
            Return String.Join(" AND ", parts)
        End Function
#End Region

#Region "Views"
        ''' <summary>Rows related to the row: a table of the object (its rows below the row, with the table's
        ''' search filter) or "Table.Relation" (the lookup rows for the row).</summary>
        Public Function GetDataView(ByVal row As DataRow, ByVal viewName As String) As DataView
            Dim dot As Integer = viewName.IndexOf("."c)
            ' A dotted name such as Orders.Customers_Via_CustomerID selects a lookup view instead
            ' of a table of the object.
            If dot >= 0 Then Return LookupView(row, viewName.Substring(0, dot), viewName.Substring(dot + 1))
            Dim table As DataTable = DataSet.Tables(viewName)
            Dim info As TableInfo = m_Info.GetTableInfo(viewName)
            Dim filters As New List(Of String)
            ' The parent condition is added only for a row of the table's parent table. Otherwise,
            ' and when row is Nothing, the view shows all rows of the table.
            If row IsNot Nothing AndAlso String.Equals(info.ParentTable, row.Table.TableName, StringComparison.OrdinalIgnoreCase) Then
                filters.Add(RowFilter(ParentValues(info, row)))
            End If
            ' The stored filter is put in parentheses so an OR inside it cannot merge with the
            ' parent condition.
            If m_Filters.ContainsKey(viewName) Then filters.Add("(" & m_Filters(viewName) & ")")
            ' CurrentRows hides deleted rows and shows the current values of modified ones.
            Return New DataView(table, String.Join(" AND ", filters), "", DataViewRowState.CurrentRows)
        End Function

        ''' <summary>The rows of the relation's target matching the row on every relation column but the last.</summary>
        Friend Function LookupView(ByVal row As DataRow, ByVal tableName As String, ByVal relationName As String) As DataView
            Dim l As LookupInfo = m_Info.GetTableInfo(tableName).GetLookup(relationName)
            Dim cond As New Dictionary(Of String, Object)
            ' Without a row no condition is built, KeyCondition returns true, and the whole target
            ' table is read.
            If row IsNot Nothing Then
                ' Every relation column but the last narrows the candidates; the last is the one
                ' being chosen. Example: columns {CompanyID, CustomerID} give the target rows with
                ' the row's CompanyID, sorted by the target column paired with CustomerID.
                For i As Integer = 0 To l.Columns.Length - 2
                    cond(l.TargetColumns(i)) = row(l.Columns(i))
                Next
            End If
            Dim params As New List(Of Object)
            Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {2}", DataAccessor.QuoteName(l.TargetTable),
                DataAccessor.KeyCondition(cond, params), DataAccessor.QuoteName(l.TargetColumns(l.TargetColumns.Length - 1)))
            ' Each call queries the database, and the view's table is new rather than part of
            ' DataSet.
            Dim result As DataTable = DB.DataAccessor.Query(sql, params)
            result.TableName = l.TargetTable
            Return result.DefaultView
        End Function

        ''' <summary>Filters the rows of the table's views in memory (DataView RowFilter form); Nothing clears.</summary>
        Public Sub FilterTable(ByVal tableName As String, ByVal filter As String)
            ' An empty string or Nothing removes the table's filter.
            If String.IsNullOrEmpty(filter) Then
                m_Filters.Remove(tableName)
            Else
                m_Filters(tableName) = filter
            End If
        End Sub
#End Region

#Region "Writing"
        ''' <summary>Writes every change of the DataSet to the database in one transaction; new rows need
        ''' the object's insert right and changed rows its update right.</summary>
        Friend Sub Update()
            For Each table As DataTable In DataSet.Tables
                ' AndAlso binds tighter than OrElse, so this reads as (no insert right and added
                ' rows) or (no update right and modified rows). The check covers every table
                ' before anything is written.
                If Not AccessPermissions.CanInsert AndAlso table.Select("", "", DataViewRowState.Added).Length > 0 OrElse
                   Not AccessPermissions.CanUpdate AndAlso table.Select("", "", DataViewRowState.ModifiedCurrent).Length > 0 Then
                    Throw New AccessDeniedException("You have no access permissions to save these changes.")
                End If
            Next
            ' WriteChanges runs inside one transaction. If it throws, the transaction is not
            ' committed and AcceptChanges below is not reached, so the rows keep their pending
            ' state.
            DB.DataAccessor.Write(AddressOf WriteChanges)
            ' Changes are accepted only after the commit, which removes deleted rows and turns
            ' added or modified rows into unchanged ones.
            Quietly(AddressOf DataSet.AcceptChanges)
            For Each s As DataEditState In States
                ' Each state of the object is told, including states that made no change.
                s.AfterWrite()
            Next
        End Sub

        Private Shared Function IsLockColumn(ByVal name As String) As Boolean
            Return name = "LockedBy" OrElse name = "LockTS"
        End Function

        Private Sub WriteChanges(ByVal w As DataAccessor.DbWriter)
            ' Deletes run from the last table to the first. Since parents are ordered before
            ' children, child rows are deleted before the parents they refer to.
            For i As Integer = DataSet.Tables.Count - 1 To 0 Step -1
                Dim table As DataTable = DataSet.Tables(i)
                For Each row As DataRow In table.Rows
                    If row.RowState = DataRowState.Deleted Then
                        Dim params As New List(Of Object)
                        w.Execute(String.Format("DELETE FROM {0} WHERE {1}", DataAccessor.QuoteName(table.TableName), KeyWhere(row, params)), params)
                    End If
                Next
            Next
            ' Inserts and updates run from the first table to the last. A parent is therefore
            ' inserted, and its real key copied into its children by TakeInserted, before those
            ' children are written.
            For Each table As DataTable In DataSet.Tables
                ' Unchanged and deleted rows are not selected, and the Select result is copied
                ' into a list before the loop.
                For Each row As DataRow In New List(Of DataRow)(table.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent))
                    Dim params As New List(Of Object)
                    Dim names As New List(Of String)
                    Dim values As New List(Of String)
                    For Each c As DataColumn In table.Columns
                        Dim v As Object = row(c)
                        ' Lock columns are never written here. For an insert, null values and
                        ' temporary negative serial numbers are left out so the database applies
                        ' its defaults and sequences. An update writes every other column, nulls
                        ' included.
                        If IsLockColumn(c.ColumnName) OrElse (row.RowState = DataRowState.Added AndAlso (TypeOf v Is DBNull OrElse (c.AutoIncrement AndAlso Convert.ToInt64(v) < 0))) Then Continue For
                        names.Add(DataAccessor.QuoteName(c.ColumnName))
                        values.Add("@p" & params.Count)
                        params.Add(v)
                    Next
                    If row.RowState = DataRowState.Added Then
                        ' RETURNING * gives back the row as stored, with serial numbers and
                        ' defaults filled in.
                        Dim result As DataTable = w.Execute(String.Format("INSERT INTO {0} ({1}) VALUES ({2}) RETURNING *", DataAccessor.QuoteName(table.TableName),
                            String.Join(", ", names), String.Join(", ", values)), params)
                        TakeInserted(row, result.Rows(0))
                    Else
                        Dim sets As New List(Of String)
                        For n As Integer = 0 To names.Count - 1
                            sets.Add(names(n) & " = " & values(n))
                        Next
                        ' KeyWhere appends its values after the SET values, so its @p numbers
                        ' continue from them. It uses the original key, so an edited key still
                        ' finds the stored row.
                        w.Execute(String.Format("UPDATE {0} SET {1} WHERE {2}", DataAccessor.QuoteName(table.TableName), String.Join(", ", sets), KeyWhere(row, params)), params)
                    End If
                Next
            Next
        End Sub

        Private Shared Function KeyWhere(ByVal row As DataRow, ByVal params As List(Of Object)) As String
            Dim key As New Dictionary(Of String, Object)
            For Each c As DataColumn In row.Table.PrimaryKey
                ' The original version exists for both deleted and modified rows and holds the key
                ' as the database has it.
                key(c.ColumnName) = row(c, DataRowVersion.Original)
            Next
            Return DataAccessor.KeyCondition(key, params)
        End Function

        ''' <summary>Takes the values the database gave an inserted row (serial numbers, defaults) and
        ''' carries a changed key into the rows below it.</summary>
        Private Sub TakeInserted(ByVal row As DataRow, ByVal inserted As DataRow)
            Dim children As New List(Of KeyValuePair(Of TableInfo, List(Of DataRow)))
            For Each child As TableInfo In ChildTables(row.Table.TableName)
                ' Children are found before the row changes, by the parent's temporary key.
                ' Example: an order inserted as -1 has lines with OrderID -1, and once the
                ' database returns 57, those lines are set to 57.
                children.Add(New KeyValuePair(Of TableInfo, List(Of DataRow))(child, FindRows(DataSet.Tables(child.Name), ParentValues(child, row), False)))
            Next
            Quietly(Sub()
                        For Each c As DataColumn In row.Table.Columns
                            ' Only differing values are written; columns that already match are
                            ' left untouched.
                            If inserted.Table.Columns.Contains(c.ColumnName) AndAlso Not Object.Equals(row(c), inserted(c.ColumnName)) Then row(c) = inserted(c.ColumnName)
                        Next
                        For Each pair As KeyValuePair(Of TableInfo, List(Of DataRow)) In children
                            For Each r As DataRow In pair.Value
                                For Each v As KeyValuePair(Of String, Object) In ParentValues(pair.Key, row)
                                    r(v.Key) = v.Value
                                Next
                            Next
                        Next
                    End Sub)
        End Sub
#End Region

#Region "Actions and idle"
        ''' <summary>True when the database has a function of that name.</summary>
        Public Function IsDBAction(ByVal actionName As String) As Boolean
            ' GetFunctionArguments returns Nothing only when no visible function has the name, so
            ' a function without arguments still counts.
            Return DB.DataAccessor.GetFunctionArguments(actionName) IsNot Nothing
        End Function

        ''' <summary>Marks a field changed so its handlers run on Idle; a Boolean field is flipped.</summary>
        Public Sub ForceChange(ByVal row As DataRow, ByVal fieldName As String)
            Dim v As Object = row(fieldName)
            ' Flipping a Boolean raises ColumnChanged, which queues the change; Nothing or DBNull
            ' becomes True. Other types are queued directly without changing the value.
            If row.Table.Columns(fieldName).DataType Is GetType(Boolean) Then
                row(fieldName) = Not (TypeOf v Is Boolean AndAlso CBool(v))
            Else
                m_Pending.Add(New KeyValuePair(Of DataRow, String)(row, fieldName))
            End If
        End Sub

        ''' <summary>Runs the action without idle handling of its own writes.</summary>
        Friend Sub Quietly(ByVal action As Action)
            ' The previous flag is restored rather than cleared, so a nested Quietly call leaves
            ' the outer one quiet. Finally restores it even when the action throws.
            Dim was As Boolean = m_Quiet
            m_Quiet = True
            Try
                action()
            Finally
                m_Quiet = was
            End Try
        End Sub

        Private Sub OnColumnChanged(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
            ' Raised by every table of the DataSet for each column write, including writes made by
            ' the host.
            If Not m_Quiet Then m_Pending.Add(New KeyValuePair(Of DataRow, String)(e.Row, e.Column.ColumnName))
        End Sub

        Private Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
            ' The queue is copied and cleared before processing, so anything queued meanwhile
            ' waits for the next Idle.
            Dim work As KeyValuePair(Of DataRow, String)() = m_Pending.ToArray()
            m_Pending.Clear()
            For Each change As KeyValuePair(Of DataRow, String) In work
                ' Rows removed or deleted since the change are skipped, because a deleted row's
                ' current values cannot be read.
                If change.Key.RowState <> DataRowState.Detached AndAlso change.Key.RowState <> DataRowState.Deleted Then FillLookups(change.Key, change.Value)
            Next
        End Sub

        ''' <summary>For a lookup relation ending in the column, copies the looked-up row's other columns
        ''' that the row also has; a value without a matching row adds an error.</summary>
        Private Sub FillLookups(ByVal row As DataRow, ByVal column As String)
            Dim info As TableInfo = m_Info.GetTableInfo(row.Table.TableName)
            Dim value As Object = row(column)
            ' An empty value fills nothing and reports no error.
            If TypeOf value Is DBNull OrElse Convert.ToString(value) = "" Then Return
            For Each l As LookupInfo In info.Lookups
                ' Only relations whose last column is the changed column are looked up, and a
                ' column that ends several relations looks up each of them.
                If l.Columns(l.Columns.Length - 1) <> column Then Continue For
                ' LookupView reads the candidate rows from the database, narrowed by the row's
                ' other relation columns.
                Dim found As DataTable = LookupView(row, row.Table.TableName, l.Name).Table
                ' Example: when CustomerID changes to C1, the candidate whose last relation target
                ' column equals C1 is taken.
                Dim target As DataRow = FindRow(found, New Dictionary(Of String, Object) From {{l.TargetColumns(l.TargetColumns.Length - 1), value}})
                If target Is Nothing Then
                    ' Each missing value adds one message, which stays until CheckAndClearErrors.
                    DataEventManager.AddError(String.Format("{0} '{1}' does not exist.", column, value))
                    Continue For
                End If
                Quietly(Sub()
                            For Each c As DataColumn In found.Columns
                                ' Only columns with the same name are copied. The relation's
                                ' target columns and the row's primary key are left out, so the
                                ' chosen value and the row's identity are never overwritten.
                                If row.Table.Columns.Contains(c.ColumnName) AndAlso Array.IndexOf(l.TargetColumns, c.ColumnName) < 0 AndAlso
                                   Array.IndexOf(row.Table.PrimaryKey, row.Table.Columns(c.ColumnName)) < 0 Then
                                    row(c.ColumnName) = target(c)
                                End If
                            Next
                        End Sub)
            Next
        End Sub
#End Region
    End Class

    ''' <summary>The employee's rights on the object (AccessPermissions) and on single rows (locks).</summary>
    Public Class AccessPermissions
        Private ReadOnly m_Employee As String

        Friend Sub New(ByVal objectName As String)
            ' The employee is read once, and later lock checks use this value even if the
            ' session's user changes.
            m_Employee = SessionData.ActiveInstance.EmployeeID
            Dim t As DataTable = DB.DataAccessor.Query("SELECT ""CanInsert"", ""CanUpdate"", ""CanDelete"" FROM ""AccessPermissions"" WHERE ""EmployeeID"" = @p0 AND ""ObjectName"" = @p1",
                                                     New Object() {m_Employee, objectName})
            ' Without a row, all three rights stay False. This includes a signed-out session,
            ' whose EmployeeID is Nothing and binds as NULL.
            If t.Rows.Count > 0 Then
                CanInsert = CBool(t.Rows(0)(0))
                CanUpdate = CBool(t.Rows(0)(1))
                CanDelete = CBool(t.Rows(0)(2))
            End If
        End Sub

        Public ReadOnly Property CanInsert As Boolean
        Public ReadOnly Property CanUpdate As Boolean
        Public ReadOnly Property CanDelete As Boolean

        ''' <summary>False for a row locked by another user.</summary>
        Public Function CanUpdateRow(ByVal row As DataRow) As Boolean
            ' A row may be updated when its table has no LockedBy column, when it is unlocked, or
            ' when it is locked by this employee.
            Return Not row.Table.Columns.Contains("LockedBy") OrElse TypeOf row("LockedBy") Is DBNull OrElse CStr(row("LockedBy")) = m_Employee
        End Function

        Public Function CanDeleteRow(ByVal row As DataRow) As Boolean
            ' Deleting follows the same lock rule; the object-level right is the separate
            ' CanDelete property.
            Return CanUpdateRow(row)
        End Function
    End Class

    ''' <summary>Messages of the field handlers run on Idle.</summary>
    Public Class DataEventManager
        ''' <summary>
        ''' Messages collect until read, and nothing else removes them.
        ''' </summary>
        Private ReadOnly m_Errors As New List(Of String)

        Friend Sub AddError(ByVal message As String)
            m_Errors.Add(message)
        End Sub

        ''' <summary>The messages collected so far (empty when none), cleared.</summary>
        Public Function CheckAndClearErrors() As String()
            ' Each message is returned only once, because the list is cleared after copying.
            Dim result As String() = m_Errors.ToArray()
            m_Errors.Clear()
            Return result
        End Function
    End Class

    ''' <summary>What the next list fill searches for.</summary>
    Public Class DataPump
        ''' <summary>
        ''' When this is Nothing, FillList adds no search condition; otherwise its ToSql text is
        ''' ANDed to the list's key condition.
        ''' </summary>
        Public Property SearchExpr As QExpr
    End Class
End Namespace
