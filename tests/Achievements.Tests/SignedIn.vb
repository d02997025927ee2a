Imports System.Web
Imports Achievements

''' <summary>
''' A signed-in web request as the rest of the system makes CtcComms' calls: an HttpContext whose
''' Session the sign-in service fills, and whose Cache holds the record locks.
''' </summary>
Public Module SignedIn
    Public Class User
        Public LoginID As Integer, RoleID As Integer, UserName As String, DisplayName As String
    End Class

    ''' <summary>A login with its person and first role; the shipped login where userName names it.</summary>
    Public Function NewUser(displayName As String, Optional email As String = Nothing, Optional userName As String = Nothing) As User
        Dim u As New User With {.UserName = If(userName, "u" & Guid.NewGuid.ToString("N").Substring(0, 8)), .DisplayName = displayName}
        u.LoginID = If(userName Is Nothing, TestDb.Exec("INSERT INTO tblLogins (UserName, DisplayName) VALUES (@p0, @p1); SELECT SCOPE_IDENTITY()", u.UserName, displayName),
                       TestDb.Exec("SELECT LoginID FROM tblLogins WHERE UserName = @p0", userName))
        u.RoleID = NewRole(displayName, Nothing, Nothing, email, u.LoginID)
        TestDb.Exec("UPDATE tblCtcRoles SET Mobile = @p0 WHERE RoleID = @p1", "9" & u.RoleID, u.RoleID)
        Return u
    End Function

    ''' <summary>
    ''' Mono's Cache reads the web application's configuration, found through the app path. Once a
    ''' request context exists, other configuration reads see only the machine's, so the services
    ''' and the tests read theirs before the first one.
    ''' </summary>
    Private ReadOnly Prepared As Boolean = PrepareRequests()

    Private Function PrepareRequests() As Boolean
        AppDomain.CurrentDomain.SetData(".appPath", IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../src/")))
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingVirtualPath", "/")
        AppDomain.CurrentDomain.SetData(".appId", "Achievements.Tests")
        For Each t As Type In {GetType(IGWebAppSecure.Main), GetType(iContact.iContact), GetType(TestDb), GetType(modData)}
            Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(t.TypeHandle)
        Next
        Return True
    End Function

    ''' <summary>A new request whose session is signed in as the user.</summary>
    Public Sub SignInAs(u As User)
        If Not Prepared Then Return
        Dim ctx As New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New IO.StringWriter))
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(ctx, New SessionState.HttpSessionStateContainer(Guid.NewGuid.ToString,
            New SessionState.SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
        HttpContext.Current = ctx
        IGWebAppSecure.Main.SignIn(u.UserName)
    End Sub

    ''' <summary>A template of the given medium whose Security, Edit and View rows name Target.</summary>
    Public Function NewTemplate(target As String, Optional medium As String = "Calendar", Optional name As String = Nothing) As String
        name = If(name, Unique("Template"))
        Dim tcid As Integer = TestDb.Exec("INSERT INTO tblCtcTempContact (TemplateName, Medium, Subject, Category, OStatus) VALUES (@p0, @p1, N'New', N'General', N'P'); SELECT SCOPE_IDENTITY()", name, medium)
        For Each perm As Integer In {1, 2, 4}
            TestDb.Exec("INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) VALUES (@p0, @p1, @p2)", tcid, perm, target)
        Next
        Return name
    End Function

    ''' <summary>A saved record made and checked in through CtcComms by the signed-in user.</summary>
    Public Function NewSavedRecord(template As String, subject As String, targetDate As Date, ParamArray attendees() As Integer) As Integer
        Dim tcid As Integer = CheckoutNewCR(template)
        TempUpdEventR(tcid, subject, "Message", targetDate, targetDate.AddHours(1), "General", Nothing, Nothing, -1)
        For Each r As Integer In attendees
            AddAttendee(tcid, r)
        Next
        Return CheckinCR(tcid)
    End Function

    Public Function Rows(dt As DataTable, column As String) As List(Of Object)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(column)), Nothing, r(column))).ToList
    End Function
End Module
