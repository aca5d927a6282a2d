Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports Npgsql

Namespace Core
    ''' <summary>Entry point of the client library: data access, rights and the idle managers.</summary>
    Public Class DB
        Public Shared Property IdleManagerFactory As IIdleManagerFactory

        Public Shared ReadOnly Property DataAccessor As New DataAccessor()

        ''' <summary>Whether the signed-in employee may open the object (a row of AccessPermissions).</summary>
        Public Shared Function IsAccessible(ByVal objectName As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>Connections, metadata and translations of the ERP database.</summary>
    Public Class DataAccessor
        ''' <summary>An open connection to the database named by the EnterpriseDB appSetting.</summary>
        Public Function OpenConnection() As NpgsqlConnection
            Throw New NotImplementedException()
        End Function

        ''' <summary>The object's tables, keys and lookup relations, read from the catalog (cached).</summary>
        Public Function GetObjectInfo(ByVal objectName As String) As ObjectInfo
            Throw New NotImplementedException()
        End Function

        Public Function GetTranslator() As ITranslator
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
