Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Writes test rows with parameters (@p0, @p1, ...) and returns the first value read.</summary>
Public Module TestDb
    ''' <summary>
    ''' Base URL of the running web application, read from app settings; WebSession prefixes page
    ''' names with it.
    ''' </summary>
    Public ReadOnly WebUrl As String = System.Configuration.ConfigurationManager.AppSettings("WebUrl")

    Public Function Exec(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(Achievements.ConnStr), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            cn.Open()
            Dim r As Object = cmd.ExecuteScalar()
            Return If(IsDBNull(r), Nothing, r)
        End Using
    End Function

    ''' <summary>The rows that sql reads, with parameters as for Exec.</summary>
    Public Function Table(sql As String, ParamArray values() As Object) As DataTable
        ' Parameters bind exactly as in Exec, and the adapter opens and closes its own connection
        ' during Fill.
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, Achievements.ConnStr)
            For i As Integer = 0 To values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function Unique(prefix As String) As String
        ' Gives the prefix, a space and six hex characters, so seeded names differ between runs
        ' while still sorting by prefix.
        Return prefix & " " & Guid.NewGuid.ToString("N").Substring(0, 6)
    End Function

    ''' <summary>A person with one role; returns the RoleID.</summary>
    Public Function NewRole(displayName As String, Optional organisation As String = Nothing, Optional tel1 As String = Nothing, Optional email1 As String = Nothing, Optional loginID As Integer = 0) As Integer
        ' CObj gives If an Object type so Nothing can be its other branch, and a loginID of 0 or
        ' less stores NULL.
        Dim personID As Integer = Exec("INSERT INTO tblCtcPersons (DisplayName, LoginID) VALUES (@p0, @p1); SELECT SCOPE_IDENTITY()", displayName, If(loginID > 0, CObj(loginID), Nothing))
        ' Every role made here is named "Default", and the new RoleID comes back through
        ' SCOPE_IDENTITY.
        Return Exec("INSERT INTO tblCtcRoles (PersonID, RoleName, Organisation, Tel1, Email1) VALUES (@p0, N'Default', @p1, @p2, @p3); SELECT SCOPE_IDENTITY()", personID, organisation, tel1, email1)
    End Function

    ''' <summary>A saved record of roleID; returns the ContactID.</summary>
    Public Function NewRecord(roleID As Integer, medium As String, subject As String, category As String, targetDate As Object, misc As String, Optional endDate As Object = Nothing, Optional oStatus As String = "P") As Integer
        Dim id As Integer = Exec("INSERT INTO tblCtcContact (Medium, Subject, Category, TargetDate, EndDate, Misc, OStatus, CreatedDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, GETDATE()); SELECT SCOPE_IDENTITY()",
                                 medium, subject, category, targetDate, endDate, misc, oStatus)
        ' A roleID of 0 or less leaves the record linked to no one.
        If roleID > 0 Then Exec("INSERT INTO tblCtcContactInfo (ContactID, RoleID) VALUES (@p0, @p1)", id, roleID)
        Return id
    End Function
End Module

''' <summary>A browser session on the started application: GET a page, post its form back.</summary>
Public Class WebSession
    ''' <summary>
    ''' The cookie container carries the session cookie from Get to the following Posts.
    ''' </summary>
    Private ReadOnly _http As New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer})
    Public Html As String
    Public Response As HttpResponseMessage

    Public Sub [Get](page As String)
        ' .Result blocks until the page arrives, so tests stay synchronous.
        Response = _http.GetAsync(WebUrl & page).Result
        Html = Response.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>Posts the page's hidden fields with the given fields.</summary>
    Public Sub Post(page As String, ParamArray fields() As String)
        Dim form As New List(Of KeyValuePair(Of String, String))
        ' Only hidden inputs with attributes in exactly this order (type, name, id, value) are
        ' picked up, and their values are HTML-decoded before being sent back.
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, Net.WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        ' Fields come as name, value pairs, so an odd count runs past the array's end.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        ' Hidden fields are added first and the given fields after them.
        Response = _http.PostAsync(WebUrl & page, New FormUrlEncodedContent(form)).Result
        Html = Response.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>The cells of each row of the table with that id (header row first).</summary>
    Public Function Table(id As String) As List(Of List(Of String))
        Dim r As New List(Of List(Of String))
        ' Takes the table with that id up to its first closing tag; if there is no such table, the
        ' empty string yields no rows.
        Dim t As Match = Regex.Match(Html, "<table[^>]*id=""" & id & """.*?</table>", RegexOptions.Singleline)
        For Each row As Match In Regex.Matches(If(t.Success, t.Value, ""), "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            ' Header and data cells alike are kept as trimmed inner HTML, with any markup inside
            ' them intact.
            r.Add(Regex.Matches(row.Groups(1).Value, "<t[dh][^>]*>(.*?)</t[dh]>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) c.Groups(1).Value.Trim).ToList)
        Next
        Return r
    End Function
End Class
