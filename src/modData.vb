Imports System.Data.SqlClient

''' <summary>
''' Data access for the application: the configured connection string, SQL value helpers and the
''' three ways of running a statement on SQL Server.
''' </summary>
Public Module modData
    ''' <summary>
    ''' Read from the configuration when the module is first used, so that CtcComms' module fields,
    ''' which query the database before InitApp's body runs, already have it.
    ''' </summary>
    Public ConnStr As String = GetConfiguredConnStr()

    Public Enum DBType
        DBString
        DBStringN
        DBStringN20
        DBStringN150
        DBStringN255
        DBDate
        DBDateTime
        DBShortDateTime
        DBNumeric
    End Enum

    Private Function GetConfiguredConnStr() As String
        Dim cs As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings("CydeVio")
        If cs Is Nothing Then Return ""
        Return cs.ConnectionString
    End Function

    Public Function NZStr(Value As Object, DefaultValue As String) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Try
            Return CStr(Value)
        Catch
            Return DefaultValue
        End Try
    End Function

    Public Function NZInt(Value As Object, DefaultValue As Integer) As Integer
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Try
            Return CInt(Value)
        Catch
            Return DefaultValue
        End Try
    End Function

    Public Function NZDate(Value As Object, DefaultValue As Date) As Date
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Try
            Return CDate(Value)
        Catch
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' True for Nothing, DBNull and the empty string, and for the date types also the empty Date.
    ''' </summary>
    Public Function CheckNothing(Value As Object, DataType As DBType) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) Then Return True
        If TypeOf Value Is String Then Return Len(Value) = 0
        Select Case DataType
            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime
                If TypeOf Value Is Date Then Return CDate(Value) = Nothing
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Fills DT with the first result set of SQL and returns its row count. A failing statement is
    ''' logged and gives 0, unless HandleError is False, when the error is raised to the caller.
    ''' </summary>
    Public Function ExecSQLDR(SQL As String, ByRef DT As DataTable, Optional Timeout As Integer = 240, Optional HandleError As Boolean = True, Optional ConnectionString As String = "") As Integer
        Try
            If DT Is Nothing Then DT = New DataTable
            Using cn As New SqlConnection(IIf(Len(ConnectionString) > 0, ConnectionString, ConnStr)), cmd As New SqlCommand(SQL, cn)
                cmd.CommandTimeout = Timeout
                Using da As New SqlDataAdapter(cmd)
                    Return da.Fill(DT)
                End Using
            End Using
        Catch ex As Exception
            If Not HandleError Then Throw
            ModuleLog("modData.ExecSQLDR() " & ex.Message & " SQL: " & SQL, SeverityLvl.ErrorNotify)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The first column of the first row, or Nothing for no row, NULL or a failing statement.
    ''' </summary>
    Public Function ExecSQLScalar(SQL As String, Optional Timeout As Integer = 240, Optional HandleError As Boolean = True, Optional ConnectionString As String = "", Optional Params() As SqlParameter = Nothing) As Object
        Try
            Using cn As New SqlConnection(IIf(Len(ConnectionString) > 0, ConnectionString, ConnStr)), cmd As New SqlCommand(SQL, cn)
                cmd.CommandTimeout = Timeout
                If Params IsNot Nothing Then cmd.Parameters.AddRange(Params)
                cn.Open()
                Dim ret As Object = cmd.ExecuteScalar()
                If IsDBNull(ret) Then ret = Nothing
                Return ret
            End Using
        Catch ex As Exception
            If Not HandleError Then Throw
            ModuleLog("modData.ExecSQLScalar() " & ex.Message & " SQL: " & SQL, SeverityLvl.ErrorNotify)
            Return Nothing
        End Try
    End Function

    Public Function ExecSQLNonQuery(SQL As String) As Integer
        Try
            Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cn)
                cn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ModuleLog("modData.ExecSQLNonQuery() " & ex.Message & " SQL: " & SQL, SeverityLvl.ErrorNotify)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The value quoted for SQL, with the sized string types cut to their length.
    ''' </summary>
    Private Function QuoteSized(Value As Object, DataType As DBType) As String
        Select Case DataType
            Case DBType.DBStringN20 : Return SQLQuotes(Left(Value, 20), DBType.DBStringN)
            Case DBType.DBStringN150 : Return SQLQuotes(Left(Value, 150), DBType.DBStringN)
            Case DBType.DBStringN255 : Return SQLQuotes(Left(Value, 255), DBType.DBStringN)
        End Select
        Return SQLQuotes(Value, DataType)
    End Function

    ''' <summary>
    ''' Appends "FieldName=value" to a SET list. Nothing leaves the field out; with NullIfEmpty an
    ''' empty string or the empty Date writes NULL.
    ''' </summary>
    Public Sub AddUpdField(ByRef SetList As String, Value As Object, FieldName As String, DataType As DBType, NullIfEmpty As Boolean)
        If Value Is Nothing Then Exit Sub
        Dim s As String
        If NullIfEmpty And CheckNothing(Value, DBType.DBDate) Then
            s = "NULL"
        Else
            s = QuoteSized(Value, DataType)
        End If
        SetList &= IIf(Len(SetList) > 0, ", ", "") & FieldName & "=" & s
    End Sub

    ''' <summary>
    ''' Appends the field name and its quoted value, leaving out Nothing, empty strings and the
    ''' empty Date.
    ''' </summary>
    Public Sub AddInsertField(ByRef Fields As String, ByRef Values As String, Value As Object, FieldName As String, DataType As DBType)
        If CheckNothing(Value, DBType.DBDate) Then Exit Sub
        Fields &= IIf(Len(Fields) > 0, ", ", "") & FieldName
        Values &= IIf(Len(Values) > 0, ", ", "") & QuoteSized(Value, DataType)
    End Sub
End Module
