' Stand-in for SQL Server for this project: listens on 127.0.0.1, speaks the part of TDS 7.4 that Mono's
' System.Data.SqlClient uses (see Session.vb) and hands every statement on to PostgreSQL 15 through Npgsql.
' dotnet SqlServer.dll --port 14330 --pg "Host=127.0.0.1;Port=5433;Username=postgres" [--db ActDB] [--load file ...]
Module Program
    Public strPg As String = "Host=127.0.0.1;Port=5433;Username=postgres"
    Public strDefDb As String = "ActDB"
    Private objReady As New HashSet(Of String)

    ' The T-SQL pieces the given SQL uses: IsNull(a,b), STR(n) and string + string.
    Private Const strSetup As String =
        "CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';" &
        "CREATE OR REPLACE FUNCTION str(float8) RETURNS text LANGUAGE sql IMMUTABLE AS " &
        "'SELECT CASE WHEN length(s) > 10 THEN repeat(''*'', 10) ELSE lpad(s, 10) END FROM (SELECT round($1::numeric)::text AS s) x';" &
        "CREATE OR REPLACE FUNCTION tsql_add(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';" &
        "DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_add); EXCEPTION WHEN duplicate_function THEN NULL; END $$"

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim intPort = 14330, objLoads As New List(Of String)
        For i = 0 To args.Length - 2
            Select Case args(i)
                ' The default port 14330 is not the 1433 that SQL Server listens on by default, so
                ' a client's connection string has to name this port.
                Case "--port" : intPort = CInt(args(i + 1))
                Case "--pg" : strPg = args(i + 1)
                Case "--db" : strDefDb = args(i + 1)
                Case "--load" : objLoads.Add(args(i + 1))
            End Select
        Next
        PrepareDb(strDefDb, objLoads)
        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort)
        Do
            Dim objClient = objListener.AcceptTcpClient()
            Dim objSession As New Session(objClient)
            Dim objThread As New Thread(AddressOf objSession.Run) With {.IsBackground = True}
            objThread.Start()
        Loop
    End Sub

    Function ConnStr(strDb As String) As String
        Return New NpgsqlConnectionStringBuilder(strPg) With {.Database = strDb.ToLowerInvariant()}.ToString()
    End Function

    Private Function PgExec(objConn As NpgsqlConnection, strSql As String) As Object
        Using objCmd As New NpgsqlCommand(strSql, objConn) With {.CommandTimeout = 0}
            Return objCmd.ExecuteScalar()
        End Using
    End Function

    ' Creates the database (name lower-cased) if missing and the T-SQL pieces in it; runs the --load files into an empty one.
    Sub PrepareDb(strDb As String, objLoads As List(Of String))
        Dim strName = strDb.ToLowerInvariant()
        SyncLock objReady
            If objReady.Contains(strName) Then Return
            Using objConn As New NpgsqlConnection(ConnStr("postgres"))
                objConn.Open()
                If PgExec(objConn, "SELECT 1 FROM pg_database WHERE datname = '" & strName.Replace("'", "''") & "'") Is Nothing Then
                    PgExec(objConn, "CREATE DATABASE """ & strName.Replace("""", """""") & """")
                End If
            End Using
            Using objConn As New NpgsqlConnection(ConnStr(strName))
                objConn.Open()
                ' The isnull made here returns the common type of its two arguments, whereas SQL
                ' Server's ISNULL returns the type of its first argument.
                PgExec(objConn, strSetup)
                If objLoads IsNot Nothing AndAlso CLng(PgExec(objConn, "SELECT count(*) FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog', 'information_schema')")) = 0 Then
                    For Each strFile In objLoads
                        Console.WriteLine("loading " & strFile)
                        PgExec(objConn, File.ReadAllText(strFile))
                    Next
                End If
            End Using
            objReady.Add(strName)
        End SyncLock
    End Sub
End Module
