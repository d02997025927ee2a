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
        Dim z As String = Unique("Z"), a As String = Unique("A"), b As String = Unique("B")
        AddMilestone(b, 2) : AddMilestone(z, 1) : AddMilestone(a, 2)
        Dim web As New WebSession
        web.Get("MilestoneQuery.aspx")
        For Each list As String In {"iddlMs1", "iddlMs2", "iddlMs3", "iddlMs4"}
            Dim sel As String = Regex.Match(web.Html, "<select name=""" & list & """.*?</select>", RegexOptions.Singleline).Value
            Dim texts As List(Of String) = Regex.Matches(sel, "<option[^>]*>(.*?)</option>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
            Assert.Equal("- Select an achievement -", texts(0))
            Assert.True(texts.IndexOf(z) < texts.IndexOf(a) AndAlso texts.IndexOf(a) < texts.IndexOf(b), String.Join(", ", texts))
        Next
    End Sub

    <Fact>
    Public Sub GenerateListsIndividualsWithChosenMilestones()
        Dim m1 As String = Unique("Swim"), m2 As String = Unique("Run")
        Dim k1 As String = AddMilestone(m1, 1), k2 As String = AddMilestone(m2, 1)
        Dim ann As Integer = NewRole(Unique("Ann"), Nothing, "555-1", "ann@x.org")
        Dim bob As Integer = NewRole(Unique("Bob"), "")
        Dim org As Integer = NewRole(Unique("Org"), "Acme")
        NewRecord(ann, "Calendar", m1, "Achievement", #3/1/2025#, "Gold")
        NewRecord(ann, "Calendar", m2, "Achievement", #5/5/2025#, "Merit")
        NewRecord(bob, "Calendar", m2, "Achievement", #2/2/2024#, "Pass")
        NewRecord(org, "Calendar", m1, "Achievement", #1/1/2025#, "Gold")
        NewRecord(bob, "Calendar", m1, "Other", #1/1/2025#, "Not an achievement")

        Dim web As New WebSession
        web.Get("MilestoneQuery.aspx")
        web.Post("MilestoneQuery.aspx", "iddlMs1", k1, "iddlMs2", k2, "iddlMs3", "", "iddlMs4", "", "btnGenerate", "Generate")
        Dim rows As List(Of List(Of String)) = web.Table("dgResults")
        Assert.Equal(3, rows.Count)
        Assert.Equal({"ID", "Name", "Contact Details", m1, "Status", m2, "Status", "Milestone 3", "Status", "Milestone 4", "Status"}, rows(0))
        Assert.Equal(ann.ToString, rows(1)(0))
        Assert.Equal({"01 Mar 2025", "Gold", "05 May 2025", "Merit"}, rows(1).Skip(3).Take(4))
        Assert.Equal("Home No: 555-1<br/>Email1: ann@x.org<br/>", rows(1)(2))
        Assert.Equal(bob.ToString, rows(2)(0))
        Assert.Equal({"&nbsp;", "&nbsp;", "02 Feb 2024", "Pass"}, rows(2).Skip(3).Take(4))
    End Sub

    <Fact>
    Public Sub MilestoneNoOneHasShowsTheMessage()
        Dim k As String = AddMilestone(Unique("Nobody"), 1)
        Dim web As New WebSession
        web.Get("MilestoneQuery.aspx")
        web.Post("MilestoneQuery.aspx", "iddlMs1", k, "iddlMs2", "", "iddlMs3", "", "iddlMs4", "", "btnGenerate", "Generate")
        Assert.Contains("There are no Listed Persons for selected milestones at this moment.", web.Html)
        Assert.Empty(web.Table("dgResults"))
    End Sub
End Class
