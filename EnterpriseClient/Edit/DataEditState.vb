Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core

Namespace Edit
    ''' <summary>The one implementation of IDataEditState (see EditFacade).</summary>
    Friend Class DataEditState
        Implements IDataEditState

        ''' <summary>
        ''' The session's tree; the constructor registers the state there to get its Index, and
        ''' Forget removes it again by that index.
        ''' </summary>
        Private ReadOnly m_Tree As StateTree
        ''' <summary>
        ''' Nothing only for Root; the constructor reads the parent's object and row for every other
        ''' key, so a non-root state needs a parent.
        ''' </summary>
        Private ReadOnly m_Parent As DataEditState
        ''' <summary>
        ''' Filled by GetChildState and emptied by Close of each child; Forget walks it so that
        ''' closing a state also unregisters everything below it.
        ''' </summary>
        Private ReadOnly m_Children As New List(Of DataEditState)
        ''' <summary>
        ''' Backs the Item property; keys use the dictionary's default string comparer, so names are
        ''' case-sensitive.
        ''' </summary>
        Private ReadOnly m_Bag As New Dictionary(Of String, Object)
        ''' <summary>
        ''' True when this state made its own BusinessObject instead of sharing its parent's; Accept
        ''' then writes it, and Reject then rolls back the whole DataSet.
        ''' </summary>
        Private ReadOnly m_OwnsObject As Boolean
        Private m_BusinessObject As BusinessObject
        Private m_View As DataView
        ''' <summary>
        ''' Cached record row; Row looks it up again by key when it is Nothing or Detached.
        ''' </summary>
        Private m_Row As DataRow

        ''' <summary>Makes the state and loads its data: a List fills the main table, a record its row.</summary>
        Friend Sub New(ByVal tree As StateTree, ByVal parent As DataEditState, ByVal key As DBDataKey)
            m_Tree = tree
            m_Parent = parent
            Me.Key = key
            ' Registered before the Root check, so Root gets an index too; it is the first state a
            ' new tree registers, so it gets 0.
            Index = tree.Register(Me)
            ' Root has no object, view or row, so its BusinessObject, DataView and RowView stay
            ' Nothing.
            If key.TableType = DBTableType.Root Then Return

            ' A child of the same object (names compared ignoring case) shares the parent's object
            ' and DataSet, so its changes stay pending until an owner writes them.
            If parent.m_BusinessObject IsNot Nothing AndAlso String.Equals(parent.m_BusinessObject.ObjectInfo.Name, key.ObjectName, StringComparison.OrdinalIgnoreCase) Then
                m_BusinessObject = parent.m_BusinessObject
            Else
                m_BusinessObject = New BusinessObject(key.ObjectName)
                m_OwnsObject = True
            End If
            ' Lets Forget take the state off the object's list when the state closes.
            m_BusinessObject.States.Add(Me)
            Dim table As DataTable = m_BusinessObject.DataSet.Tables(key.TableName)
            ' Empty filter and sort with CurrentRows: the view holds every current row of the
            ' table and leaves deleted rows out.
            m_View = New DataView(table, "", "", DataViewRowState.CurrentRows)
            If key.TableType = DBTableType.List Then
                m_BusinessObject.ListKey = key.FilterSet
                m_BusinessObject.FillList()
            ElseIf key.IsNewRecord Then
                ' A new record's row is made with the parent's row as its second argument; this is
                ' Nothing when the parent has no row, as for Root.
                m_Row = m_BusinessObject.NewRow(key.TableName, If(parent.RowView Is Nothing, Nothing, parent.RowView.Row), Nothing)
            Else
                ' Only loads data; the row itself is found later, on demand, by the Row property.
                m_BusinessObject.LoadRecord(key.TableName, key.FilterSet)
            End If
        End Sub

        Public ReadOnly Property Key As DBDataKey Implements IDataEditState.Key
        Public ReadOnly Property Index As Integer Implements IDataEditState.Index
        Public Property Url As String Implements IDataEditState.Url

        Public ReadOnly Property BusinessObject As BusinessObject Implements IDataEditState.BusinessObject
            Get
                Return m_BusinessObject
            End Get
        End Property

        Public ReadOnly Property Parent As IDataEditState Implements IDataEditState.Parent
            Get
                Return m_Parent
            End Get
        End Property

        Public ReadOnly Property Children As IDataEditState() Implements IDataEditState.Children
            Get
                Return m_Children.ToArray()
            End Get
        End Property

        Default Public Property Item(ByVal name As String) As Object Implements IDataEditState.Item
            Get
                Dim value As Object = Nothing
                m_Bag.TryGetValue(name, value)
                Return value
            End Get
            Set(ByVal value As Object)
                m_Bag(name) = value
            End Set
        End Property

        Public ReadOnly Property DataView As DataView Implements IDataEditState.DataView
            Get
                Return m_View
            End Get
        End Property

        ''' <summary>The state's record row, found again by key after a refill; Nothing for a List.</summary>
        Friend ReadOnly Property Row As DataRow
            Get
                If Key.TableType = DBTableType.List OrElse m_BusinessObject Is Nothing Then Return Nothing
                ' A new record's key has no values to search by, so its row is only ever the one
                ' NewRow returned.
                If (m_Row Is Nothing OrElse m_Row.RowState = DataRowState.Detached) AndAlso Not Key.IsNewRecord Then
                    m_Row = BusinessObject.FindRow(m_View.Table, Key.FilterSet)
                End If
                Return m_Row
            End Get
        End Property

        Public ReadOnly Property RowView As DataRowView Implements IDataEditState.RowView
            Get
                If m_View Is Nothing Then Return Nothing
                If Key.TableType = DBTableType.List Then Return If(m_View.Count > 0, m_View(0), Nothing)
                Dim r As DataRow = Row
                ' Matches by reference, so this gives Nothing when the row is not in the view, for
                ' example after it was deleted.
                For Each drv As DataRowView In m_View
                    If drv.Row Is r Then Return drv
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>The state's own rows: a List's table rows, or the record's row and the rows below it.</summary>
        Friend Function OwnRows(ByVal includeDeleted As Boolean) As List(Of DataRow)
            Dim result As New List(Of DataRow)
            If Key.TableType = DBTableType.List Then
                ' Reads the table's Rows, not the view, so a List returns deleted rows too
                ' whatever includeDeleted says.
                For Each r As DataRow In m_View.Table.Rows
                    result.Add(r)
                Next
            ElseIf Row IsNot Nothing Then
                result.Add(Row)
                result.AddRange(m_BusinessObject.Descendants(Row, includeDeleted))
            End If
            Return result
        End Function

        Public Function GetChildState(ByVal key As DBDataKey) As IDataEditState Implements IDataEditState.GetChildState
            For Each c As DataEditState In m_Children
                ' IsSameAs ignores EditMode and LookupRelationName, so a key differing only in
                ' those returns the existing child.
                If c.Key.IsSameAs(key) Then Return c
            Next
            Dim state As New DataEditState(m_Tree, Me, key)
            m_Children.Add(state)
            Return state
        End Function

        ''' <summary>Validates the state's new and changed rows (unless SupressValidation), then ends pending edits.</summary>
        Public Sub Save() Implements IDataEditState.Save
            Dim rows As List(Of DataRow) = OwnRows(False)
            If Not m_BusinessObject.SupressValidation Then
                For Each r As DataRow In rows
                    ' Only Added and Modified rows are checked; unchanged and deleted rows pass.
                    If r.RowState <> DataRowState.Added AndAlso r.RowState <> DataRowState.Modified Then Continue For
                    Dim missing As DataColumn = BusinessObject.MissingRequired(r)
                    If missing IsNot Nothing Then
                        ' The error names the state below that holds the failing row, or this
                        ' state when no state below owns it; the first failing row stops the
                        ' check.
                        Throw New StateValidationException(If(FindStateOf(r), Me), String.Format("{0}: the field {1} is required.", r.Table.TableName, missing.ColumnName))
                    End If
                Next
            End If
            For Each r As DataRow In rows
                ' Commits any pending BeginEdit values, which happens only after validation has
                ' passed.
                If r.HasVersion(DataRowVersion.Proposed) Then r.EndEdit()
            Next
        End Sub

        ''' <summary>This state or the state below it whose row is the row.</summary>
        Private Function FindStateOf(ByVal r As DataRow) As DataEditState
            If Row Is r Then Return Me
            For Each c As DataEditState In m_Children
                Dim found As DataEditState = c.FindStateOf(r)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Public Sub PartialAccept() Implements IDataEditState.PartialAccept
            ' Save runs first, so a validation exception stops the write.
            Save()
            m_BusinessObject.Update()
        End Sub

        ''' <summary>After a write, a new record takes the key its row got.</summary>
        Friend Sub AfterWrite()
            ' Once the row has been written, its primary key values replace the empty FilterSet;
            ' the key is no longer a new record, and Row can find the row again by key.
            If Key.IsNewRecord AndAlso m_Row IsNot Nothing AndAlso m_Row.RowState <> DataRowState.Detached Then
                Key.FilterSet = FilterSet.CreateFromPrimaryKey(m_Row)
            End If
        End Sub

        ''' <summary>Writes (when the state owns its object or shares a List's, whose changes are written at
        ''' once) or only saves, then closes the state.</summary>
        Public Sub Accept() Implements IDataEditState.Accept
            ' A state sharing its parent's object writes only when that object serves a List
            ' (ListKey is set); otherwise it saves and leaves the write to the owner.
            If m_OwnsObject OrElse m_BusinessObject.ListKey IsNot Nothing Then
                PartialAccept()
            Else
                Save()
            End If
            Close()
        End Sub

        Public Sub Reject() Implements IDataEditState.Reject
            If m_OwnsObject Then
                ' Owning the object lets the whole DataSet roll back; a shared object keeps other
                ' states' changes, so only this state's rows, deleted ones included, are rejected.
                m_BusinessObject.DataSet.RejectChanges()
            Else
                For Each r As DataRow In OwnRows(True)
                    ' Detached rows are skipped.
                    If r.RowState <> DataRowState.Detached Then r.RejectChanges()
                Next
            End If
            Close()
        End Sub

        ''' <summary>Takes the state and the states below it out of the tree.</summary>
        Private Sub Close()
            ' Root has no parent and is only forgotten, never taken from a list.
            If m_Parent IsNot Nothing Then m_Parent.m_Children.Remove(Me)
            Forget()
        End Sub

        Private Sub Forget()
            ' After this GetStateByIndex returns Nothing for the index.
            m_Tree.States.Remove(Index)
            m_BusinessObject.States.Remove(Me)
            For Each c As DataEditState In m_Children
                c.Forget()
            Next
        End Sub

        Public Function PerformAction(ByVal name As String, ByVal keys() As FilterSet, ByVal additionalParams As FilterSet, ByRef outputParams As FilterSet, ByVal needFlush As Boolean) As IAction Implements IDataEditState.PerformAction
            ' With needFlush the pending changes are validated and written before any function
            ' runs.
            If needFlush Then PartialAccept()
            ' With no key sets given, the function runs once with the session filters.
            If keys Is Nothing Then keys = New FilterSet() {SessionData.ActiveInstance.SessionFilters}
            For Each k As FilterSet In keys
                ' Each key set is copied, so the additions below never change the caller's
                ' FilterSet.
                Dim args As New Dictionary(Of String, Object)(k)
                ' A record's state adds the key values of its row that the key set lacks.
                If Row IsNot Nothing Then
                    ' Row key values only fill names the key set lacks, while additionalParams
                    ' overwrite any name.
                    For Each pair As KeyValuePair(Of String, Object) In FilterSet.CreateFromPrimaryKey(Row)
                        If Not args.ContainsKey(pair.Key) Then args(pair.Key) = pair.Value
                    Next
                End If
                If additionalParams IsNot Nothing Then
                    For Each pair As KeyValuePair(Of String, Object) In additionalParams
                        args(pair.Key) = pair.Value
                    Next
                End If
                Dim result As DataRow = DB.DataAccessor.CallFunction(name, args)
                If result IsNot Nothing Then
                    If outputParams Is Nothing Then outputParams = New FilterSet()
                    For Each c As DataColumn In result.Table.Columns
                        ' With several key sets each result writes into the same outputParams, so
                        ' for a shared column name the last call's value remains.
                        outputParams(c.ColumnName) = result(c)
                    Next
                End If
            Next
            ' The object is refilled once, after all calls.
            m_BusinessObject.Fill(Nothing)
            Return New ActionResult()
        End Function

        ''' <summary>Locks or unlocks the state's rows of the table (its row, or the rows below it).</summary>
        Public Function Lock(ByVal userName As String, ByVal tableName As String, ByVal bLock As Boolean) As Boolean Implements IDataEditState.Lock
            Dim table As DataTable = m_BusinessObject.DataSet.Tables(tableName)
            ' A missing table or missing lock columns count as success without any call.
            If table Is Nothing OrElse Not table.Columns.Contains("LockedBy") OrElse Not table.Columns.Contains("LockTS") Then Return True
            For Each r As DataRow In OwnRows(False)
                ' Added rows are not yet in the database, so they are skipped.
                If r.Table IsNot table OrElse r.RowState = DataRowState.Added Then Continue For
                ' Stops at the first refused row and returns False; rows locked before it stay
                ' locked.
                If Not DB.DataAccessor.Lock(tableName, FilterSet.CreateFromPrimaryKey(r), userName, bLock) Then Return False
                ' Unlocking clears the columns only on rows this user holds.
                If bLock OrElse Convert.ToString(r("LockedBy")) = userName Then
                    ' An unchanged row is accepted again after the lock columns are set, so
                    ' locking does not leave it Modified and due for a write.
                    Dim unchanged As Boolean = r.RowState = DataRowState.Unchanged
                    m_BusinessObject.Quietly(Sub()
                                                 r("LockedBy") = If(bLock, CObj(userName), DBNull.Value)
                                                 r("LockTS") = If(bLock, CObj(DateTime.Now), DBNull.Value)
                                                 If unchanged Then r.AcceptChanges()
                                             End Sub)
                End If
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Always asks for a rebind, because PerformAction refills the object before returning it.
    ''' </summary>
    Friend Class ActionResult
        Implements IAction

        ''' <summary>The object was filled again, so the page binds again.</summary>
        Public ReadOnly Property NeedRebind As Boolean = True Implements IAction.NeedRebind
    End Class
End Namespace
