' Stands in for Microsoft SQL Server: listens on 127.0.0.1 and answers the TDS protocol that
' System.Data.SqlClient speaks, handing each batch on to a local PostgreSQL (see start.sh).
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program

    Public ReadOnly Settings As Specialized.NameValueCollection = ConfigurationManager.AppSettings

    Public Sub Main()
        Dim tlListener As New TcpListener(IPAddress.Loopback, CInt(Settings("Port")))
        tlListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Settings("Port"))
        Do
            Dim tcClient As TcpClient = tlListener.AcceptTcpClient()
            Dim thSession As New Thread(Sub() RunSession(tcClient)) With {.IsBackground = True}
            thSession.Start()
        Loop
    End Sub

    Private Sub RunSession(tcClient As TcpClient)
        Try
            Using tcClient
                tcClient.NoDelay = True
                Using tsSession As New TdsSession(tcClient.GetStream())
                    tsSession.Run()
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("Session ended: " & ex.Message)
        End Try
    End Sub

    Private ReadOnly objCreateLock As New Object
    Private ReadOnly hsSchemaApplied As New HashSet(Of String)

    ''' <summary>Opens the PostgreSQL database of the given name, creating it on first use; once a start, adds the cast, operator and functions that T-SQL's forms need and runs schema/NAME.sql.</summary>
    Public Function OpenDatabase(strName As String) As NpgsqlConnection
        Dim strBase As String = Settings("PostgreSql")
        SyncLock objCreateLock
            Using ncAdmin As New NpgsqlConnection(strBase & ";Database=postgres")
                ncAdmin.Open()
                Using ncCheck As New NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @name", ncAdmin)
                    ncCheck.Parameters.AddWithValue("name", strName)
                    If CLng(ncCheck.ExecuteScalar()) = 0 Then
                        Using ncCreate As New NpgsqlCommand("CREATE DATABASE """ & strName.Replace("""", """""") & """", ncAdmin)
                            ncCreate.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End Using
            Dim ncConnection As New NpgsqlConnection(strBase & ";Database=" & strName)
            ncConnection.Open()
            If hsSchemaApplied.Add(strName) Then
                ' T-SQL compares bit columns with 1 and 0, joins strings with +, matches numbers and uniqueidentifiers with LIKE, reads a rowversion as a bigint and calls these functions.
                ' A case-insensitive collation (SQL Server's default) is "ci"; the catalog views sys.schemas, sys.tables, sys.all_columns and INFORMATION_SCHEMA.COLUMNS answer
                ' in SQL Server's terms (public is dbo, text is nvarchar of length -1), their names compared case-insensitively.
                RunIgnoringExisting(ncConnection, {"UPDATE pg_cast SET castcontext = 'i' WHERE castsource = 'int4'::regtype AND casttarget = 'bool'::regtype",
                    "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat)",
                    "CREATE FUNCTION bigint_like(bigint, text) RETURNS boolean LANGUAGE sql AS 'SELECT $1::text LIKE $2'",
                    "CREATE OPERATOR ~~ (LEFTARG = bigint, RIGHTARG = text, FUNCTION = bigint_like)",
                    "CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(3)'",
                    "CREATE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql AS 'SELECT (now() AT TIME ZONE ''utc'')::timestamp(3)'",
                    "CREATE FUNCTION newid() RETURNS uuid LANGUAGE sql AS 'SELECT gen_random_uuid()'",
                    "CREATE FUNCTION len(text) RETURNS int LANGUAGE sql AS 'SELECT length(rtrim($1))'",
                    "CREATE FUNCTION len(numeric) RETURNS int LANGUAGE sql AS 'SELECT length($1::text)'",
                    "CREATE FUNCTION charindex(text, text) RETURNS int LANGUAGE sql AS 'SELECT strpos($2, $1)'",
                    "CREATE FUNCTION format(timestamp, text) RETURNS text LANGUAGE sql AS 'SELECT to_char($1, replace(replace(replace(replace(replace($2, ''yyyy'', ''YYYY''), ''dd'', ''DD''), ''HH'', ''HH24''), ''mm'', ''MI''), ''ss'', ''SS''))'",
                    "CREATE FUNCTION scope_identity() RETURNS numeric LANGUAGE plpgsql AS 'BEGIN RETURN lastval(); EXCEPTION WHEN OTHERS THEN RETURN NULL; END'",
                    "CREATE FUNCTION rowversion_int8(bytea) RETURNS bigint LANGUAGE sql IMMUTABLE AS 'SELECT (''x'' || lpad(encode($1, ''hex''), 16, ''0''))::bit(64)::bigint'",
                    "CREATE CAST (bytea AS bigint) WITH FUNCTION rowversion_int8(bytea) AS IMPLICIT",
                    "CREATE FUNCTION uuid_like(uuid, uuid) RETURNS boolean LANGUAGE sql AS 'SELECT $1::text LIKE $2::text'",
                    "CREATE OPERATOR ~~ (LEFTARG = uuid, RIGHTARG = uuid, FUNCTION = uuid_like)",
                    "CREATE COLLATION ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false)",
                    "CREATE SCHEMA sys",
                    "CREATE OR REPLACE VIEW sys.schemas AS SELECT oid::int AS schema_id, (CASE nspname WHEN 'public' THEN 'dbo' ELSE nspname END)::varchar(128) COLLATE ci AS name FROM pg_namespace",
                    "CREATE OR REPLACE VIEW sys.tables AS SELECT oid::int AS object_id, relname::varchar(128) COLLATE ci AS name, relnamespace::int AS schema_id FROM pg_class WHERE relkind IN ('r', 'p')",
                    "CREATE OR REPLACE VIEW sys.all_columns AS SELECT attrelid::int AS object_id, attname::varchar(128) COLLATE ci AS name FROM pg_attribute WHERE attnum > 0 AND NOT attisdropped",
                    "CREATE OR REPLACE VIEW sys.information_schema_columns AS SELECT (CASE table_schema WHEN 'public' THEN 'dbo' ELSE table_schema END)::varchar(128) COLLATE ci AS table_schema, table_name::varchar(128) COLLATE ci AS table_name, " &
                        "column_name::varchar(128) COLLATE ci AS column_name, (CASE data_type WHEN 'character varying' THEN 'nvarchar' WHEN 'text' THEN 'nvarchar' WHEN 'character' THEN 'nchar' WHEN 'bytea' THEN 'varbinary' ELSE data_type END)::varchar(128) AS data_type, " &
                        "(CASE WHEN data_type IN ('text', 'bytea') THEN -1 ELSE character_maximum_length END)::int AS character_maximum_length FROM information_schema.columns"})
                Dim strScript As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", strName & ".sql")
                If File.Exists(strScript) Then RunIgnoringExisting(ncConnection, TSqlRewriter.Rewrite(File.ReadAllText(strScript)).Select(Function(st) st.Sql))
            End If
            Return ncConnection
        End SyncLock
    End Function

    ''' <summary>Runs each statement; what already exists (a schema, table, column, function or operator) is passed over, so a schema script that grew adds only what is new.</summary>
    Private Sub RunIgnoringExisting(ncConnection As NpgsqlConnection, lstStatements As IEnumerable(Of String))
        For Each strStatement As String In lstStatements
            Try
                Using ncStatement As New NpgsqlCommand(strStatement, ncConnection)
                    ncStatement.ExecuteNonQuery()
                End Using
            Catch ex As PostgresException When {"42P06", "42P07", "42701", "42710", "42723"}.Contains(ex.SqlState)
            End Try
        Next
    End Sub

End Module
