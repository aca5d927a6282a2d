Namespace Meta
    ''' <summary>Metadata of one business object: its main table and the tables that belong to it.
    ''' EnterpriseClient fills it from the database catalog.</summary>
    Public Class ObjectInfo
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>The main table first, then every table whose foreign key refers to a table
        ''' of the object, parents before children.</summary>
        Public ReadOnly Property Tables As New List(Of TableInfo)

        Public Function GetTableInfo(ByVal tableName As String) As TableInfo
            For Each t As TableInfo In Tables
                If String.Equals(t.Name, tableName, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>One table of a business object.</summary>
    Public Class TableInfo
        Public Property Name As String
        ''' <summary>The primary-key fields, in key order.</summary>
        Public Property Key As KeyFieldInfo()
        ''' <summary>The table of the same object that this table's foreign key refers to
        ''' (Nothing for the main table), with the columns on both sides in the same order.</summary>
        Public Property ParentTable As String
        Public Property ParentColumns As String()
        Public Property ParentKeyColumns As String()
        ''' <summary>Foreign keys to tables outside the object.</summary>
        Public ReadOnly Property Lookups As New List(Of LookupInfo)

        Public Function GetLookup(ByVal relationName As String) As LookupInfo
            For Each l As LookupInfo In Lookups
                If String.Equals(l.Name, relationName, StringComparison.OrdinalIgnoreCase) Then Return l
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>A lookup relation, named "&lt;Target&gt;_Via_&lt;last column&gt;".</summary>
    Public Class LookupInfo
        Public Property Name As String
        Public Property TargetTable As String
        ''' <summary>Columns of the table and the target's columns they refer to, in order.</summary>
        Public Property Columns As String()
        Public Property TargetColumns As String()
    End Class

    Public Class KeyFieldInfo
        Public Sub New(ByVal name As String, ByVal type As Type)
            Me.Name = name
            Me.Type = type
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As Type
    End Class
End Namespace
