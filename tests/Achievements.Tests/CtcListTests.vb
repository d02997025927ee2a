Imports Xunit
Imports Achievements

''' <summary>
''' Tests the contact-record list queries against the test database. Each test saves records through
''' Rec, calls one list function with a date window and a role filter, and compares the subjects it
''' returns. The constructor signs in Viewer, so every list call runs as that user, and Dispose
''' clears HttpContext.Current. ThreeEvents builds the shared visibility case: a record Viewer may
''' view through a security row, a record private to Other, and a record Viewer attends.
''' </summary>
Public Class CtcListTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test method, so these fields and the sign-in in the
    ''' constructor are set up again for every test.
    ''' </summary>
    Private ReadOnly viewer As User = NewUser("Viewer")
    Private ReadOnly other As User = NewUser("Other")
    ''' <summary>
    ''' The window runs from 10 to 20 January 2031. It holds the 12–14 January dates used in
    ''' ThreeEvents, and DateFiltersKeepTheirBounds places records exactly on its two ends.
    ''' </summary>
    Private ReadOnly fromDate As Date = #1/10/2031#, toDate As Date = #1/20/2031#

    Public Sub New()
        SignInAs(viewer)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Web.HttpContext.Current = Nothing
    End Sub

    ''' <summary>A saved record attended by attendee (0: none), with a View row for viewTarget.</summary>
    Private Shared Function Rec(subject As String, medium As String, target As Object, endDate As Object, attendee As Integer, Optional viewTarget As String = Nothing, Optional status As String = "P") As Integer
        ' The date parameters are Object so that a caller can pass Nothing for an undated target
        ' or an open end date.
        Dim cid As Integer = NewRecord(attendee, medium, subject, Nothing, target, Nothing, endDate, status)
        ' Target can hold several names separated by semicolons. A's target "x;" & viewer.UserName
        ' still makes A visible to Viewer, as the assertions in CalendarListsWhatTheViewerMaySee
        ' show.
        If viewTarget IsNot Nothing Then TestDb.Exec("INSERT INTO tblCtcContactSecurity (ContactID, Permission, Target) VALUES (@p0, 4, @p1)", cid, viewTarget)
        Return cid
    End Function

    ''' <summary>
    ''' Sorting makes each assertion independent of the row order the query returns. Tests that
    ''' check order, such as UndatedTasksCountFromCreationAndOpenOnesStay, read dt.Rows directly.
    ''' </summary>
    Private Shared Function Subjects(dt As DataTable) As String()
        Return Rows(dt, "Subject").Select(Function(x) CStr(x)).OrderBy(Function(x) x).ToArray
    End Function

    ''' <summary>A: Other attends, Viewer may view. B: Other attends, private. C: Viewer attends.</summary>
    Private Sub ThreeEvents(Optional medium As String = "Calendar")
        ' A is the only record with an end date. B's security row names only Other, so B stays
        ' hidden from Viewer.
        Rec("A", medium, #1/12/2031 9:00:00 AM#, #1/12/2031 10:00:00 AM#, other.RoleID, "x;" & viewer.UserName)
        Rec("B", medium, #1/13/2031 9:00:00 AM#, Nothing, other.RoleID, other.UserName)
        Rec("C", medium, #1/14/2031 9:00:00 AM#, Nothing, viewer.RoleID)
    End Sub

    <Fact>
    Public Sub CalendarListsWhatTheViewerMaySee()
        ThreeEvents()
        Dim dt As DataTable = Nothing
        ' The role argument filters by attendee. Other's role gives only A, because B is hidden
        ' from Viewer. Role 0 applies no attendee filter and gives A and C. Viewer's role gives
        ' only C.
        GetEventList2(fromDate, toDate, other.RoleID, "", "", "", dt)
        Assert.Equal({"A"}, Subjects(dt))
        dt = Nothing : GetEventList2(fromDate, toDate, 0, "", "", "", dt)
        Assert.Equal({"A", "C"}, Subjects(dt))
        dt = Nothing : GetEventList2(fromDate, toDate, viewer.RoleID, "", "", "", dt)
        Assert.Equal({"C"}, Subjects(dt))
        ' The private list returns records the viewer may not see, with the subject replaced by
        ' "Private " (with a trailing space). Here that is B.
        dt = Nothing : GetEventPrivateList(fromDate, toDate, other.RoleID, "", "", dt)
        Assert.Equal({"Private "}, Subjects(dt))
        dt = Nothing
        ' The return value is the row count. Viewer's own role has no hidden records, so the count
        ' is 0.
        Assert.Equal(0, GetEventPrivateList(fromDate, toDate, viewer.RoleID, "", "", dt))
        ' Visible and private events together; the viewer's own list has nothing private.
        dt = Nothing : GetCompleteEventCRList2(fromDate, toDate, other.RoleID, Nothing, "", "", "", dt)
        ' The complete list joins both lists: Other's role gives visible A plus B masked as
        ' "Private ".
        Assert.Equal({"A", "Private "}, Subjects(dt))
        dt = Nothing : GetCompleteEventCRList2(fromDate, toDate, viewer.RoleID, Nothing, "", "", "", dt)
        Assert.Equal({"C"}, Subjects(dt))
        ' The month grid marks the start day of C, which has no EndDate.
        Assert.Equal("14 Jan 2031", GenEventDatesList(#1/14/2031#, viewer.RoleID))
    End Sub

    <Fact>
    Public Sub ProjectFilterDropsOtherProjects()
        Dim medium As String = Unique("Project")
        ThreeEvents(medium)
        ' The update is limited to this test's unique medium so that rows from other tests keep
        ' their ProjectID. C goes to P1, and A and B go to P2.
        TestDb.Exec("UPDATE tblCtcContact SET ProjectID = CASE Subject WHEN N'C' THEN N'P1' ELSE N'P2' END WHERE Medium = @p0", medium)
        Dim dt As DataTable = Nothing
        ' The project argument keeps only records in P1. With role 0, that leaves C alone.
        GetCRList2(fromDate, toDate, medium, 0, "P1", Nothing, Nothing, "", "", "", dt)
        Assert.Equal({"C"}, Subjects(dt))
        dt = Nothing
        ' B, the only private record, is in P2. So the P1 private count is 0 and the P2 private
        ' count is 1.
        Assert.Equal(0, GetCRPrivateList(fromDate, toDate, medium, other.RoleID, "P1", Nothing, Nothing, "", "", dt))
        Assert.Equal(1, GetCRPrivateList(fromDate, toDate, medium, other.RoleID, "P2", Nothing, Nothing, "", "", dt))
    End Sub

    <Fact>
    Public Sub TargetOnlyModelNeedsASecurityRow()
        Dim medium As String = Unique(medium)
        ThreeEvents(medium)
        Dim dt As DataTable = Nothing
        ' Under TargetOnly, a record is listed only through a security row naming the viewer. A
        ' has such a row. C, which Viewer attends but which has no security row, drops out. So
        ' Viewer's role returns an empty list.
        For Each c In {(0, "A"), (other.RoleID, "A"), (viewer.RoleID, "")}
            dt = Nothing
            GetCRList2(fromDate, toDate, medium, c.Item1, Nothing, Nothing, Nothing, "", "", "", dt, SecurityModel.TargetOnly)
            Assert.Equal(c.Item2, String.Join(",", Subjects(dt)))
        Next
        ' Under either security model, B is still the one private record, found with Other's role
        ' and with role 0.
        dt = Nothing : GetCRPrivateList(fromDate, toDate, medium, other.RoleID, Nothing, Nothing, Nothing, "", "", dt, SecurityModel.TargetOnly)
        Assert.Equal(1, dt.Rows.Count)
        dt = Nothing : GetCRPrivateList(fromDate, toDate, medium, 0, Nothing, Nothing, Nothing, "", "", dt, SecurityModel.ParticipantNTarget)
        Assert.Equal(1, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifiedSinceKeepsRecentChanges()
        Dim a As Integer = Rec("A", "Calendar", #1/12/2031#, Nothing, viewer.RoleID), b As Integer = Rec("B", "Task", #1/12/2031#, Nothing, viewer.RoleID)
        Rec("Old", "Calendar", #1/12/2031#, Nothing, viewer.RoleID) : Rec("Old", "Task", #1/12/2031#, Nothing, viewer.RoleID)
        ' Only A and B get a ModifiedDate after the 31 December 2030 cutoff, so the two Old
        ' records are left out.
        TestDb.Exec("UPDATE tblCtcContact SET ModifiedDate = @p0 WHERE ContactID IN (@p1, @p2)", #1/1/2031#, a, b)
        Dim dt As DataTable = Nothing
        ' The event list keeps only Calendar records and the task list keeps only Task records.
        ' The task list accepts Nothing for both window dates when ModifiedSince is given.
        GetEventList3(fromDate, toDate, #12/31/2030#, 0, "", "", "", dt)
        Assert.Equal({"A"}, Subjects(dt))
        dt = Nothing : GetTaskList3(Nothing, Nothing, #12/31/2030#, 0, "", "", "", dt)
        Assert.Equal({"B"}, Subjects(dt))
    End Sub

    <Fact>
    Public Sub UndatedTasksCountFromCreationAndOpenOnesStay()
        ' Today is read once so that every offset below counts from the same day.
        Dim day0 As Date = Today
        ' This task has no target date, yet it appears in a window from yesterday to tomorrow.
        Rec("Undated", "Task", Nothing, Nothing, viewer.RoleID)
        Rec("Open", "Task", day0.AddDays(-10), Nothing, viewer.RoleID)
        ' Closed ended five days ago and drops out. Open started ten days ago, has no end, and
        ' stays. Later starts after the window.
        Rec("Closed", "Task", day0.AddDays(-10), day0.AddDays(-5), viewer.RoleID)
        Rec("Later", "Task", day0.AddDays(10), Nothing, viewer.RoleID)
        Dim dt As DataTable = Nothing
        GetTaskList2(day0.AddDays(-1), day0.AddDays(1), 0, "", "", "", dt)
        Assert.Equal({"Open", "Undated"}, Subjects(dt))
        ' Open comes before Undated in the order the query returns.
        Assert.Equal("Open", dt.Rows(0)("Subject"))
    End Sub

    <Fact>
    Public Sub DateFiltersKeepTheirBounds()
        ' The expected lists in the loop show the bounds. TargetDateOnly takes only target dates
        ' inside the window, so StartsAtTo, which starts exactly at toDate, is excluded.
        ' TargetNEndDate takes records that overlap the window, so EndsAtFrom, which ends exactly
        ' at fromDate, is included. With a NULL end, NULLForever treats the record as open forever
        ' and adds OpenBefore. NULLStart uses the target date alone, so OpenBefore is left out.
        Rec("EndsAtFrom", "Note", fromDate.AddHours(-2), fromDate, viewer.RoleID)
        Rec("StartsAtTo", "Note", toDate, toDate.AddHours(1), viewer.RoleID)
        Rec("OpenBefore", "Note", fromDate.AddDays(-1), Nothing, viewer.RoleID)
        Rec("OpenInside", "Note", fromDate.AddDays(1), Nothing, viewer.RoleID)
        Dim smart As Integer = Rec("ActuallyInside", "Note", fromDate.AddDays(-5), fromDate.AddDays(-4), viewer.RoleID)
        ' The Smart filters use ActualStartDate and ActualEndDate when they are set. These two
        ' dates move ActuallyInside, whose target and end fall before the window, to 12–13
        ' January, inside it.
        TestDb.Exec("UPDATE tblCtcContact SET ActualStartDate = @p0, ActualEndDate = @p1 WHERE ContactID = @p2", fromDate.AddDays(2), fromDate.AddDays(3), smart)
        For Each c In {(DateFilterType.TargetDateOnly, "OpenInside"), (DateFilterType.TargetNEndDate, "EndsAtFrom"),
                       (DateFilterType.TgtNEndDtNULLForever, "EndsAtFrom,OpenBefore,OpenInside"), (DateFilterType.TgtNEndDtNULLStart, "EndsAtFrom,OpenInside"),
                       (DateFilterType.TgtDateOnly_Smart, "ActuallyInside,OpenInside"), (DateFilterType.TgtNEndDt_Smart, "ActuallyInside,EndsAtFrom")}
            Dim dt As DataTable = Nothing
            GetCRList2(fromDate, toDate, "Note", 0, Nothing, Nothing, Nothing, "", "", "", dt, DtFilter:=c.Item1)
            Assert.Equal(c.Item2, String.Join(",", Subjects(dt)))
        Next
        Dim msg As String = "", none As DataTable = Nothing
        ' An empty medium returns 0 without a query.
        Assert.Equal(0, GetCRList2(fromDate, toDate, "", 0, Nothing, Nothing, Nothing, "", "", "", none, ErrMsg:=msg))
        ' Missing dates also return 0.
        Assert.Equal(0, GetCRList2(Nothing, Nothing, "Note", 0, Nothing, Nothing, Nothing, "", "", "", none, ErrMsg:=msg))
        ' ErrMsg is passed by reference and each refusal appends its text, so the two messages run
        ' together with no separator.
        Assert.Equal("Medium field is required.Either FromDate, ToDate, or ModifiedSince date fields are required.", msg)
    End Sub

    <Fact>
    Public Sub StatusListsIncludeAndExclude()
        For Each s As String In {"P", "C", "D", ""}
            ' The loop passes s as the status, so the subjects are SP, SC, SD and the bare "S" for
            ' the empty status.
            Rec("S" & s, "Note", #1/12/2031#, Nothing, viewer.RoleID, Nothing, s)
        Next
        ' The include and exclude lists are split on "|" and empty entries are ignored, so "|||"
        ' filters nothing. Excluding "P" also drops the record with an empty status. "P|D" with
        ' exclude "D" leaves only SP, so the exclude list wins over the include list.
        For Each c In {("P||C", "", "SC,SP"), ("|||", "", "S,SC,SD,SP"), ("", "P", "SC,SD"), ("P|D", "D", "SP")}
            Dim dt As DataTable = Nothing
            GetCRList2(fromDate, toDate, "Note", 0, Nothing, Nothing, Nothing, c.Item1, c.Item2, "", dt)
            Assert.Equal(c.Item3, String.Join(",", Subjects(dt)))
        Next
    End Sub

    <Fact>
    Public Sub CategoriesComeInSortOrder()
        Dim scope As String = Unique("Scope")
        ' Beta and Alpha share SortOrder 2, and the expected order Zeta, Alpha, Beta shows that
        ' ties are ordered by Category.
        For Each c In {("Zeta", 1), ("Beta", 2), ("Alpha", 2)}
            TestDb.Exec("INSERT INTO tblCtcCategories (Category, SortOrder, Scope) VALUES (@p0, @p1, @p2)", c.Item1, c.Item2, scope)
        Next
        Dim dt As DataTable = Nothing
        Assert.Equal(3, GetCategoriesForScope(scope, dt))
        Assert.Equal({CObj("Zeta"), "Alpha", "Beta"}, Rows(dt, "Category"))
        dt = Nothing
        ' The table also holds categories from other tests, so only a lower bound on the count
        ' holds. The order check compares the SortOrder column with its own sorted copy.
        Assert.True(GetAllCategories(dt) >= 3)
        Assert.Equal(Rows(dt, "SortOrder").OrderBy(Function(x) CInt(x)), Rows(dt, "SortOrder"))
    End Sub

    <Fact>
    Public Sub FullDayTimesAreReadOrInserted()
        ' The started application's InitApp inserted the missing rows.
        Call New WebSession().Get("MilestoneQuery.aspx")
        ' LookupKey DESC puts FullDayStartTime before FullDayEndTime, so the pair reads as start
        ' time, then end time.
        Dim times = Function() Rows(TestDb.Table("SELECT Description FROM tblCtcLookup WHERE LookupCat = N'CalendarConfig' ORDER BY LookupKey DESC"), "Description")
        Assert.Equal({CObj("00:00"), "23:59"}, times())
        TestDb.Exec("UPDATE tblCtcLookup SET Description = N'07:30' WHERE LookupCat = N'CalendarConfig' AND LookupKey = N'FullDayStartTime'")
        ' The getter reads the stored text, so 07:30 becomes a time of day of 7:30.
        Assert.Equal(New TimeSpan(7, 30, 0), GetFullDayStartTime().TimeOfDay)
        TestDb.Exec("DELETE FROM tblCtcLookup WHERE LookupCat = N'CalendarConfig'")
        ' With the rows gone, the getters return 23:59 for the end. After GetFullDayStartTime,
        ' both rows exist again with 00:00 and 23:59.
        Assert.Equal(New TimeSpan(23, 59, 0), GetFullDayEndTime().TimeOfDay)
        GetFullDayStartTime()
        Assert.Equal({CObj("00:00"), "23:59"}, times())
    End Sub

    <Fact>
    Public Sub FieldValueListReadsTheLookup()
        Dim key As String = Unique("Field")
        TestDb.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (N'FieldDataValueList', @p0, N'Red|Green|Blue')", key)
        ' The Description of the FieldDataValueList row for this key comes back unchanged, with
        ' its "|" separators.
        Assert.Equal("Red|Green|Blue", GetFieldValueList(ConnStr, key))
    End Sub
End Class
