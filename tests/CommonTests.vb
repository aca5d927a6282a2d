Imports System.IO
Imports System.Xml.Serialization
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseCommon.Util
Imports Xunit

Public Class CommonTests
    Private Shared Function SampleKey() As FilterSet
        Dim fs As New FilterSet()
        fs("OrderNumber") = 42
        fs("CustomerID") = "a@b & c=d"
        fs("LockedBy") = DBNull.Value
        fs("Literal") = "@NULL"
        Return fs
    End Function

    <Fact>
    Public Sub FilterSetSurvivesJaggedArray()
        ' ToJaggedArray flattens the key and CreateFromJaggedArray rebuilds it. Four entries must
        ' come back, and the Integer must not come back as a string.
        Dim back As FilterSet = FilterSet.CreateFromJaggedArray(SampleKey().ToJaggedArray())
        Assert.Equal(4, back.Count)
        Assert.IsType(Of Integer)(back("OrderNumber"))
        Assert.Equal(42, back("OrderNumber"))
        Assert.Equal("a@b & c=d", back("CustomerID"))
        ' DBNull.Value is the single instance of DBNull, so Same is the exact check that the null
        ' came back as DBNull and not as text.
        Assert.Same(DBNull.Value, back("LockedBy"))
        Assert.Equal("@NULL", back("Literal"))
    End Sub

    Private Shared Function SampleSearch() As QAnd
        Return New QAnd(New List(Of QExpr) From {
            New QEquals(New QField("Qty"), QExpr.WrapValue(5)),
            New QLike(New QStringCast(New QField("Name"), True), New QStringExpr("O'B%")),
            New QGreater(New QField("Due"), QExpr.WrapValue(#2024-03-01#))})
    End Function

    <Fact>
    Public Sub QueryFiltersADataView()
        Dim expr As QAnd = SampleSearch()
        ' QStringCast built with True renders as CONVERT(..., 'System.String'), and the apostrophe
        ' of the pattern is doubled. The date is written in the # form of DataView expressions, so
        ' the same text can be used as a row filter below.
        Assert.Equal("[Qty] = 5 AND CONVERT([Name], 'System.String') LIKE 'O''B%' AND [Due] > #03/01/2024 00:00:00#", expr.ToString())
        Dim table As New DataTable()
        table.Columns.Add("Qty", GetType(Integer))
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Due", GetType(DateTime))
        ' Only the first row passes every condition. The second has no apostrophe for the LIKE,
        ' the third is due before the cut-off date and the fourth has Qty 6.
        table.Rows.Add(5, "O'Brien", #2024-03-02#)
        table.Rows.Add(5, "Obrien", #2024-03-02#)
        table.Rows.Add(5, "O'Brien", #2024-02-02#)
        table.Rows.Add(6, "O'Brien", #2024-03-02#)
        Dim view As New DataView(table, expr.ToString(), Nothing, DataViewRowState.CurrentRows)
        Assert.Equal(1, view.Count)
        Assert.Same(table.Rows(0), view(0).Row)
    End Sub

    <Fact>
    Public Sub QueryRoundTripsThroughXmlAndWritesSql()
        Dim ser As New XmlSerializer(GetType(List(Of QExpr)))
        Dim writer As New StringWriter()
        ser.Serialize(writer, New List(Of QExpr) From {SampleSearch(), New QLike(New QStringCast(New QField("Qty"), False), New QStringExpr("1%"))})
        Dim back = DirectCast(ser.Deserialize(New StringReader(writer.ToString())), List(Of QExpr))
        Assert.Equal(SampleSearch().ToString(), back(0).ToString())
        Assert.Equal("[Qty] LIKE '1%'", back(1).ToString())

        Dim parameters As New List(Of Object)
        ' ToSql numbers its parameters @p0, @p1 and on across the nested QAnd, in the order the
        ' values are met, and appends each value to the list. The inner QAnd becomes a
        ' parenthesised group, and both casts come out as CAST(... AS text) whatever flag they
        ' were built with.
        Dim sql As String = New QAnd(back).ToSql(parameters)
        Assert.Equal("((""Qty"" = @p0 AND CAST(""Name"" AS text) LIKE @p1 AND ""Due"" > @p2) AND CAST(""Qty"" AS text) LIKE @p3)", sql)
        Assert.Equal(New Object() {5, "O'B%", #2024-03-01#, "1%"}, parameters.ToArray())
    End Sub

    <Fact>
    Public Sub FindRowViewMatchesEveryCriterion()
        Dim table As New DataTable()
        table.Columns.Add("OrderNumber", GetType(Long))
        table.Columns.Add("LineNumber", GetType(Integer))
        table.Columns.Add("LockedBy", GetType(String))
        table.Rows.Add(1L, 1, "bob")
        table.Rows.Add(1L, 2, DBNull.Value)
        Dim criteria As New FilterSet()
        criteria("OrderNumber") = 1
        criteria("LineNumber") = 2
        ' The OrderNumber column is Long while the criterion is the Integer 1, so a match needs
        ' the lookup to compare numbers across types.
        Assert.Same(table.Rows(1), DataHelper.FindRowView(table.DefaultView, criteria, False).Row)
        criteria("LockedBy") = DBNull.Value
        ' A DBNull criterion matches a column that is null, and the second row is still found.
        Assert.Same(table.Rows(1), DataHelper.FindRowView(table.DefaultView, criteria, False).Row)
        criteria("LineNumber") = 1
        ' Changing LineNumber to 1 brings back the first row, but its LockedBy is not null, so no
        ' row matches all criteria and the result is Nothing.
        Assert.Null(DataHelper.FindRowView(table.DefaultView, criteria, False))
    End Sub
End Class
