' Stand-in for the IGWebAppSecure sign-in service. It signs a session in as a user found in its own
' logins table (logins.sql) and answers who the signed-in user is; it checks no password.
Imports System.Data.SqlClient
Imports System.Web

Public Module Main
    Private ReadOnly ConnStr As String = ReadConnStr()

    Private Function ReadConnStr() As String
        Dim cs As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings("CydeVio")
        Return If(cs Is Nothing, "", cs.ConnectionString)
    End Function

    Private Function Scalar(SQL As String, ParamArray Params() As SqlParameter) As Object
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cn)
            cmd.Parameters.AddRange(Params)
            cn.Open()
            Dim ret As Object = cmd.ExecuteScalar()
            Return IIf(IsDBNull(ret), Nothing, ret)
        End Using
    End Function

    Private Function SessionValue(Key As String) As Object
        If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then Return Nothing
        Return HttpContext.Current.Session(Key)
    End Function

    ''' <summary>
    ''' Signs the current session in as UserName and returns its LoginID, or 0 where there is no
    ''' such login. RecipientString becomes the SQL predicate on column Target that holds the user
    ''' name or c{user name} as one of its ';'-separated entries.
    ''' </summary>
    Public Function SignIn(UserName As String) As Integer
        Dim dt As New Data.DataTable
        Using da As New SqlDataAdapter("SELECT LoginID, UserName, DisplayName FROM tblLogins WHERE UserName=@UserName", ConnStr)
            da.SelectCommand.Parameters.AddWithValue("@UserName", UserName)
            da.Fill(dt)
        End Using
        If dt.Rows.Count = 0 Then Return 0
        Dim s As SessionState.HttpSessionState = HttpContext.Current.Session
        s("LoginID") = CInt(dt.Rows(0)("LoginID"))
        s("UserName") = CStr(dt.Rows(0)("UserName"))
        s("DisplayName") = IIf(IsDBNull(dt.Rows(0)("DisplayName")), "", dt.Rows(0)("DisplayName"))
        Dim q As String = Replace(s("UserName"), "'", "''")
        s("RecipientString") = "(CHARINDEX(N';" & q & ";', N';' + Target + N';') > 0 OR CHARINDEX(N';c{" & q & "};', N';' + Target + N';') > 0)"
        Return s("LoginID")
    End Function

    Public Function GetCurrentLoginID() As Integer
        Return If(SessionValue("LoginID"), 0)
    End Function

    Public Function GetCurrentUserName() As String
        Return If(SessionValue("UserName"), "")
    End Function

    Public Function GetCurrentDispName() As String
        Return If(SessionValue("DisplayName"), "")
    End Function

    Public Function GetDisplayName(LoginID As Integer) As String
        Dim ret As Object = Scalar("SELECT DisplayName FROM tblLogins WHERE LoginID=@LoginID", New SqlParameter("@LoginID", LoginID))
        Return IIf(ret Is Nothing, "", ret)
    End Function

    ''' <summary>The tblCtcPersons row of the signed-in login, 0 where none.</summary>
    Public Function GetCurrentPersonID() As Integer
        Dim ret As Object = Scalar("SELECT TOP 1 PersonID FROM tblCtcPersons WHERE LoginID=@LoginID ORDER BY PersonID", New SqlParameter("@LoginID", GetCurrentLoginID()))
        Return IIf(ret Is Nothing, 0, ret)
    End Function

    ''' <summary>The first role of the signed-in login's person, 0 where none.</summary>
    Public Function GetCurrentRoleID() As Integer
        Dim ret As Object = Scalar("SELECT TOP 1 r.RoleID FROM tblCtcRoles r INNER JOIN tblCtcPersons p ON r.PersonID = p.PersonID WHERE p.LoginID=@LoginID ORDER BY r.RoleID", New SqlParameter("@LoginID", GetCurrentLoginID()))
        Return IIf(ret Is Nothing, 0, ret)
    End Function

    ''' <summary>
    ''' A predicate on column RoleID: RoleID alone where it is above 0, else the roles of LoginID's
    ''' person.
    ''' </summary>
    Public Function GetRolecipientString2(LoginID As Integer, RoleID As Integer) As String
        If RoleID > 0 Then Return "(RoleID=" & RoleID & ")"
        Return "(RoleID IN (SELECT r.RoleID FROM tblCtcRoles r INNER JOIN tblCtcPersons p ON r.PersonID = p.PersonID WHERE p.LoginID=" & CInt(LoginID) & "))"
    End Function
End Module
