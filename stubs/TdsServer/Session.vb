' Part of the SQL Server stand-in (see Program.vb): one client's PostgreSQL session. Runs each
' statement of a batch and reports result sets, row counts and errors.
Imports Npgsql
Imports NpgsqlTypes

Public Interface IResultSink
    Sub Columns(names As List(Of String), types As List(Of Type))
    Sub Row(values As Object())
    Sub Done(rowCount As Long, isSelect As Boolean, curCmd As Integer)
    Sub [Error](message As String)
End Interface

Public Class Session
    Private ReadOnly _cn As NpgsqlConnection
    Private ReadOnly _tsql As New TSql
    Private ReadOnly _identity As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(pgConn As String)
        _cn = New NpgsqlConnection(pgConn)
        _cn.Open()
        _tsql.IdentityColumnOf = AddressOf IdentityColumnOf
    End Sub

    Public Sub Close()
        _cn.Dispose()
    End Sub

    Private Function IdentityColumnOf(table As String) As String
        If Not _identity.ContainsKey(table) Then
            Using cmd As New NpgsqlCommand("SELECT a.attname FROM pg_attribute a JOIN pg_class c ON a.attrelid = c.oid WHERE c.relname = lower(@t) AND a.attidentity <> '' LIMIT 1", _cn)
                cmd.Parameters.AddWithValue("t", table)
                Dim r As Object = cmd.ExecuteScalar()
                _identity(table) = If(r Is Nothing OrElse IsDBNull(r), Nothing, CStr(r))
            End Using
        End If
        Return _identity(table)
    End Function

    ''' <summary>
    ''' Runs the statements of a batch in turn; SCOPE_IDENTITY() is the key of the batch's last
    ''' INSERT into a table with an identity column (NULL where it added no row). Stops at the
    ''' first error.
    ''' </summary>
    Public Sub RunBatch(sql As String, params As List(Of NpgsqlParameter), sink As IResultSink)
        Dim lastIdentity As Object = Nothing
        For Each stmt As String In TSql.SplitStatements(sql)
            Dim returnsIdentity As Boolean, pg As String = Nothing
            Try
                pg = _tsql.Translate(stmt, lastIdentity, returnsIdentity)
                Using cmd As New NpgsqlCommand(pg, _cn)
                    For Each p As NpgsqlParameter In params
                        cmd.Parameters.Add(p.Clone())
                    Next
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        Dim verb As String = stmt.TrimStart().Split(" "c, CChar(vbTab), CChar(vbCr), CChar(vbLf))(0).ToUpperInvariant
                        Dim curCmd As Integer = If(verb = "INSERT", &HC3, If(verb = "DELETE", &HC4, If(verb = "UPDATE", &HC5, If(verb = "SELECT", &HC1, &H0))))
                        If returnsIdentity Then
                            Dim n As Long = 0
                            lastIdentity = Nothing
                            While rd.Read()
                                n += 1 : lastIdentity = rd.GetValue(0)
                            End While
                            sink.Done(n, False, curCmd)
                        ElseIf rd.FieldCount > 0 Then
                            Dim spell As Dictionary(Of String, String) = TSql.Spellings(stmt), names As New List(Of String), types As New List(Of Type)
                            For i As Integer = 0 To rd.FieldCount - 1
                                Dim nm As String = rd.GetName(i), sp As String = Nothing
                                ' PostgreSQL names an unnamed expression ?column?, so that name is
                                ' sent as empty, as SQL Server leaves such a column unnamed.
                                names.Add(If(spell.TryGetValue(nm.ToLowerInvariant, sp), sp, If(nm = "?column?", "", nm)))
                                types.Add(rd.GetFieldType(i))
                            Next
                            sink.Columns(names, types)
                            Dim n As Long = 0, vals(rd.FieldCount - 1) As Object
                            While rd.Read()
                                rd.GetValues(vals)
                                sink.Row(vals)
                                n += 1
                            End While
                            sink.Done(n, True, &HC1)
                        Else
                            sink.Done(Math.Max(rd.RecordsAffected, 0), False, curCmd)
                        End If
                    End Using
                End Using
            Catch ex As PostgresException
                sink.Error(ex.MessageText & If(ex.Detail IsNot Nothing, " " & ex.Detail, "") & " [" & pg & "]")
                ' The whole batch ends at the first error, whereas SQL Server, with XACT_ABORT
                ' off, goes on after a statement-level error such as a constraint violation.
                Exit Sub
            Catch ex As Exception
                sink.Error(ex.Message & " [" & If(pg, stmt) & "]")
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>Runs one script batch; returns the error text, or Nothing.</summary>
    Public Function RunScriptBatch(sql As String) As String
        Dim sink As New ScriptSink
        RunBatch(sql, New List(Of NpgsqlParameter), sink)
        Return sink.Message
    End Function

    Private Class ScriptSink
        Implements IResultSink
        Public Message As String
        Public Sub Columns(names As List(Of String), types As List(Of Type)) Implements IResultSink.Columns
        End Sub
        Public Sub Row(values() As Object) Implements IResultSink.Row
        End Sub
        Public Sub Done(rowCount As Long, isSelect As Boolean, curCmd As Integer) Implements IResultSink.Done
        End Sub
        Public Sub [Error](message As String) Implements IResultSink.Error
            Me.Message = message
        End Sub
    End Class
End Class
