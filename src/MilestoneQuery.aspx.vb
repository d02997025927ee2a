' Lets a user choose up to four milestones from identical lookup lists and shows, for each person
' without an organisation, the target date and Misc value recorded for each chosen milestone,
' either in a grid or as an Excel export. The lists are filled once on the first load. Generate
' and Export both take their SQL from GetResultsSQL, which reads the lists' selected texts, so the
' lists must be populated before either button runs. While the grid binds, each data row's first
' cell is read as a role ID and used to fetch that person's contact details into the third cell.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class MilestoneQuery
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Filling the lists only on the first request keeps the user's selections across postbacks;
    ''' refilling them on every load would reset them before the button handlers read SelectedItem.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Page.IsPostBack = False Then
            Call PMilestones()
        End If
    End Sub
    Private Sub PMilestones()
        ' Each list gets the same query, so all four offer the same Milestone lookup rows, ordered
        ' by DispOrder and then by Description. Description is shown and LookupKey is the value,
        ' but the other methods here match on the shown text, not the key.
        iddlMs1.SQLString = "SELECT LookupKey,Description FROM tblCtcLookUp WHERE LookupCat= N'Milestone' ORDER BY DispOrder, Description"
        iddlMs1.ConnectionString = modData.ConnStr
        With iddlMs1
        .DataTextField = "Description"
        .DataValueField = "LookupKey"
        ' This placeholder text must stay identical to the literal that btnGenerate_Click compares
        ' against; otherwise an unselected list would put its placeholder into a column header.
        .Populate(True, "- Select an achievement -", "")
        End With

        iddlMs2.SQLString = "SELECT LookupKey,Description FROM tblCtcLookUp WHERE LookupCat= N'Milestone' ORDER BY DispOrder, Description"
        iddlMs2.ConnectionString = modData.ConnStr
        With iddlMs2
            .DataTextField = "Description"
            .DataValueField = "LookupKey"
            .Populate(True, "- Select an achievement -", "")
        End With

        iddlMs3.SQLString = "SELECT LookupKey,Description FROM tblCtcLookUp WHERE LookupCat= N'Milestone' ORDER BY DispOrder, Description"
        iddlMs3.ConnectionString = modData.ConnStr
        With iddlMs3
            .DataTextField = "Description"
            .DataValueField = "LookupKey"
            .Populate(True, "- Select an achievement -", "")
        End With

        iddlMs4.SQLString = "SELECT LookupKey,Description FROM tblCtcLookUp WHERE LookupCat= N'Milestone' ORDER BY DispOrder, Description"
        iddlMs4.ConnectionString = modData.ConnStr
        With iddlMs4
            .DataTextField = "Description"
            .DataValueField = "LookupKey"
            .Populate(True, "- Select an achievement -", "")
        End With
    End Sub
    ''' <summary>
    ''' Builds an HTML fragment of a person's phone, email and address lines for the contact cell,
    ''' using only the first row returned. It returns an empty string when the role has no row or
    ''' has an organisation.
    ''' </summary>
    Private Function GetGuestContactDetails(roleId As Integer) As String
        Dim dt As New DataTable
        ' Under SQL Server's default null concatenation, gAddress is null whenever Address or
        ' PostalCode is null, so it tests whether both parts exist. Country falls back to
        ' 'Singapore', so postal code 123456 gives the gPostal value 'Singapore 123456'.
        Dim strSQL As String = "SELECT Tel1,Tel2,Mobile,Email1,Email2, Address + '<br/>' + SPACE(LEN('Address: ')) + " & _
            "ISNULL(Country,'Singapore') + ' ' + PostalCode gAddress, Address, " & _
            "ISNULL(Country,'Singapore') + ' ' + PostalCode gPostal " & _
            "FROM vwCtcPRoles WHERE RoleID = " & roleId & " AND LEN(ISNULL(Organisation,''))=0"
        Dim strDetails As String = String.Empty
        ' Only a positive return from ExecSQLDR is treated as having rows, so dt.Rows(0) is read
        ' only inside this branch.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            ' Each field adds a labelled line only when it is non-empty after NZStr maps nulls to
            ' an empty string; for example, Tel1 set and Tel2 null gives just the 'Home No:' line.
            ' Values are HTML-encoded but the '<br/>' tags are not, so the tags still break lines.
            strDetails &= IIf(Len(NZStr(dt.Rows(0)("Tel1"), "")) > 0, "Home No: " & Server.HtmlEncode(NZStr(dt.Rows(0)("Tel1"), "")) & "<br/>", "")
            strDetails &= IIf(Len(NZStr(dt.Rows(0)("Tel2"), "")) > 0, "Office No: " & Server.HtmlEncode(NZStr(dt.Rows(0)("Tel2"), "")) & "<br/>", "")
            strDetails &= IIf(Len(NZStr(dt.Rows(0)("Mobile"), "")) > 0, "Mobile No: " & Server.HtmlEncode(NZStr(dt.Rows(0)("Mobile"), "")) & "<br/>", "")
            strDetails &= IIf(Len(NZStr(dt.Rows(0)("Email1"), "")) > 0, "Email1: " & Server.HtmlEncode(NZStr(dt.Rows(0)("Email1"), "")) & "<br/>", "")
            strDetails &= IIf(Len(NZStr(dt.Rows(0)("Email2"), "")) > 0, "Email2: " & Server.HtmlEncode(NZStr(dt.Rows(0)("Email2"), "")) & "<br/>", "")
            ' The address is rebuilt from Address and gPostal instead of printing gAddress, so
            ' both data parts are encoded while the break between them stays markup; gAddress only
            ' decides whether the block appears.
            strDetails &= IIf(Len(NZStr(dt.Rows(0)("gAddress"), "")) > 0, "Address: " & Server.HtmlEncode(NZStr(dt.Rows(0)("Address"), "")) & "<br/>" & _
                Space(Len("Address:")) & Server.HtmlEncode(NZStr(dt.Rows(0)("gPostal"), "")) & "<br/>", "")
        End If
        Return strDetails
    End Function
    ''' <summary>
    ''' The statement that Generate lists and Export sends, for the milestones chosen in the lists.
    ''' </summary>
    Private Function GetResultsSQL() As String
        ' Subqueries x, y, z and w each collect the role, TargetDate and Misc for one list's
        ' subject. Each FULL OUTER JOIN matches on the COALESCE of the earlier role IDs, so a role
        ' with any chosen milestone forms one combined row. For example, a role with only
        ' milestones 2 and 4 comes from y, matches w through COALESCE(null, y.RoleID, null), and
        ' has null t1, s1, t3 and s3. In SQL Server, NULL sorts last under DESC, so roles with no
        ' milestone 1 fall below those that have one.
        Dim strSQL As String = "SELECT Res.RoleID, pr.DisplayName, Res.t1, Res.s1, Res.t2, Res.s2, Res.t3, Res.s3, Res.t4, Res.s4 " & _
            "FROM (SELECT COALESCE(x.RoleID,y.RoleID,z.RoleID,w.RoleID) AS RoleID, x.TargetDate AS t1, x.Misc AS s1, " & _
            "y.TargetDate AS t2, y.Misc AS s2, z.TargetDate AS t3, z.Misc AS s3, w.TargetDate AS t4, w.Misc AS s4 " & _
            "FROM (SELECT a.RoleID, b.TargetDate, b.Misc FROM tblCtcContactInfo a INNER JOIN " & _
            "tblCtcContact b ON a.ContactID = b.ContactID WHERE b.Subject = " & SQLQuotes(iddlMs1.SelectedItem.Text, DBType.DBString) & _
            " AND Category = 'Achievement')x FULL OUTER JOIN " & _
            "(SELECT b.RoleID, a.TargetDate, a.Misc FROM tblCtcContact a INNER JOIN " & _
            "tblCtcContactInfo b ON a.ContactID = b.ContactID WHERE a.Subject = " & SQLQuotes(iddlMs2.SelectedItem.Text, DBType.DBString) & _
            " AND Category = 'Achievement')y ON x.RoleID = y.RoleID FULL OUTER JOIN " & _
            "(SELECT b.RoleID, a.TargetDate, a.Misc FROM tblCtcContact a INNER JOIN " & _
            "tblCtcContactInfo b ON a.ContactID = b.ContactID WHERE a.Subject = " & SQLQuotes(iddlMs3.SelectedItem.Text, DBType.DBString) & _
            " AND Category = 'Achievement')z ON COALESCE(x.RoleID,y.RoleID) = z.RoleID FULL OUTER JOIN " & _
            "(SELECT b.RoleID, a.TargetDate, a.Misc FROM tblCtcContact a INNER JOIN " & _
            "tblCtcContactInfo b ON a.ContactID = b.ContactID WHERE a.Subject = " & SQLQuotes(iddlMs4.SelectedItem.Text, DBType.DBString) & _
            " AND Category = 'Achievement')w ON COALESCE(x.RoleID,y.RoleID,z.RoleID) = w.RoleID ) " & _
            "Res INNER JOIN vwCtcPRoles pr ON Res.RoleID = pr.RoleID WHERE LEN(ISNULL(pr.Organisation,''))=0 ORDER BY t1 DESC,t2 DESC,t3 DESC,t4 DESC"
        ' The statement is rebuilt from the current selections on every call, so Generate and
        ' Export query the same rows for the same selections. A role with two contacts under one
        ' subject appears once per combination.
        Return strSQL
    End Function
    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        Dim dt As New DataTable
        Dim strSQL As String = GetResultsSQL()
        ' Headers go to grid columns 3, 5, 7 and 9, one for each list. A list left on its
        ' placeholder gets a generic name; for example, an unselected list 2 shows 'Milestone 2',
        ' while a chosen item shows its description.
        If iddlMs1.SelectedItem.Text = "- Select an achievement -" Then
            dgResults.Columns(3).HeaderText = "Milestone 1"
        Else
            dgResults.Columns(3).HeaderText = iddlMs1.SelectedItem.Text
        End If
        If iddlMs2.SelectedItem.Text = "- Select an achievement -" Then
            dgResults.Columns(5).HeaderText = "Milestone 2"
        Else
            dgResults.Columns(5).HeaderText = iddlMs2.SelectedItem.Text
        End If

        If iddlMs3.SelectedItem.Text = "- Select an achievement -" Then
            dgResults.Columns(7).HeaderText = "Milestone 3"
        Else
            dgResults.Columns(7).HeaderText = iddlMs3.SelectedItem.Text
        End If

        If iddlMs4.SelectedItem.Text = "- Select an achievement -" Then
            dgResults.Columns(9).HeaderText = "Milestone 4"
        Else
            dgResults.Columns(9).HeaderText = iddlMs4.SelectedItem.Text
        End If

        ' When rows exist, the table is bound and the message is cleared; otherwise the grid is
        ' hidden and bound to an empty source.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            lblInfo.Text = ""
            dgResults.Visible = True
            dgResults.DataSource = dt
            dgResults.DataBind()
        Else
            lblInfo.Text = "There are no Listed Persons for selected milestones at this moment."
            dgResults.Visible = False
            dgResults.DataSource = ""
            dgResults.DataBind()
        End If
        ' The table is disposed after binding, because nothing later in this handler reads it.
        dt.Dispose()
    End Sub
    Private Sub dgResults_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgResults.ItemDataBound
        ' Cell 0 must hold the RoleID. It is read for every item type, including header and
        ' footer, but it is used only for data rows.
        Dim roleId As Integer = NZInt(e.Item.Cells(0).Text, 0)
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                ' Every data and alternating row runs its own contact query, and the result
                ' replaces whatever cell 2 was bound to.
                e.Item.Cells(2).Text = GetGuestContactDetails(roleId)
        End Select
    End Sub
    ''' <summary>
    ''' Returns milestone 1's target date for one role, formatted as a two-digit day, abbreviated
    ''' month name and four-digit year. The query lists the newest dates first.
    ''' </summary>
    Private Function GetMilestone1(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.TargetDate FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON a.ContactID = b.ContactID " & _
            "WHERE a.RoleID = " & roleId & " AND b.Subject = " & SQLQuotes(iddlMs1.SelectedItem.Text, DBType.DBStringN) & " Order by b.TargetDate DESC"
        Return Format(ExecSQLScalar(strSQL, 240, False, ""), "dd MMM yyyy")
    End Function
    ''' <summary>
    ''' Returns milestone 1's Misc value for one role, or an empty string through NZStr when nothing
    ''' comes back. With no ORDER BY, which of several matching contacts supplies the value follows
    ''' the database's order.
    ''' </summary>
    Private Function GetMs1Status(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.Misc FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON " & _
            "a.ContactID = b.ContactID WHERE a.RoleID = " & roleId & " AND b.Subject = " & _
            SQLQuotes(iddlMs1.SelectedItem.Text, DBType.DBStringN)
        Return NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
    End Function
    ''' <summary>
    ''' Works like GetMilestone1, but uses the second list's selected text.
    ''' </summary>
    Private Function GetMilestone2(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.TargetDate FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON a.ContactID = b.ContactID " & _
            "WHERE a.RoleID = " & roleId & " AND b.Subject = " & SQLQuotes(iddlMs2.SelectedItem.Text, DBType.DBStringN) & " Order by b.TargetDate DESC"
        Return Format(ExecSQLScalar(strSQL, 240, False, ""), "dd MMM yyyy")
    End Function
    ''' <summary>
    ''' Works like GetMs1Status, but uses the second list's selected text.
    ''' </summary>
    Private Function GetMs2Status(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.Misc FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON " & _
            "a.ContactID = b.ContactID WHERE a.RoleID = " & roleId & " AND b.Subject = " & _
            SQLQuotes(iddlMs2.SelectedItem.Text, DBType.DBStringN)
        Return NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
    End Function
    ''' <summary>
    ''' Works like GetMilestone1, but uses the third list's selected text.
    ''' </summary>
    Private Function GetMilestone3(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.TargetDate FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON a.ContactID = b.ContactID " & _
            "WHERE a.RoleID = " & roleId & " AND b.Subject = " & SQLQuotes(iddlMs3.SelectedItem.Text, DBType.DBStringN) & " Order by b.TargetDate DESC"
        Return Format(ExecSQLScalar(strSQL, 240, False, ""), "dd MMM yyyy")
    End Function
    ''' <summary>
    ''' Works like GetMs1Status, but uses the third list's selected text.
    ''' </summary>
    Private Function GetMs3Status(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.Misc FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON " & _
            "a.ContactID = b.ContactID WHERE a.RoleID = " & roleId & " AND b.Subject = " & _
            SQLQuotes(iddlMs3.SelectedItem.Text, DBType.DBStringN)
        Return NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
    End Function
    ''' <summary>
    ''' Works like GetMilestone1, but uses the fourth list's selected text.
    ''' </summary>
    Private Function GetMilestone4(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.TargetDate FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON a.ContactID = b.ContactID " & _
            "WHERE a.RoleID = " & roleId & " AND b.Subject = " & SQLQuotes(iddlMs4.SelectedItem.Text, DBType.DBStringN) & " Order by b.TargetDate DESC"
        Return Format(ExecSQLScalar(strSQL, 240, False, ""), "dd MMM yyyy")
    End Function
    ''' <summary>
    ''' Works like GetMs1Status, but uses the fourth list's selected text.
    ''' </summary>
    Private Function GetMs4Status(roleId As Integer) As String
        Dim strSQL As String = "SELECT b.Misc FROM tblCtcContactInfo a INNER JOIN tblCtcContact b ON " & _
            "a.ContactID = b.ContactID WHERE a.RoleID = " & roleId & " AND b.Subject = " & _
            SQLQuotes(iddlMs4.SelectedItem.Text, DBType.DBStringN)
        Return NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
    End Function

    Protected Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        ' Where rows match, ExportToExcel sends them as the response; otherwise it gives its error.
        Dim strError As String = ""
        ' Reusing GetResultsSQL means the export selects the same rows the grid would show for the
        ' current selections.
        ExportToExcel(GetResultsSQL(), strError)
        ' Assigning strError unconditionally also clears any earlier message when this point is
        ' reached with no error.
        lblInfo.Text = strError
    End Sub


End Class
