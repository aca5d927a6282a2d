Imports EnterpriseCommon.Core
Imports Npgsql

Namespace Core
    ''' <summary>Plain data access used by the edit states: fill, write in a transaction, functions, locks.
    ''' Every value is passed as a parameter named @p&lt;index&gt; of the given list.</summary>
    Partial Public Class DataAccessor
        Private Shared Function NewCommand(ByVal conn As NpgsqlConnection, ByVal sql As String, ByVal parameters As IList(Of Object), Optional ByVal tx As NpgsqlTransaction = Nothing) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, conn, tx)
            If parameters IsNot Nothing Then
                For i As Integer = 0 To parameters.Count - 1
                    cmd.Parameters.Add(New NpgsqlParameter("p" & i, If(parameters(i), DBNull.Value)))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>Fills the table with the rows of the query; rows with the key of a row already there
        ''' keep their pending changes.</summary>
        Public Sub Fill(ByVal table As DataTable, ByVal sql As String, ByVal parameters As IList(Of Object))
            Using conn As NpgsqlConnection = OpenConnection()
                Dim adapter As New NpgsqlDataAdapter(NewCommand(conn, sql, parameters))
                adapter.FillLoadOption = LoadOption.PreserveChanges
                adapter.Fill(table)
            End Using
        End Sub

        ''' <summary>The rows of the query in a new table.</summary>
        Public Function Query(ByVal sql As String, ByVal parameters As IList(Of Object)) As DataTable
            Dim table As New DataTable()
            Fill(table, sql, parameters)
            Return table
        End Function

        ''' <summary>Runs the writer in one transaction; a primary-key violation becomes DuplicateKeyException.</summary>
        Public Sub Write(ByVal writer As Action(Of DbWriter))
            Try
                Using conn As NpgsqlConnection = OpenConnection()
                    Using tx As NpgsqlTransaction = conn.BeginTransaction()
                        writer(New DbWriter(conn, tx))
                        tx.Commit()
                    End Using
                End Using
            Catch ex As PostgresException When ex.SqlState = PostgresErrorCodes.UniqueViolation
                Throw New DuplicateKeyException(ex.MessageText)
            End Try
        End Sub

        ''' <summary>Runs statements of one transaction opened by Write.</summary>
        Public Class DbWriter
            Private ReadOnly m_Conn As NpgsqlConnection
            Private ReadOnly m_Tx As NpgsqlTransaction

            Friend Sub New(ByVal conn As NpgsqlConnection, ByVal tx As NpgsqlTransaction)
                m_Conn = conn
                m_Tx = tx
            End Sub

            ''' <summary>Runs the statement and returns the rows it gives back (RETURNING).</summary>
            Public Function Execute(ByVal sql As String, ByVal parameters As IList(Of Object)) As DataTable
                Dim table As New DataTable()
                Using reader As NpgsqlDataReader = NewCommand(m_Conn, sql, parameters, m_Tx).ExecuteReader()
                    table.Load(reader)
                End Using
                Return table
            End Function
        End Class

        ''' <summary>The argument names of the database function, or Nothing when there is no such function.</summary>
        Public Function GetFunctionArguments(ByVal name As String) As String()
            Dim t As DataTable = Query("SELECT COALESCE(array_to_string(proargnames, ','), '') FROM pg_proc WHERE proname = @p0 AND pg_function_is_visible(oid)", New Object() {name})
            If t.Rows.Count = 0 Then Return Nothing
            Return CStr(t.Rows(0)(0)).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>Calls the function with named parameters (only those it declares) and returns its first
        ''' row, or Nothing. A database error becomes StoredProcedureException with the database's message.</summary>
        Public Function CallFunction(ByVal name As String, ByVal args As IDictionary(Of String, Object)) As DataRow
            Dim argNames As String() = GetFunctionArguments(name)
            Dim names As New List(Of String)
            Dim values As New List(Of Object)
            For Each pair As KeyValuePair(Of String, Object) In args
                If argNames Is Nothing OrElse Array.IndexOf(argNames, pair.Key) >= 0 Then
                    names.Add(String.Format("{0} => @p{1}", QuoteName(pair.Key), values.Count))
                    values.Add(pair.Value)
                End If
            Next
            Try
                Dim result As DataTable = Query(String.Format("SELECT * FROM {0}({1})", QuoteName(name), String.Join(", ", names)), values)
                If result.Rows.Count = 0 Then Return Nothing
                Return result.Rows(0)
            Catch ex As PostgresException When ex.SqlState = PostgresErrorCodes.UniqueViolation
                Throw New DuplicateKeyException(ex.MessageText)
            Catch ex As PostgresException
                Throw New StoredProcedureException(ex.MessageText)
            End Try
        End Function

        ''' <summary>Sets LockedBy/LockTS of the row to the user (only where empty or the user's own), or clears
        ''' them (only where the user's); False when the row is held by another user.</summary>
        Public Function Lock(ByVal tableName As String, ByVal key As IDictionary(Of String, Object), ByVal userName As String, ByVal bLock As Boolean) As Boolean
            Dim values As New List(Of Object) From {userName}
            Dim where As String = KeyCondition(key, values)
            If bLock Then
                Return Query(String.Format("UPDATE {0} SET ""LockedBy"" = @p0, ""LockTS"" = now() WHERE {1} AND (""LockedBy"" IS NULL OR ""LockedBy"" = @p0) RETURNING 1", QuoteName(tableName), where), values).Rows.Count > 0
            End If
            Query(String.Format("UPDATE {0} SET ""LockedBy"" = NULL, ""LockTS"" = NULL WHERE {1} AND ""LockedBy"" = @p0 RETURNING 1", QuoteName(tableName), where), values)
            Return True
        End Function

        ''' <summary>"Name" quoted as an identifier.</summary>
        Public Shared Function QuoteName(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        ''' <summary>"A" = @pN AND ..., the values appended to the list (DBNull as IS NULL).</summary>
        Public Shared Function KeyCondition(ByVal key As IDictionary(Of String, Object), ByVal parameters As List(Of Object)) As String
            Dim parts As New List(Of String)
            For Each pair As KeyValuePair(Of String, Object) In key
                If pair.Value Is Nothing OrElse TypeOf pair.Value Is DBNull Then
                    parts.Add(QuoteName(pair.Key) & " IS NULL")
                Else
                    parts.Add(String.Format("{0} = @p{1}", QuoteName(pair.Key), parameters.Count))
                    parameters.Add(pair.Value)
                End If
            Next
            If parts.Count = 0 Then Return "true"
            Return String.Join(" AND ", parts)
        End Function
    End Class
End Namespace
