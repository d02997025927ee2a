Imports Xunit
Imports System.Text.RegularExpressions

Public Class MilestoneQueryTests
    Private Shared Function AddMilestone(name As String, dispOrder As Integer) As String
        Dim key As String = Guid.NewGuid.ToString("N").Substring(0, 10)
        TestDb.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'Milestone', @p0, @p1, @p2)", key, name, dispOrder)
        Return key
    End Function

    <Fact>
    Public Sub OpeningThePageListsTheMilestonesInOrder()
        ' The names share a prefix letter, and Unique appends a space and six hex characters, so
        ' "A …" sorts before "B …". z has DispOrder 1, while a and b share 2 and b is inserted
        ' first. The expected order z, a, b therefore means the lists sort by DispOrder and then
        ' by name, not by insertion order.
        Dim z As String = Unique("Z"), a As String = Unique("A"), b As String = Unique("B")
        AddMilestone(b, 2) : AddMilestone(z, 1) : AddMilestone(a, 2)
        Dim web As New WebSession
        web.Get("MilestoneQuery.aspx")
        For Each list As String In {"iddlMs1", "iddlMs2", "iddlMs3", "iddlMs4"}
            ' The lazy Singleline match runs from each select's name to its own closing tag, so
            ' every one of the four lists is checked on its own options.
            Dim sel As String = Regex.Match(web.Html, "<select name=""" & list & """.*?</select>", RegexOptions.Singleline).Value
            Dim texts As List(Of String) = Regex.Matches(sel, "<option[^>]*>(.*?)</option>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
            Assert.Equal("- Select an achievement -", texts(0))
            ' The joined option texts become the failure message, so a wrong order shows the whole
            ' list as rendered.
            Assert.True(texts.IndexOf(z) < texts.IndexOf(a) AndAlso texts.IndexOf(a) < texts.IndexOf(b), String.Join(", ", texts))
        Next
    End Sub

    ''' <summary>Ann has both milestones, Bob the second, Org's role belongs to an organisation.</summary>
    Private Shared Function Seed() As (m1 As String, m2 As String, k1 As String, k2 As String, ann As Integer, bob As Integer)
        Dim m1 As String = Unique("Swim"), m2 As String = Unique("Run")
        Dim k1 As String = AddMilestone(m1, 1), k2 As String = AddMilestone(m2, 1)
        Dim ann As Integer = NewRole(Unique("Ann"), Nothing, "555-1", "ann@x.org")
        ' Bob's organisation is an empty string, not Nothing, yet he is listed below, so an empty
        ' organisation still counts as an individual.
        Dim bob As Integer = NewRole(Unique("Bob"), "")
        Dim org As Integer = NewRole(Unique("Org"), "Acme")
        NewRecord(ann, "Calendar", m1, "Achievement", #3/1/2025#, "Gold")
        NewRecord(ann, "Calendar", m2, "Achievement", #5/5/2025#, "Merit")
        ' Ann has both milestones, Bob has only m2 as an Achievement, and his m1 row below has
        ' category "Other". With Org's role under "Acme", the Generate test sees just Ann and Bob,
        ' and Bob's m1 cells stay blank.
        NewRecord(bob, "Calendar", m2, "Achievement", #2/2/2024#, "Pass")
        NewRecord(org, "Calendar", m1, "Achievement", #1/1/2025#, "Gold")
        NewRecord(bob, "Calendar", m1, "Other", #1/1/2025#, "Not an achievement")
        Return (m1, m2, k1, k2, ann, bob)
    End Function

    <Fact>
    Public Sub GenerateListsIndividualsWithChosenMilestones()
        Dim d = Seed()
        Dim web As New WebSession
        ' The first GET supplies the hidden fields that Post sends back with the chosen keys.
        web.Get("MilestoneQuery.aspx")
        web.Post("MilestoneQuery.aspx", "iddlMs1", d.k1, "iddlMs2", d.k2, "iddlMs3", "", "iddlMs4", "", "btnGenerate", "Generate")
        Dim rows As List(Of List(Of String)) = web.Table("dgResults")
        ' One header row plus exactly Ann and Bob, so Org and the "Other" record are not listed.
        Assert.Equal(3, rows.Count)
        ' Chosen lists take the milestone's name as their heading, while unused lists keep
        ' "Milestone 3" and "Milestone 4", and each is followed by a Status column.
        Assert.Equal({"ID", "Name", "Contact Details", d.m1, "Status", d.m2, "Status", "Milestone 3", "Status", "Milestone 4", "Status"}, rows(0))
        Assert.Equal(d.ann.ToString, rows(1)(0))
        ' Skip(3) passes ID, Name and Contact Details; dates show as day, short month, year, e.g.
        ' 3/1/2025 as "01 Mar 2025".
        Assert.Equal({"01 Mar 2025", "Gold", "05 May 2025", "Merit"}, rows(1).Skip(3).Take(4))
        ' Tel1 is labelled "Home No" and Email1 "Email1", each ended by a line break.
        Assert.Equal("Home No: 555-1<br/>Email1: ann@x.org<br/>", rows(1)(2))
        Assert.Equal(d.bob.ToString, rows(2)(0))
        ' Empty cells in the grid render as &nbsp;.
        Assert.Equal({"&nbsp;", "&nbsp;", "02 Feb 2024", "Pass"}, rows(2).Skip(3).Take(4))
        ' Milestones chosen in the second and third lists only: Ann still has one row.
        web.Post("MilestoneQuery.aspx", "iddlMs1", "", "iddlMs2", d.k1, "iddlMs3", d.k2, "iddlMs4", "", "btnGenerate", "Generate")
        rows = web.Table("dgResults")
        Assert.Equal(3, rows.Count)
        ' Columns follow the list positions, so with list 1 blank Skip(5) passes ID, Name, Contact
        ' and the empty first pair.
        Assert.Equal({"01 Mar 2025", "Gold", "05 May 2025", "Merit"}, rows.Single(Function(r) r(0) = d.ann.ToString).Skip(5).Take(4))
    End Sub

    <Fact>
    Public Sub ExportSendsTheListedRowsAsAnExcelFile()
        Dim d = Seed()
        Dim web As New WebSession
        web.Get("MilestoneQuery.aspx")
        web.Post("MilestoneQuery.aspx", "iddlMs1", d.k1, "iddlMs2", d.k2, "iddlMs3", "", "iddlMs4", "", "btnExport", "Export")
        Assert.Equal("application/vnd.ms-excel", web.Response.Content.Headers.ContentType.MediaType)
        Assert.Contains("attachment; filename=Exported.xls", String.Join(";", web.Response.Content.Headers.GetValues("Content-Disposition")))
        ' The response carries only the results table, not the page around it.
        Assert.DoesNotContain("<form", web.Html)
        ' The exported table has no id, so one is inserted to reuse the Table parser on a fresh
        ' session.
        Dim rows As List(Of List(Of String)) = New WebSession With {.Html = web.Html.Replace("<table", "<table id=""x""")}.Table("x")
        ' The export uses raw column names instead of the grid's headings.
        Assert.Equal({"RoleID", "DisplayName", "t1", "s1", "t2", "s2", "t3", "s3", "t4", "s4"}, rows(0))
        Assert.Equal(3, rows.Count)
        Assert.Equal({d.ann.ToString, "Gold", "Merit"}, {rows(1)(0), rows(1)(3), rows(1)(5)})
        ' The date cell parses back to the stored date rather than the grid's display text.
        Assert.Equal(#3/1/2025#, CDate(rows(1)(2)))
        ' A missing status is an empty cell here, unlike &nbsp; in the grid.
        Assert.Equal({d.bob.ToString, "", "Pass"}, {rows(2)(0), rows(2)(3), rows(2)(5)})
    End Sub

    <Fact>
    Public Sub MilestoneNoOneHasShowsTheMessageOnGenerateAndExport()
        Dim k As String = AddMilestone(Unique("Nobody"), 1)
        Dim web As New WebSession
        web.Get("MilestoneQuery.aspx")
        web.Post("MilestoneQuery.aspx", "iddlMs1", k, "iddlMs2", "", "iddlMs3", "", "iddlMs4", "", "btnGenerate", "Generate")
        Assert.Contains("There are no Listed Persons for selected milestones at this moment.", web.Html)
        ' With no results no grid is rendered, so Table finds no table and returns an empty list.
        Assert.Empty(web.Table("dgResults"))
        web.Post("MilestoneQuery.aspx", "iddlMs1", k, "iddlMs2", "", "iddlMs3", "", "iddlMs4", "", "btnExport", "Export")
        Assert.Contains("Unable to export results into excel file.", web.Html)
        ' A failed export returns the page with its form and message instead of a file.
        Assert.Contains("<form", web.Html)
    End Sub
End Class
