Imports System.Globalization
Imports System.Xml.Serialization

Namespace QueryBuilder
    ''' <summary>A search expression. ToString gives the DataView RowFilter form, ToSql the PostgreSQL
    ''' form with the literal values as parameters. Serializable with XmlSerializer.</summary>
    <XmlInclude(GetType(QField)), XmlInclude(GetType(QValue)), XmlInclude(GetType(QStringExpr)),
     XmlInclude(GetType(QStringCast)), XmlInclude(GetType(QEquals)), XmlInclude(GetType(QLess)),
     XmlInclude(GetType(QGreater)), XmlInclude(GetType(QLike)), XmlInclude(GetType(QAnd))>
    Public MustInherit Class QExpr
        ''' <summary>A literal of the value, already of the column's type.</summary>
        Public Shared Function WrapValue(ByVal value As Object) As QExpr
            ' Wrapped as a QValue, so ToString formats it by its runtime type and ToSql turns it
            ' into a parameter.
            Return New QValue(value)
        End Function

        ''' <summary>The SQL text; each literal value is appended to parameters and written as @p&lt;index&gt;.</summary>
        Public MustOverride Function ToSql(ByVal parameters As List(Of Object)) As String
    End Class

    ''' <summary>A column reference.</summary>
    Public Class QField
        Inherits QExpr

        ''' <summary>
        ''' The parameterless constructors of these classes let XmlSerializer rebuild the tree.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal fieldName As String)
            Name = fieldName
        End Sub

        Public Property Name As String

        Public Overrides Function ToString() As String
            ' The brackets let the RowFilter form refer to names with spaces.
            Return "[" & Name & "]"
        End Function

        Public Overrides Function ToSql(ByVal parameters As List(Of Object)) As String
            ' A PostgreSQL quoted identifier with inner quotes doubled, so My"Col becomes
            ' "My""Col" and the name's case is kept.
            Return """" & Name.Replace("""", """""") & """"
        End Function
    End Class

    ''' <summary>A literal value.</summary>
    Public Class QValue
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub

        Public Property Value As Object

        Public Overrides Function ToString() As String
            ' Single quotes are doubled, so O'Brien becomes 'O''Brien'; dates go between # and
            ' numbers use the invariant culture, so the decimal point is "." in any UI language.
            If TypeOf Value Is String Then Return "'" & CStr(Value).Replace("'", "''") & "'"
            If TypeOf Value Is DateTime Then Return "#" & CDate(Value).ToString(CultureInfo.InvariantCulture) & "#"
            Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function ToSql(ByVal parameters As List(Of Object)) As String
            ' The index is the count before the add, so the first literal is @p0 and the next @p1;
            ' one list is shared by the whole tree, so every number in a query is distinct.
            parameters.Add(Value)
            Return "@p" & (parameters.Count - 1).ToString(CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>A string literal.</summary>
    Public Class QStringExpr
        Inherits QValue

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Behaves exactly as QValue; only its type differs.
        ''' </summary>
        Public Sub New(ByVal value As String)
            MyBase.New(value)
        End Sub
    End Class

    ''' <summary>An expression taken as text. InMemory (a DataView filter) writes CONVERT in the
    ''' RowFilter form; the SQL form always casts to text.</summary>
    Public Class QStringCast
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Sub New(ByVal expr As QExpr, ByVal inMemory As Boolean)
            Me.Expr = expr
            Me.InMemory = inMemory
        End Sub

        Public Property Expr As QExpr
        Public Property InMemory As Boolean

        Public Overrides Function ToString() As String
            ' Outside a DataView filter, the RowFilter form is the inner expression unchanged.
            If Not InMemory Then Return Expr.ToString()
            ' QStringCast(QField("Id"), True) gives CONVERT([Id], 'System.String'), so LIKE can
            ' match a number column as text.
            Return "CONVERT(" & Expr.ToString() & ", 'System.String')"
        End Function

        Public Overrides Function ToSql(ByVal parameters As List(Of Object)) As String
            ' The SQL form casts whatever InMemory says: QField("Id") gives CAST("Id" AS text).
            Return "CAST(" & Expr.ToSql(parameters) & " AS text)"
        End Function
    End Class

    ''' <summary>A comparison of two expressions.</summary>
    Public MustInherit Class QBinary
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Sub New(ByVal left As QExpr, ByVal right As QExpr)
            Me.Left = left
            Me.Right = right
        End Sub

        Public Property Left As QExpr
        Public Property Right As QExpr

        ''' <summary>The operator, the same in both forms.</summary>
        Protected MustOverride ReadOnly Property [Operator] As String

        Public Overrides Function ToString() As String
            Return Left.ToString() & " " & [Operator] & " " & Right.ToString()
        End Function

        Public Overrides Function ToSql(ByVal parameters As List(Of Object)) As String
            ' Left is rendered before Right so its literals take the lower numbers:
            ' QGreater(QField("Age"), QValue(18)) with an empty list gives "Age" > @p0 and
            ' parameters {18}.
            Dim leftSql As String = Left.ToSql(parameters)
            Return leftSql & " " & [Operator] & " " & Right.ToSql(parameters)
        End Function
    End Class

    Public Class QEquals
        Inherits QBinary

        Public Sub New()
        End Sub

        Public Sub New(ByVal left As QExpr, ByVal right As QExpr)
            MyBase.New(left, right)
        End Sub

        Protected Overrides ReadOnly Property [Operator] As String = "="
    End Class

    Public Class QLess
        Inherits QBinary

        Public Sub New()
        End Sub

        Public Sub New(ByVal left As QExpr, ByVal right As QExpr)
            MyBase.New(left, right)
        End Sub

        Protected Overrides ReadOnly Property [Operator] As String = "<"
    End Class

    Public Class QGreater
        Inherits QBinary

        Public Sub New()
        End Sub

        Public Sub New(ByVal left As QExpr, ByVal right As QExpr)
            MyBase.New(left, right)
        End Sub

        Protected Overrides ReadOnly Property [Operator] As String = ">"
    End Class

    Public Class QLike
        Inherits QBinary

        Public Sub New()
        End Sub

        Public Sub New(ByVal left As QExpr, ByVal right As QExpr)
            MyBase.New(left, right)
        End Sub

        ''' <summary>
        ''' The pattern is the right operand as it stands; its wildcards pass into both forms
        ''' unchanged.
        ''' </summary>
        Protected Overrides ReadOnly Property [Operator] As String = "LIKE"
    End Class

    ''' <summary>The conjunction of the clauses.</summary>
    Public Class QAnd
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Sub New(ByVal clauses As List(Of QExpr))
            ' Copies the list, so later changes to the caller's list do not alter this expression.
            Me.Clauses = New List(Of QExpr)(clauses)
        End Sub

        ''' <summary>
        ''' Starts empty for XmlSerializer; with no clauses ToString gives "" and ToSql gives "()".
        ''' </summary>
        Public Property Clauses As New List(Of QExpr)

        Public Overrides Function ToString() As String
            Dim parts As New List(Of String)
            For Each clause As QExpr In Clauses
                parts.Add(clause.ToString())
            Next
            Return String.Join(" AND ", parts)
        End Function

        Public Overrides Function ToSql(ByVal parameters As List(Of Object)) As String
            Dim parts As New List(Of String)
            For Each clause As QExpr In Clauses
                parts.Add(clause.ToSql(parameters))
            Next
            ' The SQL form is parenthesized so a nested conjunction stays grouped, e.g. ("A" = @p0
            ' AND "B" LIKE @p1); the RowFilter form has no parentheses.
            Return "(" & String.Join(" AND ", parts) & ")"
        End Function
    End Class
End Namespace
