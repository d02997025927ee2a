' SQL Server stand-in. SQL Server can't be had on these machines, so this small program answers the
' TDS protocol on 127.0.0.1 (any login), translates the T-SQL that the application sends (TSql.vb)
' and runs it on PostgreSQL through Npgsql. It does what the application needs and no more.
'
'   TdsServer listen <port> <Npgsql connection string>
'   TdsServer script <file.sql> <Npgsql connection string>   (runs a script, batches split at GO,
'                                                              as sqlcmd -i would)
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Npgsql

Module Program
    ''' <summary>PostgreSQL helpers for SQL Server's implicit conversions: string + string and
    ''' nvarchar compared with int.</summary>
    Private ReadOnly Setup() As String = {
        "CREATE OR REPLACE FUNCTION tds_int(text) RETURNS integer AS $$ SELECT CASE WHEN $1 ~ '^\s*[-+]?\d+\s*$' THEN $1::integer END $$ LANGUAGE sql IMMUTABLE",
        "CREATE OR REPLACE FUNCTION tds_eq_ti(text, integer) RETURNS boolean AS $$ SELECT tds_int($1) = $2 $$ LANGUAGE sql IMMUTABLE",
        "CREATE OR REPLACE FUNCTION tds_ne_ti(text, integer) RETURNS boolean AS $$ SELECT tds_int($1) <> $2 $$ LANGUAGE sql IMMUTABLE",
        "CREATE OR REPLACE FUNCTION tds_eq_it(integer, text) RETURNS boolean AS $$ SELECT $1 = tds_int($2) $$ LANGUAGE sql IMMUTABLE",
        "CREATE OR REPLACE FUNCTION tds_ne_it(integer, text) RETURNS boolean AS $$ SELECT $1 <> tds_int($2) $$ LANGUAGE sql IMMUTABLE",
        "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat)",
        "CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = tds_eq_ti)",
        "CREATE OPERATOR <> (LEFTARG = text, RIGHTARG = integer, FUNCTION = tds_ne_ti)",
        "CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = text, FUNCTION = tds_eq_it)",
        "CREATE OPERATOR <> (LEFTARG = integer, RIGHTARG = text, FUNCTION = tds_ne_it)"}

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: TdsServer listen <port> <npgsql conn> | script <file> <npgsql conn>")
            Return 2
        End If
        Dim pgConn As String = args(2)
        Using cn As New NpgsqlConnection(pgConn)
            cn.Open()
            For Each s As String In Setup
                Using cmd As New NpgsqlCommand("DO $do$ BEGIN EXECUTE " & QuoteLiteral(s) & "; EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END $do$", cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        If args(0) = "script" Then
            Dim session As New Session(pgConn)
            For Each batch As String In Regex.Split(IO.File.ReadAllText(args(1)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Dim err As String = session.RunScriptBatch(batch)
                If err IsNot Nothing Then
                    Console.Error.WriteLine(err)
                    Return 1
                End If
            Next
            Return 0
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("TdsServer listening on 127.0.0.1:" & args(1))
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim th As New Threading.Thread(Sub() Call New TdsConnection(client, pgConn).Run())
            th.IsBackground = True
            th.Start()
        End While
        Return 0
    End Function

    Friend Function QuoteLiteral(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function
End Module
