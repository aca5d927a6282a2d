Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports Npgsql

Namespace Core
    ''' <summary>Entry point of the client library: data access, rights and the idle managers.</summary>
    Public Class DB
        ''' <summary>
        ''' Set by the host. While it is Nothing, BusinessObject attaches no Idle handler, so queued
        ''' field changes are never processed and lookup columns are not filled.
        ''' </summary>
        Public Shared Property IdleManagerFactory As IIdleManagerFactory

        ''' <summary>
        ''' There is one shared accessor, so the object-info cache in m_ObjectInfos is shared by
        ''' every caller and every session of the process.
        ''' </summary>
        Public Shared ReadOnly Property DataAccessor As New DataAccessor()

        ''' <summary>Whether the signed-in employee may open the object (a row of AccessPermissions).</summary>
        Public Shared Function IsAccessible(ByVal objectName As String) As Boolean
            Dim session As SessionData = SessionData.ActiveInstance
            ' A session whose user is not authenticated, or is not a row of Employees, is refused
            ' without a database query.
            If Not session.LoggedIn Then
                Return False
            End If
            ' Only the existence of a row counts here. The CanInsert, CanUpdate and CanDelete
            ' columns are read separately by AccessPermissions.
            Return DataAccessor.Query("SELECT 1 FROM ""AccessPermissions"" WHERE ""EmployeeID"" = @p0 AND ""ObjectName"" = @p1",
                                      New Object() {session.EmployeeID, objectName}).Rows.Count > 0
        End Function
    End Class

    ''' <summary>Connections, metadata and translations of the ERP database.</summary>
    Partial Public Class DataAccessor
        ''' <summary>
        ''' Keyed by object name with the default case-sensitive comparer and guarded by SyncLock in
        ''' GetObjectInfo. The shown code never removes an entry, so catalog changes made after an
        ''' object's first read are not picked up by this instance.
        ''' </summary>
        Private ReadOnly m_ObjectInfos As New Dictionary(Of String, ObjectInfo)

        ''' <summary>An open connection to the database named by the EnterpriseDB appSetting.</summary>
        Public Function OpenConnection() As NpgsqlConnection
            ' Each call opens a new connection, and the caller owns it and must dispose it.
            Dim conn As New NpgsqlConnection(Config.GetSetting("EnterpriseDB", Nothing))
            conn.Open()
            Return conn
        End Function

        ''' <summary>The object's tables, keys and lookup relations, read from the catalog (cached).</summary>
        Public Function GetObjectInfo(ByVal objectName As String) As ObjectInfo
            ' The lock spans the catalog read, so concurrent first requests for an object wait
            ' instead of reading the catalog twice. It also serialises first reads of unrelated
            ' objects.
            SyncLock m_ObjectInfos
                Dim info As ObjectInfo = Nothing
                If Not m_ObjectInfos.TryGetValue(objectName, info) Then
                    Using conn As NpgsqlConnection = OpenConnection()
                        info = ReadObjectInfo(conn, objectName)
                    End Using
                    ' The info is stored only after ReadObjectInfo returns, so if the read throws,
                    ' nothing is cached and the next call tries again.
                    m_ObjectInfos(objectName) = info
                End If
                Return info
            End SyncLock
        End Function

        Public Function GetTranslator() As ITranslator
            ' A new translator is made on each call, starting with en_US as its language.
            Return New Translator()
        End Function

        ''' <summary>Columns of a constraint's column-number array ({0}) in the table {1}, in order.</summary>
        Private Const ColumnsOf As String = "ARRAY(SELECT a.attname::text FROM unnest(c.{0}) WITH ORDINALITY k(n, i) " & _
            "JOIN pg_attribute a ON a.attrelid = c.{1} AND a.attnum = k.n ORDER BY k.i)"

        ''' <summary>Walks the foreign keys from the main table: every table referring to a table of the
        ''' object joins it (breadth first, so parents come before children); the other foreign keys of
        ''' the object's tables become lookup relations.</summary>
        Private Function ReadObjectInfo(ByVal conn As NpgsqlConnection, ByVal objectName As String) As ObjectInfo
            Dim info As New ObjectInfo(objectName)
            ' known holds every table already queued, starting with the main table. A table that
            ' refers to two tables of the object therefore joins once, under whichever of them is
            ' dequeued first.
            Dim known As New HashSet(Of String) From {objectName}
            Dim outgoing As New List(Of ForeignKey)
            Dim pending As New Queue(Of TableInfo)
            pending.Enqueue(New TableInfo With {.Name = objectName})
            ' Example: with main table Orders, OrderLines refers to Orders and joins with Orders
            ' as its parent, while Orders' own key to Customers is kept in outgoing.
            Do While pending.Count > 0
                Dim table As TableInfo = pending.Dequeue()
                table.Key = ReadKey(conn, table.Name)
                info.Tables.Add(table)
                For Each fk As ForeignKey In ReadForeignKeys(conn, table.Name)
                    ' A key whose referring table is another table means that table refers to this
                    ' one, so it is a child candidate. A key from this table to a different table
                    ' is kept for later. A key of the table to itself matches neither branch and
                    ' is dropped.
                    If fk.Table <> table.Name Then
                        If known.Add(fk.Table) Then
                            ' ParentColumns are the child's referring columns and ParentKeyColumns
                            ' the parent's referenced columns, paired by position; ParentValues in
                            ' BusinessObject relies on this pairing.
                            pending.Enqueue(New TableInfo With {.Name = fk.Table, .ParentTable = table.Name, .ParentColumns = fk.Columns, .ParentKeyColumns = fk.TargetColumns})
                        End If
                    ElseIf fk.Target <> table.Name Then
                        outgoing.Add(fk)
                    End If
                Next
            Loop
            ' This runs only after the walk ends, because only then is it known which targets are
            ' tables of the object; keys to those tables are parent relations, not lookups.
            For Each fk As ForeignKey In outgoing
                If Not known.Contains(fk.Target) Then
                    ' Example: target Customers reached through columns {CompanyID, CustomerID}
                    ' gives the name Customers_Via_CustomerID.
                    info.Tables.Find(Function(t) t.Name = fk.Table).Lookups.Add(New LookupInfo With { _
                        .Name = fk.Target & "_Via_" & fk.Columns(fk.Columns.Length - 1), _
                        .TargetTable = fk.Target, .Columns = fk.Columns, .TargetColumns = fk.TargetColumns})
                End If
            Next
            Return info
        End Function

        ''' <summary>The primary-key columns of a table, in key order, with their .NET types.</summary>
        Private Function ReadKey(ByVal conn As NpgsqlConnection, ByVal tableName As String) As KeyFieldInfo()
            Dim key As New List(Of KeyFieldInfo)
            ' unnest WITH ORDINALITY and ORDER BY k.i keep the key columns in constraint order,
            ' and pg_table_is_visible limits the match to the table the search path resolves. A
            ' table without a primary key gives an empty array.
            Using reader As NpgsqlDataReader = ReadCatalog(conn, tableName, "SELECT a.attname::text, t.typname::text FROM pg_constraint c " & _
                    "JOIN pg_class r ON r.oid = c.conrelid " & _
                    "CROSS JOIN unnest(c.conkey) WITH ORDINALITY k(n, i) " & _
                    "JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = k.n " & _
                    "JOIN pg_type t ON t.oid = a.atttypid " & _
                    "WHERE c.contype = 'p' AND r.relname = @t AND pg_table_is_visible(r.oid) ORDER BY k.i")
                Do While reader.Read()
                    ' Each column's catalog type name is mapped to a CLR type by ClrType.
                    key.Add(New KeyFieldInfo(reader.GetString(0), ClrType(reader.GetString(1))))
                Loop
            End Using
            Return key.ToArray()
        End Function

        ''' <summary>
        ''' One foreign key: Table is the referring table and Target the referenced table, with
        ''' Columns and TargetColumns paired by position.
        ''' </summary>
        Private Class ForeignKey
            Public Table, Target As String
            Public Columns, TargetColumns As String()
        End Class

        ''' <summary>The foreign keys from or to a table.</summary>
        Private Function ReadForeignKeys(ByVal conn As NpgsqlConnection, ByVal tableName As String) As List(Of ForeignKey)
            Dim keys As New List(Of ForeignKey)
            ' Ordering by referring table and constraint name makes the walk, and so which table
            ' becomes a child's parent, the same on every run.
            Using reader As NpgsqlDataReader = ReadCatalog(conn, tableName, "SELECT src.relname::text, dst.relname::text, " & _
                    String.Format(ColumnsOf, "conkey", "conrelid") & ", " & String.Format(ColumnsOf, "confkey", "confrelid") & _
                    " FROM pg_constraint c JOIN pg_class src ON src.oid = c.conrelid JOIN pg_class dst ON dst.oid = c.confrelid " & _
                    "WHERE c.contype = 'f' AND (src.relname = @t OR dst.relname = @t) AND pg_table_is_visible(src.oid) " & _
                    "ORDER BY src.relname, c.conname")
                Do While reader.Read()
                    ' The ColumnsOf subqueries yield text arrays, which Npgsql returns as String
                    ' arrays.
                    keys.Add(New ForeignKey With {.Table = reader.GetString(0), .Target = reader.GetString(1), _
                        .Columns = CType(reader(2), String()), .TargetColumns = CType(reader(3), String())})
                Loop
            End Using
            Return keys
        End Function

        ''' <summary>Runs a catalog query with @t bound to the table name.</summary>
        Private Shared Function ReadCatalog(ByVal conn As NpgsqlConnection, ByVal tableName As String, ByVal sql As String) As NpgsqlDataReader
            ' The reader is returned open. Callers read it inside Using and close it before the
            ' next command, since the connection runs one command at a time.
            Dim cmd As New NpgsqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("t", tableName)
            Return cmd.ExecuteReader()
        End Function

        ''' <summary>
        ''' Maps a pg_type name to the CLR type used for key fields. Any name not listed, such as
        ''' uuid or varchar, becomes String.
        ''' </summary>
        Private Shared Function ClrType(ByVal pgType As String) As Type
            Select Case pgType
                Case "int4" : Return GetType(Int32)
                Case "int8" : Return GetType(Int64)
                Case "int2" : Return GetType(Int16)
                Case "numeric" : Return GetType(Decimal)
                Case "bool" : Return GetType(Boolean)
                Case "timestamp", "timestamptz", "date" : Return GetType(DateTime)
                Case "float8" : Return GetType(Double)
                Case "float4" : Return GetType(Single)
                Case Else : Return GetType(String)
            End Select
        End Function
    End Class
End Namespace
