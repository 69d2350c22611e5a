' Stand-in for SQL Server that hands the app's T-SQL to PostgreSQL (for development and test on
' machines without SQL Server). This file creates the T-SQL shims in each PostgreSQL database.
Imports Npgsql

''' <summary>Functions and operators the app's T-SQL needs, made once per database and process.</summary>
Friend Module PgShims
    Private ReadOnly Statements As String() = {
        "CREATE OR REPLACE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement
            LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)'",
        "CREATE OR REPLACE FUNCTION tsql_varchar_gt_int(varchar, integer) RETURNS boolean
            LANGUAGE sql IMMUTABLE AS $$SELECT coalesce(nullif(trim($1), ''), '0')::int > $2$$",
        "DO $$BEGIN
            IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+'
                           AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
                CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
            END IF;
            IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '>'
                           AND oprleft = 'varchar'::regtype AND oprright = 'integer'::regtype) THEN
                CREATE OPERATOR > (LEFTARG = varchar, RIGHTARG = integer, FUNCTION = tsql_varchar_gt_int);
            END IF;
        END$$"}

    Private ReadOnly Ready As New HashSet(Of String)
    Private ReadOnly Gate As New Object()

    Public Sub Ensure(connection As NpgsqlConnection)
        SyncLock Gate
            If Ready.Contains(connection.Database) Then Return
            Try
                For Each statement In Statements
                    Using command As New NpgsqlCommand(statement, connection)
                        command.ExecuteNonQuery()
                    End Using
                Next
                Ready.Add(connection.Database)
            Catch ex As PostgresException
                Console.Error.WriteLine($"Shims not made in database {connection.Database}: {ex.MessageText}")
            End Try
        End SyncLock
    End Sub
End Module
