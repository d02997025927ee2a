Imports Xunit
Imports Achievements

''' <summary>
''' Tests the record editing cycle. CheckoutNewCR, CheckoutCR or CheckoutCopyCR creates a temporary
''' copy in tblCtcTempContact, the Temp* functions edit that copy, and CheckinCR writes it to
''' tblCtcContact and removes the copy. Each test starts signed in as Alice, with a template whose
''' security target is Alice plus a c{creator} entry. Tests switch to Bob or another user to show
''' refusals, which return 0 or False and add text to the ByRef msg. Child records are linked by
''' passing the parent's temp ID to TempUpdCR, and they follow the parent through cancel, discard
''' and check-in.
''' </summary>
Public Class CtcRecordTests
    Implements IDisposable
    ''' <summary>
    ''' The email addresses matter: RemindersAreSavedWithTheParent expects them as ContactedVia on
    ''' an "everyone" email reminder.
    ''' </summary>
    Private ReadOnly alice As User = NewUser("Alice", "alice@x.org")
    Private ReadOnly bob As User = NewUser("Bob", "bob@x.org")
    Private ReadOnly template As String

    Public Sub New()
        ' The {creator} placeholder is replaced by the user who checks out a new record, as
        ' NewRecordFromTemplateTakesTheCreator asserts.
        template = NewTemplate(alice.UserName & ";c{creator}")
        SignInAs(alice)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Web.HttpContext.Current = Nothing
    End Sub

    ''' <summary>
    ''' The tests use this count to show whether a temporary copy was removed (0) or kept (1).
    ''' </summary>
    Private Shared Function TempCount(tcid As Integer) As Integer
        Return TestDb.Exec("SELECT COUNT(*) FROM tblCtcTempContact WHERE TempCID = @p0", tcid)
    End Function

    <Fact>
    Public Sub NewRecordFromTemplateTakesTheCreator()
        Dim other As Integer = NewRole("Guest")
        ' The template is itself a row in tblCtcTempContact. Giving it an attendee lets the test
        ' show that checkout copies attendees.
        Dim tmplID As Integer = TestDb.Exec("SELECT TempCID FROM tblCtcTempContact WHERE TemplateName = @p0", template)
        TestDb.Exec("INSERT INTO tblCtcTempContactInfo (TempCID, RoleID) VALUES (@p0, @p1)", tmplID, other)
        Dim tcid As Integer = CheckoutNewCR(template)
        Assert.True(tcid > 0 AndAlso tcid <> tmplID)
        Dim dt As DataTable = Nothing
        GetTempSecurity(tcid, dt)
        ' Distinct is needed because several permission rows carry the same Target. c{creator} has
        ' become c{ followed by Alice's name and }.
        Assert.Equal({alice.UserName & ";c{" & alice.UserName & "}"}, Rows(dt, "Target").Distinct)
        dt = Nothing : TempGetCRCtcInfo(tcid, dt)
        Assert.Equal({CObj(other)}, Rows(dt, "RoleID"))
        Dim msg As String = ""
        ' An unknown template name returns 0, and the message mentions permissions.
        Assert.Equal(0, CheckoutNewCR("no such template", , msg))
        Assert.Contains("permissions", msg)
    End Sub

    <Fact>
    Public Sub EditingTheCopyChangesOnlyTheFieldsGiven()
        Dim tcid As Integer = CheckoutNewCR(template)
        ' The final -1 is passed the same way in every call here; the message argument follows it
        ' when given.
        Assert.True(TempUpdEventR(tcid, "Meeting", "Agenda", #1/5/2026 10:00:00 AM#, #1/5/2026 11:00:00 AM#, "Work", "P1", "J1", -1))
        ' Nothing and IgnoreDate leave a field; the empty Date clears one.
        Assert.True(TempUpdEventR(tcid, Nothing, "New agenda", IgnoreDate, Nothing, Nothing, Nothing, Nothing, -1))
        ' Only the status (D) and ActualStartDate change. Each IgnoreDate and Nothing leaves its
        ' field as it was.
        Assert.True(TempUpdTaskR(tcid, Nothing, Nothing, IgnoreDate, IgnoreDate, Nothing, Nothing, Nothing, "D", #1/6/2026#, IgnoreDate, -1))
        Dim dt As DataTable = Nothing
        Assert.Equal(1, TempGetCR(tcid, dt))
        Dim r As DataRow = dt.Rows(0)
        Assert.Equal({"Meeting", "New agenda", "Work", "P1", "D"}, {r("Subject"), r("Message"), r("Category"), r("ProjectID"), r("OStatus")})
        Assert.Equal(#1/5/2026 10:00:00 AM#, r("TargetDate"))
        ' EndDate is NULL because the second update passed Nothing for it, while TargetDate kept
        ' its value through IgnoreDate.
        Assert.True(IsDBNull(r("EndDate")))
        Assert.Equal(#1/6/2026#, r("ActualStartDate"))
        Dim child As Integer = CheckoutNewCR(template)
        ' The second argument links the child to tcid, which is how TempGetCRsForParentCR finds
        ' it.
        TempUpdCR(child, tcid, "Email", "Child", Nothing, Nothing, Nothing, Nothing, Nothing, -1, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, IgnoreDate, IgnoreDate, IgnoreDate, IgnoreDate, Nothing)
        dt = Nothing
        Assert.Equal(1, TempGetCRsForParentCR(tcid, dt))
        Assert.Equal("Child", dt.Rows(0)("Subject"))
        SignInAs(bob)
        Dim msg As String = ""
        ' Bob is not in the template's target, so the update is refused and the stored subject is
        ' still Meeting.
        Assert.False(TempUpdEventR(tcid, "Hijacked", Nothing, IgnoreDate, IgnoreDate, Nothing, Nothing, Nothing, -1, msg))
        Assert.Contains("permissions", msg)
        Assert.Equal("Meeting", TestDb.Exec("SELECT Subject FROM tblCtcTempContact WHERE TempCID = @p0", tcid))
    End Sub

    <Fact>
    Public Sub AttendeesAreKeptOnTheCopy()
        Dim tcid As Integer = CheckoutNewCR(template)
        ' The new role belongs to Bob's person, so later checks can tell a role from the person
        ' behind it.
        Dim secondRole As Integer = TestDb.Exec("INSERT INTO tblCtcRoles (PersonID, RoleName) SELECT PersonID, N'Second' FROM tblCtcRoles WHERE RoleID = @p0; SELECT SCOPE_IDENTITY()", bob.RoleID)
        Dim ciAlice As Integer = AddAttendee(tcid, alice.RoleID)
        Dim roles As New DataTable : roles.Columns.Add("RoleID", GetType(Integer)) : roles.Rows.Add(bob.RoleID)
        AddAttendees(tcid, roles)
        ' Carol's row is then switched to secondRole, so Carol does not end up among the
        ' attendees.
        Dim ciOther As Integer = TempAddCtcInfoCR(tcid, NewRole("Carol"), Nothing, "phone", "note", "F")
        Assert.True(TempUpdCtcInfoCR(ciOther, secondRole, Nothing, Nothing, "changed", Nothing))
        Assert.True(TempDelCtcInfoCR(ciAlice))
        Dim dt As DataTable = Nothing
        ' Alice was deleted, so the two remaining rows are Bob's role and secondRole.
        Assert.Equal(2, TempGetCRCtcInfo(tcid, dt))
        Assert.Equal({CObj(bob.RoleID), CObj(secondRole)}, Rows(dt, "RoleID").OrderBy(Function(x) x))
        ' The reminder checks match the attendee rows: Bob's role and login are reminded, and
        ' Alice's, whose row was deleted, are not.
        Assert.True(TempIsRoleReminded(tcid, bob.RoleID))
        Assert.False(TempIsRoleReminded(tcid, alice.RoleID))
        Assert.True(TempIsLoginIDReminded(tcid, bob.LoginID))
        Assert.False(TempIsLoginIDReminded(tcid, alice.LoginID))
    End Sub

    <Fact>
    Public Sub SecurityRowsNeedTheSecurityRight()
        Dim tcid As Integer = CheckoutNewCR(template)
        ' The Permission = 4 rows copied from the template are removed, so the three rows checked
        ' below are exactly the ones set here.
        TestDb.Exec("DELETE FROM tblCtcTempContactSecurity WHERE TempCID = @p0 AND Permission = 4", tcid)
        Assert.True(TempSecurityUpdate(tcid, Permission.Edit, alice.UserName & ";" & bob.UserName))
        Assert.True(TempSecurityUpdate(tcid, Permission.View, bob.UserName))
        Dim dt As DataTable = Nothing
        ' The third argument adds the Description column. Rows come in the order Change security,
        ' Edit, View, and the View row targets Bob alone.
        Assert.Equal(3, GetTempSecurity(tcid, dt, True))
        Assert.Equal({"Change security", "Edit", "View"}, Rows(dt, "Description"))
        Assert.Equal(bob.UserName, dt.Rows(2)("Target"))
        SignInAs(bob)
        Dim msg As String = ""
        ' Bob has only Edit and View here, so changing security is refused.
        Assert.False(TempSecurityUpdate(tcid, Permission.View, bob.UserName & ";x", msg))
        Assert.Contains("security privileges", msg)
        SignInAs(alice)
        Dim cid As Integer = CheckinCR(tcid)
        dt = Nothing
        Assert.Equal(3, GetSecurity(cid, dt))
        ' Check-in carries all three permission rows to the saved record.
        Assert.Equal({CObj(1), CObj(2), CObj(4)}, Rows(dt, "Permission"))
    End Sub

    <Fact>
    Public Sub CheckinWritesTheRecordAndRemovesTheCopy()
        Dim cid As Integer = NewSavedRecord(template, "Review", #2/1/2026 9:00:00 AM#, bob.RoleID)
        Assert.True(cid > 0)
        Dim dt As DataTable = Nothing
        Assert.Equal(1, GetCRCtcInfo(cid, dt))
        ' RecCount is 1 after the first check-in and 2 after the second check-in below.
        Assert.Equal(1, TestDb.Exec("SELECT RecCount FROM tblCtcContact WHERE ContactID = @p0", cid))
        ' Checked out again, edited, with a child: checks in over the same record.
        Dim tcid As Integer = CheckoutCR(cid)
        TempUpdEventR(tcid, "Review 2", Nothing, IgnoreDate, IgnoreDate, Nothing, Nothing, Nothing, -1)
        AddAttendee(tcid, alice.RoleID)
        Dim child As Integer = CheckoutNewCR(template)
        TempUpdCR(child, tcid, Nothing, "Child", Nothing, Nothing, Nothing, Nothing, Nothing, -1, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, IgnoreDate, IgnoreDate, IgnoreDate, IgnoreDate, Nothing)
        ' A record checked out from a saved record checks in over the same ContactID.
        Assert.Equal(cid, CheckinCR(tcid))
        Assert.Equal("Review 2", TestDb.Exec("SELECT Subject FROM tblCtcContact WHERE ContactID = @p0", cid))
        Assert.Equal(2, TestDb.Exec("SELECT RecCount FROM tblCtcContact WHERE ContactID = @p0", cid))
        dt = Nothing
        Assert.Equal(2, GetCRCtcInfo(cid, dt))
        ' Bob's row from the first save plus Alice's added row make two participants. Passing 0 or
        ' Bob's role both give 2 here.
        Assert.Equal(2, CountContactIDParticipants(cid, 0))
        Assert.Equal(2, CountContactIDParticipants(cid, bob.RoleID))
        dt = Nothing
        Assert.Equal(1, GetCRsForParentCR(cid, dt))
        ' Check-in removes both the parent's copy and the child's copy.
        Assert.Equal(0, TempCount(tcid) + TempCount(child))
        ' Without rights nothing is written and the copy stays.
        Dim other As Integer = CheckoutNewCR(template)
        SignInAs(bob)
        Dim msg As String = ""
        ' Bob cannot check in a copy made from Alice's template, so 0 is returned and the copy
        ' stays.
        Assert.Equal(0, CheckinCR(other, msg))
        Assert.Contains("permissions", msg)
        Assert.Equal(1, TempCount(other))
    End Sub

    <Fact>
    Public Sub PastEmailIsLeftAsItWasAtCheckin()
        ' The target is yesterday, so this is an Email record in the past.
        Dim cid As Integer = NewSavedRecord(NewTemplate(alice.UserName, "Email"), "Sent", Now.AddDays(-1), bob.RoleID)
        Dim tcid As Integer = CheckoutCR(cid)
        TempUpdEventR(tcid, "Changed", Nothing, IgnoreDate, IgnoreDate, Nothing, Nothing, Nothing, -1)
        ' Check-in returns 0 and the saved subject stays "Sent", yet the copy is still removed.
        Assert.Equal(0, CheckinCR(tcid))
        Assert.Equal("Sent", TestDb.Exec("SELECT Subject FROM tblCtcContact WHERE ContactID = @p0", cid))
        Assert.Equal(0, TempCount(tcid))
    End Sub

    <Fact>
    Public Sub CheckoutLocksTheRecordUntilTheLockLapses()
        Dim cid As Integer = NewSavedRecord(NewTemplate(alice.UserName & ";" & bob.UserName), "Locked", #3/1/2026#)
        Dim tcid As Integer = CheckoutCR(cid)
        Assert.True(tcid > 0)
        ' Checking out again as the same user returns the existing copy, not a new one.
        Assert.Equal(tcid, CheckoutCR(cid))
        SignInAs(bob)
        Dim msg As String = ""
        Assert.Equal(0, CheckoutCR(cid, , msg))
        ' The message names the lock holder by display name.
        Assert.Equal("The requested record has been locked by Alice", msg)
        ' The lock length is shared, so the Finally block restores it for later tests.
        Dim saved As Integer = RecordLockDurationMSecs
        Try
            RecordLockDurationMSecs = 1
            ' Alice's renewed lock lasts 1 ms, so after the 50 ms sleep Bob can take the record.
            ' His checkout makes a new copy and removes Alice's copy.
            SignInAs(alice) : CheckoutCR(cid)
            Threading.Thread.Sleep(50)
            SignInAs(bob)
            Dim fresh As Integer = CheckoutCR(cid)
            Assert.True(fresh > 0 AndAlso fresh <> tcid)
            Assert.Equal(0, TempCount(tcid))
        Finally
            RecordLockDurationMSecs = saved
        End Try
        ' A copy is unlinked and checks in as a new record.
        Dim copy As Integer = CheckoutCopyCR(cid)
        Dim newID As Integer = CheckinCR(copy)
        Assert.True(newID > 0 AndAlso newID <> cid)
        Assert.Equal("Locked", TestDb.Exec("SELECT Subject FROM tblCtcContact WHERE ContactID = @p0", newID))
    End Sub

    <Fact>
    Public Sub CancelAndDiscardReachTheChildren()
        Dim tcid As Integer = CheckoutNewCR(template), child As Integer = CheckoutNewCR(template)
        TempUpdCR(child, tcid, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, IgnoreDate, IgnoreDate, IgnoreDate, IgnoreDate, Nothing)
        Assert.True(TempCancelCR(tcid))
        ' Cancelling the parent also sets OStatus to X on the child.
        Assert.Equal(2, TestDb.Exec("SELECT COUNT(*) FROM tblCtcTempContact WHERE TempCID IN (@p0, @p1) AND OStatus = N'X'", tcid, child))
        Assert.True(TempDelCR(tcid))
        ' Discarding the parent removes both temporary rows.
        Assert.Equal(0, TempCount(tcid) + TempCount(child))
    End Sub

    <Fact>
    Public Sub CancelledEmailIsCheckedInWithoutAttendees()
        Dim tcid As Integer = CheckoutNewCR(NewTemplate(alice.UserName, "Email"))
        AddAttendee(tcid, bob.RoleID)
        TempCancelCR(tcid)
        ' A cancelled Email still checks in, but its attendee rows are not saved.
        Dim cid As Integer = CheckinCR(tcid)
        Assert.True(cid > 0)
        Assert.Equal(0, TestDb.Exec("SELECT COUNT(*) FROM tblCtcContactInfo WHERE ContactID = @p0", cid))
    End Sub

    <Fact>
    Public Sub RemindersAreSavedWithTheParent()
        ' The reminders take their FromAddress from this MailConfig row, so the test makes sure
        ' one exists.
        If TestDb.Exec("SELECT COUNT(*) FROM tblCtcLookup WHERE LookupCat = N'MailConfig'") = 0 Then
            TestDb.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (N'MailConfig', N'FromAddress', N'reminders@x.org')")
        End If
        ' The administrator, signed in with a person and role, uses the shipped DefaultEvent template.
        Dim admin As User = NewUser("Administrator", "admin@x.org", "admin")
        SignInAs(admin)
        Dim tcid As Integer = CheckoutNewCR("DefaultEvent")
        TempUpdEventR(tcid, "Party", Nothing, #4/1/2026 10:00:00 AM#, IgnoreDate, Nothing, Nothing, Nothing, -1)
        AddAttendee(tcid, alice.RoleID) : AddAttendee(tcid, bob.RoleID)
        ' A reminder's target is the parent's target minus the minutes after "|". With a 10:00
        ' target, "everyone|30" gives 9:30 and "myself|15" gives 9:45.
        Dim r1 As Integer = NewReminder(tcid, "Email", "everyone|30", IgnoreDate, "Soon")
        Dim r2 As Integer = NewReminder(tcid, "SMS", "myself|15", IgnoreDate, "Soon")
        Assert.True(r1 > 0 AndAlso r2 > 0)
        ' An unknown template: the refused update's message is kept too.
        Dim msg As String = ""
        ' An unknown template name gives 0, and the message from the refused update is added to
        ' msg.
        Assert.Equal(0, NewReminder(tcid, "Email", "everyone|30", IgnoreDate, "Soon", "no such template", msg))
        Assert.Contains("edit this record", msg)
        Dim cid As Integer = CheckinCR(tcid)
        Dim dt As DataTable = Nothing
        ' The two reminders are saved as child records of the parent.
        Assert.Equal(2, GetCRsForParentCR(cid, dt))
        Dim email As DataRow = dt.Select("Medium = 'Email'")(0), sms As DataRow = dt.Select("Medium = 'SMS'")(0)
        Assert.Equal(#4/1/2026 9:30:00 AM#, email("TargetDate"))
        Assert.Equal(#4/1/2026 9:45:00 AM#, sms("TargetDate"))
        Assert.StartsWith("reminders@x.org|", CStr(email("FromAddress")))
        Dim via As Func(Of Object, List(Of Object)) = Function(id) Rows(TestDb.Table("SELECT ContactedVia FROM tblCtcContactInfo WHERE ContactID = @p0 ORDER BY ContactedVia", id), "ContactedVia")
        ' "everyone" sends the email to each attendee's address. "myself" sends the SMS to one
        ' ContactedVia value, formed as "9" followed by the admin's role ID.
        Assert.Equal({CObj("alice@x.org"), CObj("bob@x.org")}, via(email("ContactID")))
        Assert.Equal({CObj("9" & admin.RoleID)}, via(sms("ContactID")))
        Assert.Equal(2, TestDb.Exec("SELECT RecCount FROM tblCtcContact WHERE ContactID = @p0", email("ContactID")))
    End Sub

    <Fact>
    Public Sub RightsComeFromSecurityRowsOrAttendance()
        Dim cid As Integer = NewSavedRecord(template, "Rights", #5/1/2026#)
        Assert.True(CheckPermission(cid, Permission.Edit))
        SignInAs(bob)
        Assert.False(CheckPermission(cid, Permission.View))
        Assert.False(IsParticipant(cid, bob.RoleID))
        Dim tcid As Integer = CheckoutNewCR(template)
        ' Bob is not in the template's target, so he cannot create a record from it.
        Assert.Equal(0, tcid)
        ' Bob attends under another role of his person: that grants every right.
        Dim secondRole As Integer = TestDb.Exec("INSERT INTO tblCtcRoles (PersonID, RoleName) SELECT PersonID, N'Second' FROM tblCtcRoles WHERE RoleID = @p0; SELECT SCOPE_IDENTITY()", bob.RoleID)
        TestDb.Exec("INSERT INTO tblCtcContactInfo (ContactID, RoleID) VALUES (@p0, @p1)", cid, secondRole)
        ' Attendance by another role of Bob's person counts as participation, and it grants even
        ' the Security right.
        Assert.True(IsParticipant(cid, bob.RoleID))
        Assert.True(CheckPermission(cid, Permission.Security))
        SignInAs(alice)
        tcid = CheckoutNewCR(template)
        Assert.False(IsTempParticipant(tcid, bob.RoleID))
        AddAttendee(tcid, secondRole)
        SignInAs(bob)
        ' The temporary record follows the same rule, with the attendee added to the copy.
        Assert.True(IsTempParticipant(tcid, bob.RoleID))
        Assert.True(CheckTempPermission(tcid, Permission.Edit))
    End Sub

    <Fact>
    Public Sub SavedRecordIsReadOnlyWithViewRights()
        Dim cid As Integer = NewSavedRecord(template, "Read me", #6/1/2026#, bob.RoleID)
        Dim tcid As Integer = CheckoutCR(cid), child As Integer = CheckoutNewCR(template)
        TempUpdCR(child, tcid, Nothing, "Kid", Nothing, Nothing, Nothing, Nothing, Nothing, -1, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, IgnoreDate, IgnoreDate, IgnoreDate, IgnoreDate, Nothing)
        CheckinCR(tcid)
        ' GetCRStatus reports the saved status, P here.
        Assert.Equal("P", GetCRStatus(cid))
        Dim dt As DataTable = Nothing
        Assert.Equal(1, GetCR(cid, dt))
        Assert.Equal("Read me", dt.Rows(0)("Subject"))
        dt = Nothing : Assert.Equal(1, GetCRsForParentCR(cid, dt))
        dt = Nothing : Assert.Equal(1, GetCRCtcInfo(cid, dt))
        Assert.Equal("Bob", dt.Rows(0)("DisplayName"))
        SignInAs(NewUser("Eve"))
        Dim msg As String = ""
        dt = Nothing
        ' Eve has no rights, so the status is empty, GetCR returns 0, and the message explains
        ' why.
        Assert.Equal("", GetCRStatus(cid, msg))
        Assert.Equal(0, GetCR(cid, dt, msg))
        Assert.Contains("You do not have the correct permissions to view this record", msg)
    End Sub
End Class
