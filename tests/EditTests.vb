Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Validation
Imports Xunit

''' <summary>Edit states, business objects and views against the example database (employees admin, clerk).</summary>
Public Class EditTests
    ''' <summary>
    ''' Runs the query and reads its first cell as an Integer, as a count(*) gives.
    ''' </summary>
    Private Shared Function Count(ByVal sql As String, ByVal ParamArray values As Object()) As Integer
        Return CInt(DB.DataAccessor.Query(sql, values).Rows(0)(0))
    End Function

    Private Shared Function OpenOrder(ByVal user As String, ByVal orderNumber As Object, Optional ByVal type As DBTableType = DBTableType.Detail) As IDataEditState
        Web.NewSession(user)
        Dim key As New DBDataKey("OrderHeader", "OrderHeader", type, False, EditMode.View)
        If orderNumber IsNot Nothing Then
            For Each pair In SessionData.ActiveInstance.SessionFilters
                key.FilterSet(pair.Key) = pair.Value
            Next
            key.FilterSet("OrderNumber") = orderNumber
        End If
        Return EditFacade.Root.GetChildState(key)
    End Function

    ''' <summary>A stand-in for the host's idle managers: Signal raises Idle on every manager made.</summary>
    Private Class IdleStandIn
        Implements IIdleManagerFactory, IIdleManager
        Public Event Idle As EventHandler Implements IIdleManager.Idle
        Public Function CreateIdleManager() As IIdleManager Implements IIdleManagerFactory.CreateIdleManager
            ' Returns itself, so every manager the code under test makes is this one object, and
            ' Signal reaches all their Idle handlers.
            Return Me
        End Function
        Public Sub Signal()
            RaiseEvent Idle(Me, EventArgs.Empty)
        End Sub
    End Class

    <Fact>
    Public Sub ListStateHasTheDepartmentsRowsPagedAtTheSource()
        Dim list = OpenOrder("admin", Nothing, DBTableType.List)
        ' The admin's session filters hold department SALES, so the list should hold exactly that
        ' department's orders.
        Dim expected = Count("SELECT count(*) FROM ""OrderHeader"" WHERE ""DepartmentID"" = 'SALES'")
        Assert.Equal(expected, list.DataView.Count)
        Assert.Same(list, EditFacade.GetStateByIndex(list.Index))
        Assert.Same(list, EditFacade.Root.GetChildState(New DBDataKey("OrderHeader", "OrderHeader", DBTableType.List, False, EditMode.View)))
        ' An index that belongs to no open state gives Nothing.
        Assert.Null(EditFacade.GetStateByIndex(-5))

        Dim view = ViewFacade.CreateView(list, "*OrderHeader")
        Assert.True(view.CanPage)
        Dim total As Integer
        ' The call asks for 11 rows starting at row 10, sorted by OrderNumber descending, and sets
        ' total to the full count. The page.Count check holds only while SALES has 12 to 21
        ' orders. With 17, for example, the page holds rows 10 to 16, which is 7 rows, and 17 - 10
        ' = 7.
        Dim page = CType(view.ExecuteSelect("OrderNumber DESC", 10, 11, total), List(Of DataRowView))
        Assert.Equal(expected, total)
        Assert.Equal(expected - 10, page.Count)
        Assert.True(CInt(page(0)("OrderNumber")) > CInt(page(1)("OrderNumber")))
        ' The state's view follows the grid's sort, so row numbers of actions match.
        Assert.Same(page(0).Row, list.DataView(10).Row)
    End Sub

    <Fact>
    Public Sub DetailLoadsTheRecordAndItsLines_ChildSharesTheObject_LookupViewsFilterOnTheRow()
        ' The order number is given as the string "1" here, and the key still finds order 1.
        Dim order = OpenOrder("admin", "1")
        Assert.Equal("C001", order.RowView("CustomerID"))
        Dim lines = CType(ViewFacade.CreateView(order, "OrderDetail").ExecuteSelect("LineNumber", 0, -1, Nothing), List(Of DataRowView))
        Assert.Equal(2, lines.Count)
        ' In the header view the key column OrderNumber and the lock column LockedBy cannot be
        ' edited, while an ordinary field such as CustomerID can.
        Assert.False(ViewFacade.CreateView(order, "OrderHeader").ShouldEnableField("OrderNumber"))
        Assert.False(ViewFacade.CreateView(order, "OrderHeader").ShouldEnableField("LockedBy"))
        Assert.True(ViewFacade.CreateView(order, "OrderHeader").ShouldEnableField("CustomerID"))

        ' A Child key with EditMode.None whose filter is the first line's primary key opens a
        ' state for that single line.
        Dim lineKey As New DBDataKey("OrderHeader", "OrderDetail", DBTableType.Child, False, EditMode.None)
        lineKey.FilterSet = FilterSet.CreateFromPrimaryKey(lines(0).Row)
        Dim line = order.GetChildState(lineKey)
        ' The line state works on the order's business object and the same DataRow instead of
        ' loading a copy. The order then lists it as its only child.
        Assert.Same(order.BusinessObject, line.BusinessObject)
        Assert.Same(lines(0).Row, line.RowView.Row)
        Assert.Equal(1, order.Children.Length)

        ' This lookup view is limited by values in the line's row, and for this line it gives bins
        ' A1 and A2. It cannot be updated.
        Dim bins = ViewFacade.CreateView(line, "OrderDetail.WarehouseBins_Via_WarehouseBinID")
        Dim binIds As New List(Of String)
        For Each r As DataRowView In bins.ExecuteSelect(Nothing, 0, -1, Nothing)
            binIds.Add(CStr(r("WarehouseBinID")))
        Next
        Assert.Equal(New String() {"A1", "A2"}, binIds.ToArray())
        Assert.False(bins.CanUpdate)
        Dim warehouses = CType(ViewFacade.CreateView(line, "OrderDetail.Warehouses_Via_WarehouseID").ExecuteSelect(Nothing, 0, -1, Nothing), List(Of DataRowView))
        Assert.Equal(2, warehouses.Count)
    End Sub

    <Fact>
    Public Sub NewRecordIsValidatedThenSavedWithItsLine()
        Dim order = OpenOrder("admin", Nothing)
        Dim before = Count("SELECT count(*) FROM ""OrderHeader""")
        ' A new record arrives with defaults filled in: the department from the session, Memorize
        ' False, and OrderDate null.
        Assert.True(order.Key.IsNewRecord)
        Assert.Equal("SALES", order.RowView("DepartmentID"))
        Assert.Equal(False, order.RowView("Memorize"))
        Assert.IsType(Of DBNull)(order.RowView("OrderDate"))

        ' Save validates first. The missing CustomerID raises StateValidationException, which
        ' names the field and points at the failing state.
        Dim ex = Assert.Throws(Of StateValidationException)(Sub() order.Save())
        Assert.Same(order, ex.TargetState)
        Assert.Contains("CustomerID", ex.Message)
        Dim header = ViewFacade.CreateView(order, "OrderHeader")
        ' An empty string counts as a missing value for a required field.
        Assert.Throws(Of ValidationException)(Function() header.ExecuteUpdate(Nothing, New Hashtable From {{"CustomerID", ""}}))
        ' A bad value leaves the row as it was, and the message names the value and the field.
        Dim bad = Assert.Throws(Of ArgumentException)(Function() header.ExecuteUpdate(Nothing, New Specialized.ListDictionary From {{"CustomerID", "C003"}, {"Total", "abc"}}))
        Assert.Equal("'abc' is not a valid value for Total.", New ClientError(bad).Message)
        ' CustomerID stays null even though C003 on its own was acceptable, because the bad Total
        ' rejects the whole update.
        Assert.IsType(Of DBNull)(order.RowView("CustomerID"))

        ' Values arrive as strings and are converted to the column types, so "12.5" is accepted
        ' for Total.
        header.ExecuteUpdate(Nothing, New Hashtable From {{"CustomerID", "C002"}, {"Total", "12.5"}})
        Dim lines = ViewFacade.CreateView(order, "OrderDetail")
        Dim added = lines.AddNew(New Hashtable From {{"ItemID", "ITEM9"}})
        ' The new line is the first row the lines view returns.
        Assert.Same(added, CType(lines.ExecuteSelect(Nothing, 0, -1, Nothing), List(Of DataRowView))(0))

        Dim index = order.Index
        ' Accept saves the order and its line and closes the state, so its index no longer finds
        ' anything. The key now holds the OrderNumber given to the saved record.
        order.Accept()
        Assert.Null(EditFacade.GetStateByIndex(index))
        Dim number = CInt(order.Key.FilterSet("OrderNumber"))
        Assert.True(number > 0)
        Assert.Equal(before + 1, Count("SELECT count(*) FROM ""OrderHeader"""))
        ' The line was written with the number the header received on saving.
        Assert.Equal(1, Count("SELECT count(*) FROM ""OrderDetail"" WHERE ""ItemID"" = 'ITEM9' AND ""OrderNumber"" = @p0", number))
    End Sub

    <Fact>
    Public Sub ExistingKeyGivesDuplicateKeyException()
        Dim order = OpenOrder("admin", Nothing)
        ' Order 2 already exists, so writing the record with that number fails as a duplicate key,
        ' not as a general database error.
        order.RowView("OrderNumber") = 2
        order.RowView("CustomerID") = "C001"
        Assert.Throws(Of DuplicateKeyException)(Sub() order.PartialAccept())
    End Sub

    <Fact>
    Public Sub ActionRunsTheDatabaseFunctionAndGivesItsRow()
        Dim order = OpenOrder("admin", 4)
        Assert.True(order.BusinessObject.IsDBAction("PostOrder"))
        Assert.False(order.BusinessObject.IsDBAction("NoSuchAction"))
        Dim output As FilterSet = Nothing
        ' The action gets the primary key of the open order as its only row. The values the
        ' database function returns come back in output, and here they hold the new InvoiceNumber.
        Dim action = order.PerformAction("PostOrder", New FilterSet() {FilterSet.CreateFromPrimaryKey(order.RowView.Row)}, Nothing, output, True)
        Assert.True(action.NeedRebind)
        Assert.True(CInt(output("InvoiceNumber")) > 1)
        ' After the action the order row shows Posted, and the business object's InvoiceHeader
        ' table holds the one invoice that was made.
        Assert.True(CBool(order.RowView("Posted")))
        Assert.Equal(1, order.BusinessObject.DataSet.Tables("InvoiceHeader").Rows.Count)
    End Sub

    <Fact>
    Public Sub IdleFillsTheLookedUpColumnsAndReportsUnknownValues()
        Dim idle As New IdleStandIn()
        DB.IdleManagerFactory = idle
        Dim order = OpenOrder("admin", 5)
        order.RowView("CustomerID") = "C003"
        ' Looked-up columns are not filled when the value is set. They are filled only when the
        ' idle manager raises Idle, so CustomerName changes only after Signal.
        idle.Signal()
        Assert.Equal("Gamma Inc", order.RowView("CustomerName"))
        ' ForceChange leaves Memorize True on this row.
        order.BusinessObject.ForceChange(order.RowView.Row, "Memorize")
        Assert.True(CBool(order.RowView("Memorize")))
        order.RowView("CustomerID") = "C999"
        idle.Signal()
        ' C999 matches no customer, so the idle pass records one error. CheckAndClearErrors
        ' empties the list, so the second call finds none.
        Assert.Single(order.BusinessObject.DataEventManager.CheckAndClearErrors())
        Assert.Empty(order.BusinessObject.DataEventManager.CheckAndClearErrors())
        order.Reject()
        DB.IdleManagerFactory = Nothing
    End Sub
End Class
