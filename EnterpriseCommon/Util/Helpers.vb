Imports System.Globalization
Imports System.Web

Namespace Util
    Public Class StringHelper
        ''' <summary>True for a string that says nothing: Nothing or empty, and also blank when
        ''' ignoreBlank is True.</summary>
        Public Shared Function Nihil(ByVal s As String, Optional ByVal ignoreBlank As Boolean = False) As Boolean
            If ignoreBlank AndAlso s IsNot Nothing Then s = s.Trim()
            Return String.IsNullOrEmpty(s)
        End Function

        Public Shared Function Join(ByVal separator As String, ByVal items As IEnumerable(Of String)) As String
            Return String.Join(separator, items)
        End Function
    End Class

    Public Class DataHelper
        ''' <summary>The first row of the view whose columns equal every criteria value (converted to the
        ''' column's type), or Nothing; with throwIfMissing a missing row throws KeyNotFoundException.</summary>
        Public Shared Function FindRowView(ByVal view As DataView, ByVal criteria As IDictionary(Of String, Object), ByVal throwIfMissing As Boolean) As DataRowView
            For Each rowView As DataRowView In view
                If Matches(rowView.Row, criteria, rowView.RowVersion) Then Return rowView
            Next
            If throwIfMissing Then Throw New KeyNotFoundException("no row matches the criteria")
            Return Nothing
        End Function

        ''' <summary>True when the row's values of the version equal every criteria value (converted to the
        ''' column's type; Nothing and DBNull alike).</summary>
        Public Shared Function Matches(ByVal row As DataRow, ByVal criteria As IDictionary(Of String, Object), ByVal version As DataRowVersion) As Boolean
            For Each pair As KeyValuePair(Of String, Object) In criteria
                Dim value As Object = If(pair.Value, DBNull.Value)
                If Not TypeOf value Is DBNull Then
                    value = Convert.ChangeType(value, row.Table.Columns(pair.Key).DataType, CultureInfo.InvariantCulture)
                End If
                If Not Object.Equals(row(pair.Key, version), value) Then Return False
            Next
            Return True
        End Function

        ''' <summary>The value as an Integer, or defaultValue when it is not an integer.</summary>
        Public Shared Function ToInt(ByVal value As Object, ByVal defaultValue As Integer) As Integer
            Dim result As Integer
            If Integer.TryParse(Convert.ToString(value), result) Then Return result
            Return defaultValue
        End Function
    End Class

    Public Class ReflectionHelper
        ''' <summary>Sets the named public property of the target.</summary>
        Public Shared Sub SetProperty(ByVal target As Object, ByVal propertyName As String, ByVal value As Object)
            target.GetType().GetProperty(propertyName).SetValue(target, value, Nothing)
        End Sub
    End Class

    ''' <summary>The current ASP.NET session.</summary>
    Public Class SessionWrapper
        Public Shared Property Item(ByVal key As String) As Object
            Get
                Return HttpContext.Current.Session(key)
            End Get
            Set(ByVal value As Object)
                HttpContext.Current.Session(key) = value
            End Set
        End Property
    End Class
End Namespace
