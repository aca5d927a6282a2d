Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Web

Namespace Core
    ''' <summary>A set of key-field values by field name. Values may be DBNull.Value.</summary>
    <Serializable()>
    Public Class FilterSet
        Inherits Dictionary(Of String, Object)

        ''' <summary>Type name written by ToJaggedArray for a DBNull value.</summary>
        Private Const NullType As String = "System.DBNull"

        Public Sub New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>The primary-key values of the row.</summary>
        Public Shared Function CreateFromPrimaryKey(ByVal row As DataRow) As FilterSet
            Dim fs As New FilterSet()
            For Each col As DataColumn In row.Table.PrimaryKey
                fs.Add(col.ColumnName, row(col))
            Next
            Return fs
        End Function

        ''' <summary>One row {name, type name, invariant text} per entry; DBNull keeps its own type name.</summary>
        Public Function ToJaggedArray() As String()()
            Dim result As New List(Of String())
            For Each pair As KeyValuePair(Of String, Object) In Me
                If TypeOf pair.Value Is DBNull Then
                    result.Add(New String() {pair.Key, NullType, Nothing})
                Else
                    result.Add(New String() {pair.Key, pair.Value.GetType().FullName, Convert.ToString(pair.Value, CultureInfo.InvariantCulture)})
                End If
            Next
            Return result.ToArray()
        End Function

        ''' <summary>The inverse of ToJaggedArray.</summary>
        Public Shared Function CreateFromJaggedArray(ByVal data As String()()) As FilterSet
            Dim fs As New FilterSet()
            For Each item As String() In data
                If item(1) = NullType Then
                    fs.Add(item(0), DBNull.Value)
                Else
                    fs.Add(item(0), Convert.ChangeType(item(2), Type.GetType(item(1)), CultureInfo.InvariantCulture))
                End If
            Next
            Return fs
        End Function

        ''' <summary>The set as query-string text <c>name=value&amp;...</c>, URL-encoded, DBNull as "@NULL"
        ''' and "@" doubled, as DBDataSource reads a key from the request.</summary>
        Public Function ToCommandKey() As String
            Dim parts As New List(Of String)
            For Each pair As KeyValuePair(Of String, Object) In Me
                Dim text As String
                If TypeOf pair.Value Is DBNull Then
                    text = "@NULL"
                Else
                    text = Convert.ToString(pair.Value).Replace("@", "@@")
                End If
                parts.Add(HttpUtility.UrlEncode(pair.Key) & "=" & HttpUtility.UrlEncode(text))
            Next
            Return String.Join("&", parts)
        End Function

        ''' <summary>The command-key text, for the debug log.</summary>
        Public Overrides Function ToString() As String
            Return ToCommandKey()
        End Function
    End Class
End Namespace
