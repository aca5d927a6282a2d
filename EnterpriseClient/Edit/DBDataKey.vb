Imports EnterpriseCommon.Core

Namespace Edit
    ''' <summary>How a form opened through a key edits its record.</summary>
    Public Enum EditMode
        None
        View
        External
    End Enum

    ''' <summary>Identifies an edit state: object, table, kind of form and the key values (FilterSet).</summary>
    <Serializable()>
    Public Class DBDataKey
        Public Sub New(ByVal objectName As String, ByVal tableName As String, ByVal tableType As DBTableType, ByVal transient As Boolean, ByVal editMode As EditMode)
            Me.ObjectName = objectName
            Me.TableName = tableName
            Me.TableType = tableType
            Me.Transient = transient
            Me.EditMode = editMode
        End Sub

        Public ReadOnly Property ObjectName As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property TableType As DBTableType
        Public ReadOnly Property Transient As Boolean
        Public Property EditMode As EditMode
        Public Property LookupRelationName As String
        ''' <summary>Key values of a record, or the list keys of a List.</summary>
        Public Property FilterSet As New FilterSet()

        ''' <summary>A record form (Detail or Child) whose key has no values.</summary>
        Public ReadOnly Property IsNewRecord As Boolean
            Get
                Return (TableType = DBTableType.Detail OrElse TableType = DBTableType.Child) AndAlso FilterSet.Count = 0
            End Get
        End Property

        ''' <summary>Same object, table, kind and key values (compared as text when the types differ).</summary>
        Public Function IsSameAs(ByVal other As DBDataKey) As Boolean
            If Not String.Equals(ObjectName, other.ObjectName, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(TableName, other.TableName, StringComparison.OrdinalIgnoreCase) OrElse
               TableType <> other.TableType OrElse FilterSet.Count <> other.FilterSet.Count Then
                Return False
            End If
            For Each pair As KeyValuePair(Of String, Object) In FilterSet
                If Not other.FilterSet.ContainsKey(pair.Key) Then Return False
                Dim v As Object = other.FilterSet(pair.Key)
                If Not Object.Equals(pair.Value, v) AndAlso
                   (TypeOf pair.Value Is DBNull OrElse TypeOf v Is DBNull OrElse Convert.ToString(pair.Value) <> Convert.ToString(v)) Then
                    Return False
                End If
            Next
            Return True
        End Function
    End Class
End Namespace
