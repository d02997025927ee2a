' Builds and runs SQL over the contact tables for calendar events, tasks and other media, and
' manages editing those records through a checked-out copy. The listing functions pass their work
' to GenCRListSQL3, GenSQLPartsForCRList or GenCRPrivateListSQL. Each of these combines a date
' predicate from _GenDateFilter with a FROM and WHERE chosen by SecurityModel and the session's
' RecipientString condition. Editing follows a fixed order: a checkout copies a record and its
' children into the temp tables, the Temp* functions edit that copy, and a checkin writes it back
' and deletes it. A server cache entry per ContactID marks a record as being edited for
' RecordLockDurationMSecs. The status keys and the lock length are read from the lookup table when
' the module is first used.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure.Main
Imports iContact.iContact

Public Module CtcComms
    ''' <summary>
    ''' Selects the date predicate that _GenDateFilter builds. The plain variants test TargetDate
    ''' and EndDate. The _Smart variants prefer ActualStartDate and ActualEndDate through ISNULL.
    ''' The CustomTask variants also fall back to CreatedDate. CustomTaskUpcoming adds no date
    ''' condition at all.
    ''' </summary>
    Public Enum DateFilterType
        TargetDateOnly = 1
        TargetNEndDate = 2
        TgtNEndDtNULLForever = 3
        TgtNEndDtNULLStart = 4
        TgtDateOnly_Smart = 5
        TgtNEndDt_Smart = 6
        TgtNEndDtNULLForever_Smart = 7
        TgtNEndDtNULLStart_Smart = 8
        CustomTask = 9
        CustomTaskOverdue = 10
        CustomTaskUpcoming = 11
    End Enum
    ''' <summary>
    ''' Used by _CopyTempCR. All copies a temp record as it is. NewFromTemplate clears TargetDate,
    ''' EndDate and InfoID, stamps CreatedDate with the current time and rewrites creator tags in
    ''' security targets. Only the top record of a template copy uses NewFromTemplate; its children
    ''' are copied with All.
    ''' </summary>
    Public Enum CopyCRMode
        All = 0
        NewFromTemplate = 1
    End Enum
    ''' <summary>
    ''' Decides how the list builders restrict rows. TargetOnly requires a View row in
    ''' tblCtcContactSecurity that matches the session's recipients. ParticipantNTarget also admits
    ''' records that the current user's person attends, and it skips the security tables entirely
    ''' when the current role lists itself.
    ''' </summary>
    Public Enum SecurityModel
        TargetOnly = 1
        ParticipantNTarget = 2
        'This is really a 'where target = @fld or @fld in (select roleid from tblRoles r inner join tblRoleToPerson rp on r.personid = rp.personid where loginid = @LoginID) security model - loosen if necessary
        'Introduced 27 July 2016
    End Enum

#Region "Vars/Consts"
    ''' <summary>
    ''' HTML form of the private-event marker, wrapped in a span with the privateEvent CSS class so
    ''' pages can style it.
    ''' </summary>
    Public Const PrivateEventHTMLText As String = " <SPAN class='privateEvent'>Private</SPAN>"
    ''' <summary>
    ''' Replaces the real Subject of every row in the private half built by GenCRPrivateListSQL, so
    ''' events the viewer may not read still show as busy time without their text.
    ''' </summary>
    Public Const PrivateEventText As String = "Private "

    ''' <summary>
    ''' Both status keys are looked up by description in the Status category of tblCtcLookup when
    ''' the module is first touched. Checkin compares OStatus with them, and TempCancelCR writes the
    ''' cancelled key.
    ''' </summary>
    Public EventCancelledKey As String = GetStatusKey("Cancelled")
    Public EventPendingKey As String = GetStatusKey("Pending")
    ''' <summary>
    ''' Lock length used by FlagAsAccessed, read once at module start. A missing or zero lookup
    ''' value gives 300000 ms, which is 5 * 60 * 1000.
    ''' </summary>
    Public RecordLockDurationMSecs As Integer = GetRecordLockDurationInMSecs()
    ''' <summary>
    ''' Time-only literal used as a "do not change" sentinel. TempUpdCR skips any date parameter
    ''' equal to IgnoreDateVal, which defaults to this value, so callers pass it for dates they want
    ''' left alone.
    ''' </summary>
    Public Const IgnoreDate As Date = #12:00:00 PM#
    Public StartHour As Short = 8

    ''' <summary>
    ''' InitApp fills both values from the CalendarConfig lookup rows; until then FullDayEndTime
    ''' holds 23:59.
    ''' </summary>
    Friend FullDayStartTime As Date
    Friend FullDayEndTime As Date = #11:59:00 PM#

#End Region

#Region "For Calendar"
    ''' <summary>
    ''' Calendar wrapper over GetCRList2. It fixes Medium to Calendar, adds no project, job or misc
    ''' filter, and uses ParticipantNTarget with TgtNEndDtNULLStart. An event is listed if it starts
    ''' before ToDate and its EndDate (or its TargetDate when EndDate is NULL) is on or after
    ''' FromDate.
    ''' </summary>
    Public Function GetEventList2(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ForRoleID As Integer, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, ByRef DT As Data.DataTable, _
                                  Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                  Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                  Optional ByRef ErrMsg As String = "") As Integer
        Return GetCRList2(FromDate, ToDate, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, DtFilter:=DateFilterType.TgtNEndDtNULLStart, SelectFields:=SelectFields, SecModel:=SecurityModel.ParticipantNTarget, _
                          OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Same as GetEventList2 but also passes ModifiedSince, which adds ModifiedDate &gt;=
    ''' ModifiedSince. GenCRListSQL3 accepts a call where ModifiedSince is the only date set.
    ''' </summary>
    Public Function GetEventList3(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ModifiedSince As Date, ByVal ForRoleID As Integer, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, ByRef DT As Data.DataTable, _
                        Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                        Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                        Optional ByRef ErrMsg As String = "") As Integer
        Return GetCRList3(FromDate, ToDate, ModifiedSince, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, DtFilter:=DateFilterType.TgtNEndDtNULLStart, SelectFields:=SelectFields, SecModel:=SecurityModel.ParticipantNTarget, _
                          OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Returns the masked counterpart of GetEventList2: events of ForRoleID's person that the
    ''' current user neither attends nor may view, each with Subject replaced by PrivateEventText.
    ''' Unlike GetEventList2, both dates are required.
    ''' </summary>
    Public Function GetEventPrivateList(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ForRoleID As Integer, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByRef DT As Data.DataTable, _
                                  Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                  Optional ByRef ErrMsg As String = "") As Integer
        Return GetCRPrivateList(FromDate, ToDate, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, DT, DtFilter:=DateFilterType.TgtNEndDtNULLStart, SecModel:=SecurityModel.ParticipantNTarget, _
                                OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Returns the select list, FROM, WHERE and ORDER BY parts of the calendar list separately and
    ''' without keywords, for callers that assemble the statement themselves. Unlike GetEventList2,
    ''' the date filter can be chosen.
    ''' </summary>
    Friend Function GenSQLPartsForEventList(ByRef sqlFields As String, ByRef sqlFrom As String, ByRef sqlWhere As String, ByRef sqlOrderBy As String, ByVal FromDate As Date, ByVal ToDate As Date, _
                                  ByVal ForRoleID As Integer, ByVal OStatus As String, ByVal ExcludeOStatus As String, _
                                  Optional ByVal DateFilter As DateFilterType = DateFilterType.TgtNEndDtNULLStart, _
                                  Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                  Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                  Optional ByRef ErrMsg As String = "") As Boolean
        Return GenSQLPartsForCRList(sqlFields, sqlFrom, sqlWhere, sqlOrderBy, FromDate, ToDate, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, SecModel:=SecurityModel.ParticipantNTarget, DtFilter:=DateFilter, _
                                               SelectFields:=SelectFields, OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
    End Function
#End Region

#Region "For Task"
    ''' <summary>
    ''' Task wrapper over GetCRList2 with Medium Task and the CustomTask filter. A task's start
    ''' falls back from ActualStartDate to TargetDate to CreatedDate, and its end may be unset. The
    ''' default order sorts by EndDate first, and SQL Server puts NULL EndDates first when sorting
    ''' ascending.
    ''' </summary>
    Public Function GetTaskList2(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ForRoleID As Integer, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, ByRef DT As Data.DataTable, _
                          Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                          Optional ByVal OrderBy As String = "tblCtcContact.EndDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                          Optional ByRef ErrMsg As String = "")
        Return GetCRList2(FromDate, ToDate, "Task", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, DtFilter:=DateFilterType.CustomTask, SelectFields:=SelectFields, SecModel:=SecurityModel.ParticipantNTarget, _
                          OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' ModifiedSince variant of GetTaskList2. Passing Nothing for ModifiedSince makes the same call
    ''' to GenCRListSQL3 that GetTaskList2 makes through GetCRList2.
    ''' </summary>
    Public Function GetTaskList3(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ModifiedSince As Date, ByVal ForRoleID As Integer, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, ByRef DT As Data.DataTable, _
                          Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                          Optional ByVal OrderBy As String = "tblCtcContact.EndDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                          Optional ByRef ErrMsg As String = "")
        Return GetCRList3(FromDate, ToDate, ModifiedSince, "Task", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, DtFilter:=DateFilterType.CustomTask, SelectFields:=SelectFields, SecModel:=SecurityModel.ParticipantNTarget, _
                          OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Parts variant for task lists. It works like GenSQLPartsForEventList, but with Medium Task
    ''' and CustomTask as the default filter. Its default OrderBy leaves out the EndDate sort that
    ''' GetTaskList2 uses.
    ''' </summary>
    Friend Function GenSQLPartsForTaskList(ByRef sqlFields As String, ByRef sqlFrom As String, ByRef sqlWhere As String, ByRef sqlOrderBy As String, ByVal FromDate As Date, ByVal ToDate As Date, _
                                  ByVal ForRoleID As Integer, ByVal OStatus As String, ByVal ExcludeOStatus As String, _
                                  Optional ByVal DateFilter As DateFilterType = DateFilterType.CustomTask, _
                                  Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                  Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                  Optional ByRef ErrMsg As String = "") As Boolean
        Return GenSQLPartsForCRList(sqlFields, sqlFrom, sqlWhere, sqlOrderBy, FromDate, ToDate, "Task", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, SecModel:=SecurityModel.ParticipantNTarget, DtFilter:=DateFilter, _
                                               SelectFields:=SelectFields, OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
    End Function

#End Region

#Region "For Generic CR listing"
    ''' <summary>
    ''' Builds the list statement with GenCRListSQL3, passing Nothing for ModifiedSince so only the
    ''' FromDate/ToDate range applies, and fills DT through ExecSQLDR. An empty ProjectID, Job,
    ''' Misc, OStatus, ExcludeOStatus or Category adds no condition. When validation fails the
    ''' statement is empty and the reason is appended to ErrMsg.
    ''' </summary>
    Public Function GetCRList2(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Medium As String, ByVal ForRoleID As Integer, ByVal ProjectID As String, ByVal Job As String, ByVal Misc As String, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, ByRef DT As Data.DataTable, _
                                    Optional ByVal SecModel As SecurityModel = SecurityModel.ParticipantNTarget, Optional ByVal DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                                    Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                    Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                    Optional ByRef ErrMsg As String = "") As Integer
        Dim sqlCmd As String = GenCRListSQL3(FromDate, ToDate, Nothing, Medium, ForRoleID, ProjectID, Job, Misc, OStatus, ExcludeOStatus, Category, _
                                              SecModel:=SecModel, DtFilter:=DtFilter, _
                                              SelectFields:=SelectFields, OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
        Return ExecSQLDR(sqlCmd, DT)
    End Function

    ''' <summary>
    ''' General form with ModifiedSince; the Get*List3 wrappers use it to fetch only rows changed
    ''' since a given time.
    ''' </summary>
    Public Function GetCRList3(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ModifiedSince As Date, ByVal Medium As String, ByVal ForRoleID As Integer, ByVal ProjectID As String, ByVal Job As String, ByVal Misc As String, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, ByRef DT As Data.DataTable, _
                        Optional ByVal SecModel As SecurityModel = SecurityModel.ParticipantNTarget, Optional ByVal DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                        Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                        Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                        Optional ByRef ErrMsg As String = "") As Integer
        Dim sqlCmd As String = GenCRListSQL3(FromDate, ToDate, ModifiedSince, Medium, ForRoleID, ProjectID, Job, Misc, OStatus, ExcludeOStatus, Category, _
                                              SecModel:=SecModel, DtFilter:=DtFilter, _
                                              SelectFields:=SelectFields, OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
        Return ExecSQLDR(sqlCmd, DT)
    End Function


    ''' <summary>
    ''' Assembles one SELECT TOP statement for contact records. WHERE starts with the date filter
    ''' and the optional ModifiedSince test, and every later condition is appended with a leading
    ''' AND. The security model supplies FROM and its own conditions. Medium, category, the status
    ''' lists and the project, job and misc equality tests follow. The statement is logged at debug
    ''' level before it is returned.
    ''' </summary>
    Friend Function GenCRListSQL3(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ModifiedSince As Date, ByVal Medium As String, ByVal ForRoleID As Integer, ByVal ProjectID As String, ByVal Job As String, ByVal Misc As String, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, _
                                    Optional ByVal SecModel As SecurityModel = SecurityModel.ParticipantNTarget, Optional ByVal DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                                    Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                    Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                    Optional ByRef ErrMsg As String = "") As String
        Dim sqlCmd As String = "", sqlWhere As String = "", sqlFrom As String = "", s() As String, i As Integer

        ' Medium is mandatory, and at least one of the three dates must be set. Otherwise ErrMsg
        ' gets the reason and the empty string is returned, so callers must check ErrMsg.
        If Len(Medium) = 0 Then
            ErrMsg &= "Medium field is required."
            Return ""
        ElseIf CheckNothing(FromDate, DBType.DBDateTime) And CheckNothing(ToDate, DBType.DBDateTime) And CheckNothing(ModifiedSince, DBType.DBDateTime) Then
            ErrMsg &= "Either FromDate, ToDate, or ModifiedSince date fields are required."
            Return ""
        End If

        'Datefilter
        sqlWhere = _GenDateFilter(FromDate, ToDate, DtFilter)

        ' ModifiedSince is joined to the date filter with AND only when the filter produced text.
        ' Example: with no FromDate or ToDate and a ModifiedSince value, the WHERE is just
        ' tblCtcContact.ModifiedDate>= that value.
        If Not CheckNothing(ModifiedSince, DBType.DBDateTime) Then sqlWhere = IIf(Len(sqlWhere) > 0, sqlWhere & " AND ", "") & "tblCtcContact.ModifiedDate>=" & SQLQuotes(ModifiedSince, DBType.DBDateTime)

        'Security model - FROM and WHERE clause details
        Dim curRoleID As Integer
        Select Case SecModel
            Case SecurityModel.TargetOnly
                If ForRoleID > 0 Then
                    ' The INNER JOIN to SecChk keeps only records with a View security row that
                    ' matches the session's RecipientString condition. The AnyRole1 join through
                    ' PersonID lets ForRoleID match attendee rows filed under any role of the same
                    ' person, so a record appears once per such attendee row.
                    sqlFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" &
                                " INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
                    sqlWhere &= " AND AnyRole1.RoleID=" & ForRoleID
                Else
                    ' Without a role filter, TargetOnly lists every record the session's
                    ' recipients may view. Nothing is added to WHERE because the INNER JOIN
                    ' already does the filtering.
                    sqlFrom = "FROM tblCtcContact INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
                End If

            Case SecurityModel.ParticipantNTarget
                ' curRoleID is needed only by ParticipantNTarget, to compare with ForRoleID and to
                ' find the records that the viewer's own person attends.
                curRoleID = GetCurrentRoleID()
                If ForRoleID > 0 Then
                    ' When the viewer lists their own role, the security tables are skipped: every
                    ' record the current person attends is returned.
                    If curRoleID = ForRoleID Then
                        sqlFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID"
                        sqlWhere &= " AND AnyRole1.RoleID=" & ForRoleID
                    Else
                        ' For another role, both checks are LEFT JOINs, so a row survives if the
                        ' viewer's person attends the record (RoleChk) or a View row matches the
                        ' session (SecChk); ForRoleID's person must also attend it. Example: the
                        ' viewer attends record A, holds View on B and has neither on C, and
                        ' ForRoleID attends all three. Only A and B are listed.
                        sqlFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID LEFT OUTER JOIN " &
                                    "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " &
                                    "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE AnyRole.RoleID=" & curRoleID & ") RoleChk " &
                                    "ON tblCtcContact.ContactID = RoleChk.ContactID"
                        sqlWhere &= " AND (RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL) AND AnyRole1.RoleID=" & ForRoleID
                    End If
                Else
                    ' Without a role filter, this lists every record the viewer's person attends
                    ' or may view. Because FROM starts at tblCtcContact, a record with no attendee
                    ' rows can still qualify through SecChk.
                    sqlFrom = "FROM tblCtcContact LEFT OUTER JOIN " &
                                "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " &
                                "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " &
                                "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID " &
                                "WHERE AnyRole.RoleID=" & curRoleID & ") RoleChk ON tblCtcContact.ContactID = RoleChk.ContactID"
                    sqlWhere &= " AND (RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL)"
                End If

        End Select

        sqlWhere &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium, DBType.DBStringN)
        If Len(Category) > 0 Then sqlWhere &= " AND Category = " & SQLQuotes(Category, DBType.DBStringN)

        ' OStatus is a pipe-separated list. Example: 'P||C' splits into P, an empty entry and C.
        ' The empty entry is skipped, the other two are quoted by SQLQuotes into IN (P, C), and
        ' Left cuts the trailing comma. A list made only of pipes adds no condition.
        If Len(OStatus) > 0 Then
            Dim s2 As String = ""
            s = Split(OStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
            Next
            If Len(s2) > 0 Then sqlWhere &= " AND tblCtcContact.OStatus IN (" & Left(s2, Len(s2) - 1) & ") "
        End If

        If Len(ExcludeOStatus) > 0 Then
            Dim s2 As String = ""
            s = Split(ExcludeOStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
            Next
            ' An exclusion list also requires a non-empty OStatus, so records whose OStatus is an
            ' empty string drop out whenever exclusions are given. NULL statuses drop out through
            ' NOT IN as well.
            If Len(s2) > 0 Then sqlWhere &= " AND LEN(tblCtcContact.OStatus) > 0 AND tblCtcContact.OStatus NOT IN (" & Left(s2, Len(s2) - 1) & ") "
        End If


        'Add optional clauses to WHERE clause
        If Len(ProjectID) > 0 Then sqlWhere &= " AND tblCtcContact.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN)
        If Len(Job) > 0 Then sqlWhere &= " AND tblCtcContact.Job=" & SQLQuotes(Job, DBType.DBStringN)
        If Len(Misc) > 0 Then sqlWhere &= " AND tblCtcContact.Misc=" & SQLQuotes(Misc, DBType.DBStringN)

        SelectFields = MakeFieldNamesSafe(SelectFields)     'Added in 15 July 2016
        OrderBy = MakeFieldNamesSafe(OrderBy)               'Added 15 July 2016
        ' Example with the defaults: SELECT TOP 500 followed by the five default columns, then the
        ' FROM chosen above, WHERE with the date filter, security and Medium conditions, and ORDER
        ' BY ISNULL(TargetDate, CreatedDate). TOP applies after ORDER BY, so the earliest records
        ' are kept when more match.
        sqlCmd = "SELECT TOP " & MaxRecordsReturned & " " & SelectFields & " " & sqlFrom & " WHERE " & sqlWhere & IIf(Len(OrderBy) > 0, " ORDER BY " & OrderBy, "")
        ModuleLog(sqlCmd, SeverityLvl.DebugInfo)

        'Return the SQL
        Return sqlCmd
    End Function

    ''' <summary>
    ''' Counts the attendee rows of one record, but only if ForRoleID's person attends it. If that
    ''' person does not attend, or the record fails the status filters, no group remains and the
    ''' result is 0. A ForRoleID of 0 or less drops the attendee condition. The default
    ''' ExcludeOStatus leaves out records whose status key is X.
    ''' </summary>
    Friend Function CountContactIDParticipants(ByVal ContactID As Integer, ByVal ForRoleID As Integer, Optional OStatus As String = "", Optional ExcludeOStatus As String = "X") As Integer
        If ContactID <= 0 Then Return 0

        ' EventPersons is a second copy of tblCtcContactInfo joined on ContactID, so each attendee
        ' row of ForRoleID's person is paired with every attendee row of the record, and
        ' COUNT(DISTINCT) removes the repeats. Example: the person attends once and the record has
        ' 4 attendee rows, giving 4 pairs and a count of 4. If the person attends twice, there are
        ' 8 pairs and the count is still 4.
        Dim sqlcmd As String = "SELECT COUNT(DISTINCT EventPersons.ContactInfoID) AS PersonsCnt FROM tblCtcContactInfo INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AS AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID INNER JOIN tblCtcContactInfo AS EventPersons ON tblCtcContactInfo.ContactID = EventPersons.ContactID INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID " &
                                    IIf(ForRoleID > 0, "WHERE (AnyRole1.RoleID = " & ForRoleID & ") ", "") & "GROUP BY tblCtcContactInfo.ContactID, tblCtcContact.OStatus HAVING (tblCtcContactInfo.ContactID = " & ContactID & ")"       'Having Clause was introduced on 12 Oct 2016 to fix data crash.

        Dim s As String = ""
        If Len(OStatus) > 0 Then
            s = ""
            Dim s2() As String = Split(OStatus, "|")
            For i As Integer = 0 To UBound(s2)
                If Len(s2(i)) > 0 Then s &= SQLQuotes(s2(i), DBType.DBStringN) & ","
            Next
            ' The status tests are appended after the HAVING clause with AND; this works because
            ' OStatus is one of the GROUP BY columns.
            If Len(s) > 0 Then sqlcmd &= " AND tblCtcContact.OStatus IN (" & Left(s, Len(s) - 1) & ") "
        End If
        If Len(ExcludeOStatus) > 0 Then
            s = ""
            Dim s2() As String = Split(ExcludeOStatus, "|")
            For i As Integer = 0 To UBound(s2)
                If Len(s2(i)) > 0 Then s &= SQLQuotes(s2(i), DBType.DBStringN) & ","
            Next
            If Len(s) > 0 Then sqlcmd &= " AND tblCtcContact.OStatus NOT IN (" & Left(s, Len(s) - 1) & ") "
        End If

        ' NZInt maps a missing scalar, meaning no surviving group, to 0.
        Return NZInt(ExecSQLScalar(sqlcmd), 0)
    End Function

    ''' <summary>
    ''' Parts variant of GenCRListSQL3. It fills four ByRef strings without the SELECT, FROM, WHERE
    ''' or ORDER BY keywords and returns True. Unlike GenCRListSQL3, it does not require a date,
    ''' takes no Category or ModifiedSince, and puts the security conditions before the date filter
    ''' in WHERE.
    ''' </summary>
    Friend Function GenSQLPartsForCRList(ByRef sqlFields As String, ByRef sqlFrom As String, ByRef sqlWhere As String, ByRef sqlOrderBy As String, ByVal FromDate As Date, ByVal ToDate As Date,
                                  ByVal Medium As String, ByVal ForRoleID As Integer, ByVal ProjectID As String, ByVal Job As String, ByVal Misc As String, ByVal OStatus As String, ByVal ExcludeOStatus As String,
                                  Optional ByVal SecModel As SecurityModel = SecurityModel.ParticipantNTarget, Optional ByVal DtFilter As DateFilterType = DateFilterType.TargetDateOnly,
                                  Optional ByVal SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus",
                                  Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500,
                                  Optional ByRef ErrMsg As String = "") As Boolean
        Dim s() As String, i As Integer

        ' When Medium is missing, the function exits with its default False and leaves all four
        ' ByRef parts as the caller passed them.
        If Len(Medium) = 0 Then
            ErrMsg &= "At least Medium field is required."
            Exit Function
        End If

        'Security model - FROM and WHERE clause details
        Dim curRoleID As Integer
        Select Case SecModel
            Case SecurityModel.TargetOnly
                If ForRoleID > 0 Then
                    sqlFrom = "tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" &
                                " INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
                    sqlWhere = "AnyRole1.RoleID=" & ForRoleID
                Else
                    sqlFrom = "tblCtcContact INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
                    ' This branch writes a WHERE condition even though the INNER JOIN already
                    ' filters, because the date filter below is appended only to a non-empty
                    ' WHERE.
                    sqlWhere = "SecChk.ContactID IS NOT NULL"
                End If

            Case SecurityModel.ParticipantNTarget
                curRoleID = GetCurrentRoleID()
                If ForRoleID > 0 Then
                    If curRoleID = ForRoleID Then
                        sqlFrom = "tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID"
                        sqlWhere = "AnyRole1.RoleID=" & ForRoleID
                    Else
                        sqlFrom = "tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID LEFT OUTER JOIN " &
                                    "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " &
                                    "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE AnyRole.RoleID=" & curRoleID & ") RoleChk " &
                                    "ON tblCtcContact.ContactID = RoleChk.ContactID"
                        sqlWhere = "(RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL) AND AnyRole1.RoleID=" & ForRoleID
                    End If
                Else
                    sqlFrom = "tblCtcContact LEFT OUTER JOIN " &
                                "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " &
                                "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " &
                                "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID " &
                                "WHERE AnyRole.RoleID=" & curRoleID & ") RoleChk ON tblCtcContact.ContactID = RoleChk.ContactID"
                    sqlWhere = "(RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL)"
                End If

        End Select

        'Datefilter
        Dim s3 As String = _GenDateFilter(FromDate, ToDate, DtFilter)
        ' Each security branch above leaves sqlWhere non-empty, so the date filter is appended
        ' with AND. An empty filter, as when both dates are missing, appends nothing.
        If Len(s3) > 0 Then s3 = " AND " & s3
        If Len(sqlWhere) > 0 Then sqlWhere &= s3

        sqlWhere &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium, DBType.DBStringN)

        If Len(OStatus) > 0 Then
            Dim s2 As String = ""
            s = Split(OStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
            Next
            If Len(s2) > 0 Then sqlWhere &= " AND tblCtcContact.OStatus IN (" & Left(s2, Len(s2) - 1) & ") "
        End If

        If Len(ExcludeOStatus) > 0 Then
            Dim s2 As String = ""
            s = Split(ExcludeOStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","   'Updated on (14 Aug 2015) to fix bug
            Next
            If Len(s2) > 0 Then sqlWhere &= " AND tblCtcContact.OStatus NOT IN (" & Left(s2, Len(s2) - 1) & ") "
        End If

        'Add optional clauses to WHERE clause
        If Len(ProjectID) > 0 Then sqlWhere &= " AND tblCtcContact.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN)
        If Len(Job) > 0 Then sqlWhere &= " AND tblCtcContact.Job=" & SQLQuotes(Job, DBType.DBStringN)
        If Len(Misc) > 0 Then sqlWhere &= " AND tblCtcContact.Misc=" & SQLQuotes(Misc, DBType.DBStringN)

        ' Only sqlFields and sqlOrderBy pass through MakeFieldNamesSafe; sqlFrom and sqlWhere are
        ' built entirely inside this function.
        sqlFields = MakeFieldNamesSafe(SelectFields)
        sqlOrderBy = MakeFieldNamesSafe(OrderBy)

        Return True
    End Function

    ''' <summary>
    ''' Runs GenCRPrivateListSQL and fills DT. For ParticipantNTarget with ForRoleID equal to the
    ''' current role, the statement is empty, because nothing is private from oneself.
    ''' </summary>
    Public Function GetCRPrivateList(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Medium As String, ByVal ForRoleID As Integer, ByVal ProjectID As String, ByVal Job As String, ByVal Misc As String, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByRef DT As Data.DataTable, _
                                    Optional ByVal SecModel As SecurityModel = SecurityModel.ParticipantNTarget, Optional ByVal DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                                    Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                    Optional ByRef ErrMsg As String = "") As Integer
        Dim sqlCmd As String = GenCRPrivateListSQL(FromDate, ToDate, Medium, ForRoleID, ProjectID, Job, Misc, OStatus, ExcludeOStatus, SecModel:=SecModel, DtFilter:=DtFilter, OrderBy:=OrderBy, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
        Return ExecSQLDR(sqlCmd, DT)
    End Function

    'Creates a SQL statement used by GetCRPrivateList() above.
    Friend Function GenCRPrivateListSQL(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Medium As String, ByVal ForRoleID As Integer, ByVal ProjectID As String, ByVal Job As String, ByVal Misc As String, ByVal OStatus As String, ByVal ExcludeOStatus As String,
                                    Optional ByVal SecModel As SecurityModel = SecurityModel.ParticipantNTarget, Optional ByVal DtFilter As DateFilterType = DateFilterType.TargetDateOnly,
                                    Optional ByVal OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional ByVal MaxRecordsReturned As Integer = 500,
                                    Optional ByRef ErrMsg As String = "") As String
        'Private list: one that you are not a target/a participant, but in the security model 2 where you are marked as an overseer (did not set alert for anyone else but yourself)
        Dim sqlCmd As String = ""
        ' Both dates and Medium are required. On failure ErrMsg gets the reason and the empty
        ' string is returned, which GetCompleteEventCRList2 treats as having no private half.
        If CheckNothing(FromDate, DBType.DBDateTime) Or CheckNothing(ToDate, DBType.DBDateTime) Or Len(Medium) = 0 Then
            ErrMsg &= "FromDate, ToDate and Medium fields are required."
            Return sqlCmd
        End If

        Dim sqlFrom As String = "", sqlWhere As String = "", s() As String, s2 As String, i As Integer, curRoleID As Integer

        Select Case SecModel
            Case SecurityModel.TargetOnly
                If ForRoleID > 0 Then
                    sqlFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID LEFT OUTER JOIN " &
                                "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
                    ' TargetOnly private rows are those with no matching View security row (SecChk
                    ' IS NULL), the reverse of the INNER JOIN in the visible list.
                    sqlWhere = "SecChk.ContactID IS NULL AND AnyRole1.RoleID=" & ForRoleID
                Else
                    sqlFrom = "FROM tblCtcContact LEFT OUTER JOIN " &
                                "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
                    sqlWhere = "SecChk.ContactID IS NULL"
                End If

            Case SecurityModel.ParticipantNTarget
                curRoleID = GetCurrentRoleID()
                If ForRoleID > 0 Then
                    ' A viewer listing their own role already sees every record they attend in the
                    ' visible list, so the empty statement means there is no private half.
                    If curRoleID = ForRoleID Then
                        'Leave sqlCmd blank to signify that nothing will be returned
                        Return sqlCmd
                    Else
                        sqlFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID LEFT OUTER JOIN " &
                                    "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " &
                                    "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " &
                                    "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                    "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE AnyRole.RoleID=" & curRoleID & ") RoleChk " &
                                    "ON tblCtcContact.ContactID = RoleChk.ContactID"
                        ' Private for another role means ForRoleID's person attends, the viewer's
                        ' person does not (RoleChk IS NULL), and no View row matches (SecChk IS
                        ' NULL). With the A/B/C example in GenCRListSQL3, only C comes back here.
                        sqlWhere = "RoleChk.ContactID IS NULL AND SecChk.ContactID IS NULL AND AnyRole1.RoleID=" & ForRoleID
                    End If
                Else
                    sqlFrom = "FROM tblCtcContact LEFT OUTER JOIN " &
                                "(SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " &
                                "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " &
                                "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID " &
                                "WHERE AnyRole.RoleID=" & curRoleID & ") RoleChk ON tblCtcContact.ContactID = RoleChk.ContactID"
                    sqlWhere = "RoleChk.ContactID IS NULL AND SecChk.ContactID IS NULL"
                End If

        End Select

        ' Both dates are checked above, so the filter variants that test dates return both halves
        ' joined with AND.
        sqlWhere &= " AND " & _GenDateFilter(FromDate, ToDate, DtFilter)
        sqlWhere &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium, DBType.DBStringN)

        If Len(OStatus) > 0 Then
            s2 = ""
            s = Split(OStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
            Next
            If Len(s2) > 0 Then sqlWhere &= " AND tblCtcContact.OStatus IN (" & Left(s2, Len(s2) - 1) & ") "
        End If

        If Len(ExcludeOStatus) > 0 Then
            s2 = ""
            s = Split(ExcludeOStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","    'Updated on (14 Aug 2015) to fix bug
            Next
            If Len(s2) > 0 Then sqlWhere &= " AND tblCtcContact.OStatus NOT IN (" & Left(s2, Len(s2) - 1) & ") "
        End If

        'Add optional clauses to WHERE clause
        If Len(ProjectID) > 0 Then sqlWhere &= " AND tblCtcContact.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN)
        If Len(Job) > 0 Then sqlWhere &= " AND tblCtcContact.Job=" & SQLQuotes(Job, DBType.DBStringN)
        If Len(Misc) > 0 Then sqlWhere &= " AND tblCtcContact.Misc=" & SQLQuotes(Misc, DBType.DBStringN)

        OrderBy = MakeFieldNamesSafe(OrderBy)

        ' This column list must keep the same order and count as the SelectFields that
        ' GetCompleteEventCRList2 gives GenCRListSQL3, because the two are combined with UNION
        ' ALL. The literal 2 AS ZFlag marks the masked rows.
        sqlCmd = "SELECT TOP " & MaxRecordsReturned & " tblCtcContact.ContactID, " &
                    "tblCtcContact.TargetDate, tblCtcContact.CreatedDate, tblCtcContact.EndDate, " &
                    SQLQuotes(PrivateEventText, DBType.DBStringN) &
                    " AS Subject, tblCtcContact.OStatus, 2 AS ZFlag " & sqlFrom & " WHERE " & sqlWhere & IIf(Len(OrderBy) > 0, " ORDER BY " & OrderBy, "")
        'Return the SQL
        Return sqlCmd
    End Function

    ''' <summary>
    ''' Combines visible events (ZFlag 1) with masked private ones (ZFlag 2). Each half has its own
    ''' TOP, so up to twice MaxRecordsReturned rows can come back. Both halves are built without
    ''' ORDER BY, and the final ORDER BY sorts the union. Where GenCRPrivateListSQL returns no
    ''' statement, as for the viewer's own role, only the visible half is listed.
    ''' </summary>
    Friend Function GetCompleteEventCRList2(ByVal FromDate As Date, ByVal ToDate As Date, ByVal ForRoleID As Integer, ByVal ProjectID As String, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByVal Category As String, ByRef DT As Data.DataTable, _
                                    Optional ByVal SecModel As SecurityModel = SecurityModel.ParticipantNTarget, Optional ByVal DtFilter As DateFilterType = DateFilterType.TgtNEndDtNULLStart, _
                                    Optional ByVal OrderBy As String = "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", Optional ByVal MaxRecordsReturned As Integer = 500, _
                                    Optional ByRef ErrMsg As String = "") As Integer
        ' The visible half asks for the same seven columns as the private half, ending with 1 AS
        ' ZFlag, so callers can tell real subjects (1) from masked ones (2). Medium is fixed to
        ' Calendar in both halves.
        Dim sqlCmd As String = GenCRListSQL3(FromDate, ToDate, Nothing, "Calendar", ForRoleID,
                                                               ProjectID, Nothing, Nothing, OStatus, ExcludeOStatus, Category, SecModel:=SecModel, DtFilter:=DtFilter,
                                                               SelectFields:="tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.CreatedDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus, 1 AS ZFlag",
                                                               OrderBy:=Nothing, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg),
            sqlPrivate As String = GenCRPrivateListSQL(FromDate, ToDate, "Calendar", ForRoleID, ProjectID, Nothing, Nothing, OStatus, ExcludeOStatus, SecModel:=SecModel, DtFilter:=DtFilter,
                                                                      OrderBy:=Nothing, MaxRecordsReturned:=MaxRecordsReturned, ErrMsg:=ErrMsg)
        sqlCmd &= IIf(Len(sqlPrivate) > 0, " UNION ALL " & sqlPrivate, "") & " ORDER BY " & OrderBy

        Return ExecSQLDR(sqlCmd, DT)
    End Function


#End Region

#Region "Calendar Control Helper functions"
    ''' <summary>
    ''' Finds the six-week, Monday-first grid that shows RefDate's month. Example: a 31-day month
    ''' whose 1st is a Wednesday gives RefDOW 2, so StartDate is the Monday two days before the 1st.
    ''' EndDate is 42 - (31 + 2) = 9 days after the last day, so the range covers 42 days inclusive.
    ''' EndDate is the last grid cell itself, not the day after it.
    ''' </summary>
    Friend Sub GetVisibleCalRange(ByVal RefDate As Date, ByRef StartDate As Date, ByRef Enddate As Date)
        Dim RefDOW As Short
        Dim Yr As Short = Year(RefDate)
        Dim Mth As Short = Month(RefDate)
        Dim MthDys As Short = CShort(DateTime.DaysInMonth(Yr, Mth))
        Dim RefFirstDate As Date = DateSerial(Yr, Mth, 1)
        Dim RefLastDate As Date = DateSerial(Yr, Mth, MthDys)

        RefDOW = CShort(Weekday(RefFirstDate, FirstDayOfWeek.Monday) - 1)    'RefDOW is the DOW referenced from Monday. Monday = 0

        StartDate = DateAdd(DateInterval.Day, -RefDOW, RefFirstDate)    'startdate = sunday or monday before the first of the month
        Enddate = DateAdd(DateInterval.Day, 7 * 6 - (MthDys + RefDOW), RefLastDate)    'enddate = sunday or monday after the last of the month

    End Sub

    ''' <summary>
    ''' Sunday-first version of GetVisibleCalRange. Example: the same 31-day month starting on a
    ''' Wednesday gives RefDOW 3, so StartDate is the Sunday three days before the 1st. EndDate is
    ''' 42 - (31 + 3) = 8 days after the last day, again 42 days in all.
    ''' </summary>
    Friend Sub GetVisibleCalRange2(ByVal RefDate As Date, ByRef StartDate As Date, ByRef Enddate As Date)
        Dim RefDOW As Short
        Dim Yr As Short = Year(RefDate)
        Dim Mth As Short = Month(RefDate)
        Dim MthDys As Short = CShort(DateTime.DaysInMonth(Yr, Mth))
        Dim RefFirstDate As Date = DateSerial(Yr, Mth, 1)
        Dim RefLastDate As Date = DateSerial(Yr, Mth, MthDys)

        RefDOW = CShort(Weekday(RefFirstDate, FirstDayOfWeek.Sunday) - 1)    'RefDOW is the DOW referenced from Sunday. Sunday = 0

        StartDate = DateAdd(DateInterval.Day, -RefDOW, RefFirstDate)    'startdate = sunday or monday before the first of the month
        Enddate = DateAdd(DateInterval.Day, 7 * 6 - (MthDys + RefDOW), RefLastDate)    'enddate = sunday or monday after the last of the month

    End Sub

    ''' <summary>
    ''' Returns distinct TargetDate/EndDate pairs of Calendar records that ForRoleID's person
    ''' attends; a ForRoleID below 1 falls back to the current role. Only attendance is checked; the
    ''' security tables are not consulted. Missing dates append to ErrMsg and return the default 0
    ''' without querying.
    ''' </summary>
    Friend Function GetDatesWithEvents(ByVal ForRoleID As Integer, ByVal FromDate As Date, ByVal ToDate As Date, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByRef dt As DataTable,
                                       Optional ByVal DateFilter As DateFilterType = DateFilterType.TgtNEndDtNULLStart, Optional ByRef ErrMsg As String = "") As Integer
        Dim Medium As String = "Calendar"
        Dim s() As String, i As Integer
        Dim SelectFields As String, WhereClause As String, SortFields As String, FromClause As String, sqlCmd As String

        If CheckNothing(FromDate, DBType.DBDateTime) Or CheckNothing(ToDate, DBType.DBDateTime) Then
            ErrMsg &= "FromDate, ToDate fields are required."
            Exit Function
        Else
            ForRoleID = IIf(ForRoleID < 1, GetCurrentRoleID(), ForRoleID)
            FromClause = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN " &
                                "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " &
                                "tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID"
            WhereClause = "AnyRole1.RoleID=" & ForRoleID

            ' WhereClause is always non-empty at this point, so the date filter is always
            ' appended.
            If Len(WhereClause) > 0 Then WhereClause &= " AND " & _GenDateFilter(FromDate, ToDate, DateFilter)

            WhereClause &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium, DBType.DBStringN)

            If Len(OStatus) > 0 Then
                Dim s2 As String = ""
                s = Split(OStatus, "|")
                For i = 0 To UBound(s)
                    If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
                Next
                If Len(s2) > 0 Then WhereClause &= " AND tblCtcContact.OStatus IN (" & Left(s2, Len(s2) - 1) & ") "
            End If

            If Len(ExcludeOStatus) > 0 Then
                Dim s2 As String = ""
                s = Split(ExcludeOStatus, "|")
                For i = 0 To UBound(s)
                    If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
                Next
                If Len(s2) > 0 Then WhereClause &= " AND tblCtcContact.OStatus NOT IN (" & Left(s2, Len(s2) - 1) & ") "
            End If

            'Generate the correct SELECT LIST and SORT list
            SelectFields = "DISTINCT TargetDate, EndDate"
            ' DISTINCT over the two dates merges events that share the same start and end. The row
            ' count is therefore the number of distinct spans, not the number of events.
            SortFields = "TargetDate"

            'Genetate the SQL
            sqlCmd = "SELECT " & SelectFields & " " & FromClause & " WHERE " & WhereClause & IIf(Len(SortFields) > 0, " ORDER BY " & SortFields, "")

            'Return DataReader
            Return ExecSQLDR(sqlCmd, dt)
        End If
    End Function

    ''' <summary>
    ''' Lists every calendar day touched by an event with status 'P' in the grid around RefDate.
    ''' Days are 'dd MMM yyyy' strings joined by '|' with no trailing separator. Each row's start
    ''' and end are cut to whole days, then every day between them is added once. The result is an
    ''' empty string when no rows come back.
    ''' </summary>
    Friend Function GenEventDatesList(ByVal RefDate As Date, ByVal RoleID As Integer, Optional ByRef ErrMsg As String = "") As String
        Dim StartDate As Date, EndDate As Date, evs As String = "", dt As New DataTable, sWithEventDates As String = "", i As Short, j As Short, d1 As Date, d2 As Date, s As String

        GetVisibleCalRange(RefDate, StartDate, EndDate)

        GetDatesWithEvents(RoleID, StartDate, EndDate, "P", Nothing, dt, ErrMsg:=ErrMsg)
        For i = 0 To dt.Rows.Count - 1
            ' Assigning the formatted string back to a Date drops the time of day, and a NULL
            ' EndDate falls back to the start day. Example: a start at 22:00 and an end two days
            ' later at 01:00 become two midnights two days apart, so DateDiff is 2 and three days
            ' are listed.
            d1 = Format(NZDate(dt.Rows(i)("TargetDate"), Date.MinValue), "dd MMM yyyy") : d2 = Format(NZDate(dt.Rows(i)("EndDate"), d1), "dd MMM yyyy")
            For j = 0 To DateDiff(DateInterval.Day, d1, d2)
                s = Format(DateAdd(DateInterval.Day, j, d1), "dd MMM yyyy")
                ' The search runs over the whole list so far. Every entry has the same fixed
                ' format, so a match means an earlier, overlapping event already added that day.
                If InStr("|" & sWithEventDates, s) < 1 Then sWithEventDates &= s & "|"
            Next
        Next

        If Len(sWithEventDates) > 0 Then evs = Left(sWithEventDates, Len(sWithEventDates) - 1)
        GenEventDatesList = evs
    End Function

    ''' <summary>
    ''' Same as the RefDate overload, but over a fixed range written into the code instead of a
    ''' visible calendar grid.
    ''' </summary>
    Friend Function GenEventDatesList(ByVal RoleID As Integer, Optional ByRef ErrMsg As String = "") As String
        Dim StartDate As Date, EndDate As Date, evs As String = "", dt As New DataTable, sWithEventDates As String = "", i As Integer, j As Integer, d1 As Date, d2 As Date, s As String

        StartDate = #1/1/2000# : EndDate = #12/31/2010#

        GetDatesWithEvents(RoleID, StartDate, EndDate, "P", Nothing, dt, ErrMsg:=ErrMsg)
        For i = 0 To dt.Rows.Count - 1
            d1 = Format(NZDate(dt.Rows(i)("TargetDate"), Date.MinValue), "dd MMM yyyy") : d2 = Format(NZDate(dt.Rows(i)("EndDate"), d1), "dd MMM yyyy")
            For j = 0 To DateDiff(DateInterval.Day, d1, d2)
                s = Format(DateAdd(DateInterval.Day, j, d1), "dd MMM yyyy")
                If InStr("|" & sWithEventDates, s) < 1 Then sWithEventDates &= s & "|"
            Next
        Next

        If Len(sWithEventDates) > 0 Then evs = Left(sWithEventDates, Len(sWithEventDates) - 1)
        GenEventDatesList = evs
    End Function

    ''' <summary>
    ''' Returns a WHERE fragment with no leading AND, or an empty string. The start of the range is
    ''' inclusive and the end exclusive. Each half is written only when its date is set, and the
    ''' halves are joined with AND only when both are set. Example: TargetDateOnly with only
    ''' FromDate gives just tblCtcContact.TargetDate&gt;= FromDate.
    ''' </summary>
    Private Function _GenDateFilter(ByVal FromDate As Date, ByVal ToDate As Date, ByVal DtFilter As DateFilterType) As String
        Dim sqlWhere As String = ""
        Dim NoFD As Boolean = CheckNothing(FromDate, DBType.DBDateTime)
        Dim NoTD As Boolean = CheckNothing(ToDate, DBType.DBDateTime)
        Dim s2 As String = IIf(NoFD Or NoTD, "", " AND ")

        Select Case DtFilter
            Case DateFilterType.TargetDateOnly  'True if target date falls between range
                sqlWhere = IIf(NoTD, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "tblCtcContact.TargetDate>=" & SQLQuotes(FromDate, DBType.DBDateTime))

            ' Matches events that overlap the range: they start before ToDate and end on or after
            ' FromDate. Example: an event running from day 3 to day 10 matches a range of day 5 to
            ' day 7, even though neither of its dates lies inside.
            Case DateFilterType.TargetNEndDate  'True if target or end date falls between range
                sqlWhere = IIf(NoTD, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "tblCtcContact.EndDate>=" & SQLQuotes(FromDate, DBType.DBDateTime))

            ' Like TargetNEndDate, but a NULL EndDate counts as never ending, so an open event
            ' that started before ToDate matches every later range.
            Case DateFilterType.TgtNEndDtNULLForever    'True if target or end date falls between range when end date is defined, and true if the start date falls before range when end date is null
                sqlWhere = IIf(NoTD, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "(tblCtcContact.EndDate>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR tblCtcContact.EndDate IS NULL)")

            ' A NULL EndDate is treated as the event's own TargetDate, so a single-point event
            ' matches only when TargetDate lies in [FromDate, ToDate). This is the default filter
            ' for the calendar lists.
            Case DateFilterType.TgtNEndDtNULLStart  'True if target or end date falls between range when end date is defined, and true if the start date falls before range when end date is null
                sqlWhere = IIf(NoTD, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "ISNULL(tblCtcContact.EndDate, tblCtcContact.TargetDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime))

            ' The _Smart variants apply the same four rules to the actual dates, falling back to
            ' the planned dates only where the actual date is NULL.
            Case DateFilterType.TgtDateOnly_Smart  'True if target date falls between range
                sqlWhere = IIf(NoTD, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime))

            Case DateFilterType.TgtNEndDt_Smart  'True if target or end date falls between range
                sqlWhere = IIf(NoTD, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime))

            Case DateFilterType.TgtNEndDtNULLForever_Smart    'True if target or end date falls between range when end date is defined, and true if the start date falls before range when end date is null
                sqlWhere = IIf(NoTD, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "(ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate) IS NULL)")

            Case DateFilterType.TgtNEndDtNULLStart_Smart  'True if target or end date falls between range when end date is defined, and true if the start date falls before range when end date is null
                sqlWhere = IIf(NoTD, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "ISNULL(tblCtcContact.ActualEndDate, ISNULL(tblCtcContact.EndDate, tblCtcContact.TargetDate))>=" & SQLQuotes(FromDate, DBType.DBDateTime))

            ' A task with no start date falls back to CreatedDate. A task with neither
            ' ActualEndDate nor EndDate stays listed for every range whose ToDate is after its
            ' start.
            Case DateFilterType.CustomTask
                sqlWhere = IIf(NoTD, "", "ISNULL(tblCtcContact.ActualStartDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate))<" & SQLQuotes(ToDate, DBType.DBDateTime)) & s2 &
                            IIf(NoFD, "", "(ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate) IS NULL)")

            ' Overdue means EndDate is set and falls before ToDate. If FromDate is given, the task
            ' must also have been finished on or after FromDate, or not finished at all. ToDate is
            ' required; FromDate is optional.
            Case DateFilterType.CustomTaskOverdue
                If Not NoTD Then
                    sqlWhere = "ISNULL(tblCtcContact.ActualStartDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate))<" & SQLQuotes(ToDate, DBType.DBDateTime) &
                                " AND tblCtcContact.EndDate<" & SQLQuotes(ToDate, DBType.DBDateTime) & " AND (tblCtcContact.EndDate IS NOT NULL)" & s2 &
                                IIf(NoFD, "", " (tblCtcContact.ActualEndDate>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR tblCtcContact.ActualEndDate IS NULL)")
                Else
                    ' Err.Raise throws, so callers get an exception rather than an empty filter
                    ' when ToDate is missing.
                    Err.Raise(1234, , "DateFilterType.CustomTaskOverdue requires ToDate to be specified")
                End If

            ' No date condition is produced for this value, so sqlWhere stays empty.
            Case DateFilterType.CustomTaskUpcoming

        End Select

        Return sqlWhere
    End Function
#End Region

#Region "Permission Checks"
    ''' <summary>
    ''' True when HaveContactPermission allows HasPerm, or when the current role's person attends
    ''' the record. Attending passes every permission, Edit included.
    ''' </summary>
    Public Function CheckPermission(ByVal ContactID As Integer, ByVal HasPerm As Permission) As Boolean
        Dim ForRoleID As Integer = GetCurrentRoleID()           'Get Current RoleID - always target = @current roleID
        ' Or evaluates both calls, so the attendee query runs even when the security row already
        ' grants the permission.
        CheckPermission = HaveContactPermission(ContactID, HasPerm) Or IsParticipant(ContactID, ForRoleID)

    End Function

    ''' <summary>
    ''' True when a security row of ContactID for HasPerm matches the session's recipients.
    ''' </summary>
    Public Function HaveContactPermission(ByVal ContactID As Integer, ByVal HasPerm As Permission) As Boolean
        ' ContactID and Permission are passed as SqlParameters, and the session's RecipientString
        ' is appended as a ready-made SQL condition. Any returned ContactID above 0 counts as a
        ' match; no row gives NZInt's 0.
        Dim sqlCmd As String = "SELECT ContactID FROM tblCtcContactSecurity WHERE ContactID=@ContactID AND Permission=@Permission AND " & _
                                    HttpContext.Current.Session("RecipientString")
        Return NZInt(ExecSQLScalar(sqlCmd, 240, True, "", {New SqlClient.SqlParameter("@ContactID", ContactID), New SqlClient.SqlParameter("@Permission", CInt(HasPerm))}), 0) > 0
    End Function

    ''' <summary>
    ''' Matches on the person, not the role. Example: a person holds roles 11 and 12 and is listed
    ''' as an attendee under role 12. IsParticipant(ContactID, 11) is still True, because AnyRole
    ''' ties both roles to the same PersonID.
    ''' </summary>
    Public Function IsParticipant(ByVal ContactID As Integer, ByVal RoleID As Integer) As Boolean
        Dim sqlCmd As String = "SELECT TOP 1 tblCtcContactInfo.ContactInfoID FROM tblCtcContactInfo INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                                "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE (AnyRole.RoleID=" & RoleID & ") AND (tblCtcContactInfo.ContactID=" & ContactID & ")"
        IsParticipant = (NZInt(ExecSQLScalar(sqlCmd), 0) > 0)
    End Function

    ''' <summary>
    ''' Temp-table version of CheckPermission. Access passes on a matching security row for the temp
    ''' record, or when the current person attends it. Every Temp* editing function below checks it
    ''' first.
    ''' </summary>
    Public Function CheckTempPermission(ByVal TempCID As Integer, ByVal HasPerm As Permission) As Boolean
        Dim ForRoleID As Integer = GetCurrentRoleID()           'Get Current RoleID - always target = @current roleID
        Dim sqlCmd As String = "SELECT TempCID FROM tblCtcTempContactSecurity WHERE TempCID=" & TempCID & " AND Permission=" & HasPerm & " AND " & _
                                    HttpContext.Current.Session("RecipientString")
        Return ((NZInt(ExecSQLScalar(sqlCmd), 0) > 0) Or IsTempParticipant(TempCID, ForRoleID))
    End Function

    Public Function IsTempParticipant(ByVal TempCID As Integer, ByVal RoleID As Integer) As Boolean
        Dim sqlCmd As String = "SELECT TOP 1 tblCtcTempContactInfo.TempContactInfoID FROM tblCtcTempContactInfo INNER JOIN tblCtcRoles ON tblCtcTempContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                                "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE (AnyRole.RoleID=" & RoleID & ") AND (tblCtcTempContactInfo.TempCID=" & TempCID & ")"
        Return (NZInt(ExecSQLScalar(sqlCmd), 0) > 0)
    End Function

    ''' <summary>
    ''' Checks through the attendee row's parent temp record, so rights on a temp record cover all
    ''' of its attendee rows.
    ''' </summary>
    Private Function CheckTempCtcInfoPermission(ByVal TempCtcInfoID As Integer, ByVal HasPerm As Permission) As Boolean
        Dim ForRoleID As Integer = GetCurrentRoleID()           'Get Current RoleID - always target = @current roleID
        Dim sqlCmd As String = "SELECT tblCtcTempContactSecurity.TempCID FROM tblCtcTempContactInfo INNER JOIN tblCtcTempContactSecurity ON " &
                                    "tblCtcTempContactInfo.TempCID = tblCtcTempContactSecurity.TempCID WHERE tblCtcTempContactInfo.TempContactInfoID=" & TempCtcInfoID & " AND Permission=" & HasPerm &
                                    " AND " & HttpContext.Current.Session("RecipientString")
        Return ((NZInt(ExecSQLScalar(sqlCmd), 0) > 0) Or IsTempCtcInfoParticipant(TempCtcInfoID, ForRoleID))
    End Function

    Private Function IsTempCtcInfoParticipant(ByVal TempCtcInfoID As Integer, ByVal RoleID As Integer) As Boolean
        Dim sqlCmd As String = "SELECT TOP 1 tblCtcTempContactInfo.TempContactInfoID FROM tblCtcTempContactInfo INNER JOIN tblCtcRoles ON tblCtcTempContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                                "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE (AnyRole.RoleID=" & RoleID & ") AND (tblCtcTempContactInfo.TempContactInfoID=" & TempCtcInfoID & ")"
        IsTempCtcInfoParticipant = (NZInt(ExecSQLScalar(sqlCmd), 0) > 0)
    End Function

    ''' <summary>
    ''' Returns one of three kinds of value: the linked ContactID when a security row grants
    ''' HasPerm; 0 when that temp record has no ContactID or when only attendance grants access; and
    ''' -1 when neither applies. _CheckinCR2 uses these to choose between UPDATE, INSERT and
    ''' refusal.
    ''' </summary>
    Private Function CheckTempPermissionCID(ByVal TempCID As Integer, ByVal HasPerm As Permission) As Integer
        Dim ForRoleID As Integer = GetCurrentRoleID()           'Get Current RoleID - always target = @current roleID
        Dim sqlCmd As String = "SELECT ISNULL(tblCtcTempContact.ContactID, 0) FROM tblCtcTempContactSecurity INNER JOIN tblCtcTempContact ON tblCtcTempContactSecurity.TempCID = tblCtcTempContact.TempCID WHERE (tblCtcTempContactSecurity.TempCID=" & TempCID & ") AND (tblCtcTempContactSecurity.Permission=" & HasPerm & ") " &
                                    " AND " & HttpContext.Current.Session("RecipientString")
        CheckTempPermissionCID = NZInt(ExecSQLScalar(sqlCmd), -1)
        If CheckTempPermissionCID < 0 Then
            'Does not have security privileges as a user. Let's see if there is another security chk as a partipant
            If IsTempParticipant(TempCID, ForRoleID) Then CheckTempPermissionCID = 0
        End If
    End Function

#End Region

#Region "Public Checkout/checkin functions"
    'Checkout the CR. If CR has been checked out, then this function will return -1.
    Public Function CheckoutCR(ByVal ContactID As Integer, Optional ByVal MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
        ' An OTempCID of -1 marks a top-level checkout: the temp row gets NULL for OTempCID, and a
        ' current lock held by another login produces a message.
        CheckoutCR = _CheckoutCR(ContactID, -1, False, MaxDepth, ErrMsg)
    End Function

    'Checkout a copy of the CR. If CR has been checked out, then this function will return -1.
    Public Function CheckoutCopyCR(ByVal ContactID As Integer, Optional ByVal MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
        CheckoutCopyCR = _CheckoutCR(ContactID, -1, True, MaxDepth, ErrMsg)
    End Function

    'Checkin the CR. If the underlying record has been modified by another person before this checkin, then this function will return -1. This will result in losing the changes the user has made, so the caller will need to handle this carefully
    Public Function CheckinCR(ByVal TempCID As Integer, Optional ByRef ErrMsg As String = "") As Integer
        ' Passing Nothing as ModifiedDate makes the checkin stamp ModifiedDate with the database's
        ' GETDATE().
        CheckinCR = _CheckinCR2(TempCID, -1, Nothing, ErrMsg)
    End Function

    ''' <summary>
    ''' Lets the caller choose the ModifiedDate written to the record instead of the current time.
    ''' </summary>
    Friend Function CheckinCR(ByVal TempCID As Integer, ByVal ModifiedDate As Date, Optional ByRef ErrMsg As String = "") As Integer
        CheckinCR = _CheckinCR2(TempCID, -1, ModifiedDate, ErrMsg)
    End Function

    'Create a copy of the Template identified by TemplateName in the TempTables - used for creating new CRs. Note that the output will be treated similar to a checkout.
    Public Function CheckoutNewCR(ByVal TemplateName As String, Optional ByVal MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
        ' Template rows live in tblCtcTempContact with a TemplateName, and the copy is made with
        ' NewFromTemplate. Because the copy has no ContactID, a later CheckinCR inserts a new
        ' record rather than updating one.
        Dim sqlCmd As String, TempCID As Integer
        sqlCmd = "SELECT TOP 1 TempCID FROM tblCtcTempContact WHERE TemplateName=" & SQLQuotes(TemplateName, DBType.DBStringN)
        TempCID = NZInt(ExecSQLScalar(sqlCmd), 0)
        CheckoutNewCR = _CopyTempCR(TempCID, -1, MaxDepth, CopyCRMode.NewFromTemplate, ErrMsg)
    End Function

    ''' <summary>
    ''' Looks for an existing temp copy of ContactID. Only when exactly one exists does it return
    ''' that TempCID, set OwnerID to its CheckoutID and append a message naming the holder.
    ''' Otherwise it returns 0 and leaves OwnerID unchanged.
    ''' </summary>
    Public Function CheckLock(ByVal ContactID As Integer, ByRef OwnerID As Integer, ByRef ErrMsg As String) As Integer
        Dim dt As New Data.DataTable, sqlCmd As String

        sqlCmd = "SELECT TempCID, CheckoutID FROM tblCtcTempContact WHERE ContactID=" & ContactID
        If ExecSQLDR(sqlCmd, dt) = 1 Then
            OwnerID = NZInt(dt.Rows(0)("CheckoutID"), 0)
            ErrMsg &= "The requested record has been locked by " & GetDisplayName(OwnerID)
            Return NZInt(dt.Rows(0)("TempCID"), 0)
        End If
    End Function

#End Region

#Region "Private Checkout/checkin functions"
    ''' <summary>
    ''' Returns the TempCID that holds the editable copy, or 0. With MakeACopy the lock check is
    ''' skipped and a new, unlinked temp record is always made. For a normal checkout, an existing
    ''' temp copy is reused if the same login holds it, replaced if its cache lock has lapsed, and
    ''' otherwise refused.
    ''' </summary>
    Private Function _CheckoutCR(ByVal ContactID As Integer, ByVal OTempCID As Integer, Optional ByVal MakeACopy As Boolean = False, Optional ByVal MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer

        Dim sLockMsg As String, TempCID As Integer, LockID As Integer
        _CheckoutCR = 0

        If Not CheckPermission(ContactID, Permission.Edit) Then
            ErrMsg &= "You do not have the correct permissions to edit the record"
        Else
            sLockMsg = ""
            ' Copies skip the lock check, so TempCID stays 0 and a copy never reuses or removes
            ' another login's copy.
            If Not MakeACopy Then TempCID = CheckLock(ContactID, LockID, sLockMsg) 'Does an existing update exist? If yes, then only allow update if the login with the lock is the same as the one logged in
            'TempCID = 0 will mean that no active lock exists
            If TempCID > 0 Then
                ' The comparison is between login ids, so the same login working from another
                ' browser session also gets the existing copy back.
                If GetCurrentLoginID() = LockID Then
                    _CheckoutCR = TempCID 'The record is already checked out by the current user. So we just need to return the TempCID
                    'If record is checked out by another user, then check if svr side record lock is valid.
                ElseIf Not CheckIfStillAccessed(ContactID) Then
                    'Lock has expired so clear lock and recheckout record to you
                    TempDelCR(TempCID)
                    ' When the cache lock has lapsed, another login's temp copy and its unsaved
                    ' edits are deleted before a fresh copy is made. TempDelCR needs Edit
                    ' rights on that copy, checked against the current session.
                    _CheckoutCR = CopyCRToTempTable(ContactID, OTempCID, MakeACopy, MaxDepth, ErrMsg)
                ElseIf OTempCID <= 0 Then    'Locked by other user and the lock is current
                    ' For top-level requests, ErrMsg is replaced (not appended to) with the lock
                    ' message. A locked child in a recursive checkout is skipped with 0 and no
                    ' message.
                    ErrMsg = sLockMsg
                End If
            Else
                _CheckoutCR = CopyCRToTempTable(ContactID, OTempCID, MakeACopy, MaxDepth, ErrMsg)
            End If
        End If

        ' Every successful checkout, including reuse of one's own copy, restarts the cache lock
        ' for another RecordLockDurationMSecs.
        If _CheckoutCR > 0 Then FlagAsAccessed(ContactID)       'Flag the record as accessed since it has been checked out. This locks the record attempting to be checked out somewhere else in the system

    End Function

    ''' <summary>
    ''' Copies one contact row into tblCtcTempContact, owned by the current login, then its attendee
    ''' and security rows, then its child records recursively. Returns the new TempCID, or 0 when
    ''' the insert produced no identity; in that case nothing else is copied.
    ''' </summary>
    Private Function CopyCRToTempTable(ByVal ContactID As Integer, ByVal OTempCID As Integer, Optional ByVal MakeACopy As Boolean = False, Optional ByVal MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
        Dim sqlcmd As String, dr As Data.DataRow, ChildID As Integer, NewTempCID As Integer, dt As Data.DataTable
        ' For MakeACopy, ContactID and InfoID are left out of both column lists, so the temp row
        ' is unlinked and a checkin will insert a new record. OTempCID links a child copy to its
        ' parent's temp row. EditDate and CheckoutID record when, and by which login, the copy was
        ' made.
        sqlcmd = "INSERT INTO tblCtcTempContact (" & IIf(MakeACopy, "", "ContactID, ") & _
                    "ContactPerson, RoleTag, FilterCond, FilterRoleTag, " &
                    "TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, CreatedDate, RecCount, Misc, Direction, " &
                    "BCCAddress, ProjectID, Amount, OTempCID, " & IIf(MakeACopy, "", "InfoID, ") &
                    "FileID, ReportID, OStatus, ActualStartDate, ActualEndDate, " &
                    "Job, EditDate, CheckoutID, Category) " &
                    "SELECT " & IIf(MakeACopy, "", "ContactID, ") &
                    "ContactPerson, RoleTag, FilterCond, FilterRoleTag, " &
                    "TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, CreatedDate, RecCount, Misc, Direction, " &
                    "BCCAddress, ProjectID, Amount, " & IIf(OTempCID > 0, OTempCID, "NULL") & ", " & IIf(MakeACopy, "", "InfoID, ") &
                    "FileID, ReportID, OStatus, ActualStartDate, ActualEndDate, " &
                    "Job, GETDATE(), " & GetCurrentLoginID() & ", Category FROM tblCtcContact WHERE ContactID=" & ContactID &
                    "; SELECT SCOPE_IDENTITY()"
        ' SCOPE_IDENTITY in the same batch returns the identity created by this INSERT, not one
        ' created by another session.
        NewTempCID = NZInt(ExecSQLScalar(sqlcmd), 0)

        'Copy the relevant ContactInfo records to the new tempCID
        If NewTempCID > 0 Then
            ' For a linked checkout, security targets pass through GenCreatorParserSQL, which
            ' rewrites a c{...} creator tag to the current user name. A plain copy keeps the
            ' targets as stored.
            sqlcmd = "INSERT INTO tblCtcTempContactInfo (TempCID, RoleID, ContactDate, Status, ContactedVia, Remarks) " &
                     "SELECT " & NewTempCID & ", RoleID, ContactDate, Status, ContactedVia, Remarks FROM tblCtcContactInfo " &
                     "WHERE ContactID = " & ContactID & "; " &
                    "INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) " &
                    "SELECT " & NewTempCID & ", Permission, " & IIf(MakeACopy, "Target", GenCreatorParserSQL("Target")) & " FROM tblCtcContactSecurity WHERE ContactID=" & ContactID
            ExecSQLNonQuery(sqlcmd)

            'If MaxDepth > 0 Then fill up child tempcontacts and toCTCinfo and S
            If MaxDepth > 0 Then
                ' Children are found by OContactID and checked out through _CheckoutCR with the
                ' new TempCID as parent, so they pass the same Edit and lock checks. Each level
                ' lowers MaxDepth by one. With 5, the record and five levels below it are copied,
                ' but the children of the fifth level are not.
                dt = Nothing : sqlcmd = "SELECT ContactID FROM tblCtcContact WHERE OContactID=" & ContactID
                If ExecSQLDR(sqlcmd, dt) > 0 Then
                    For Each dr In dt.Rows
                        ChildID = CInt(dr("ContactID"))
                        _CheckoutCR(ChildID, NewTempCID, MakeACopy, MaxDepth - 1, ErrMsg)
                    Next
                End If
            End If

            Return NewTempCID
        End If
    End Function

    ''' <summary>
    ''' Writes a temp record back and then deletes it. The ContactID from CheckTempPermissionCID
    ''' picks the path: above 0 updates the linked record, 0 inserts a new one, and below 0 refuses.
    ''' Attendee and security rows are replaced from the temp tables, and child temp records are
    ''' checked in under this ContactID. On refusal or a failed write the function exits early, so
    ''' the temp copy is kept.
    ''' </summary>
    Private Function _CheckinCR2(ByVal TempCID As Integer, ByVal OContactID As Integer, ByVal ModifiedDate As Date, Optional ByRef ErrMsg As String = "") As Integer
        Dim ContactID As Integer = CheckTempPermissionCID(TempCID, Permission.Edit), _
                IsDirectUpdateForDoneEmail As Boolean = False, RecCnt As Integer, sqlCmd As String
        'Update the CR if a direct update is not needed (not an update for a Doneyet event that is an email or sms)
        If ContactID > 0 Then
            ' Email and SMS records whose TargetDate has passed are left as they are, along with
            ' their attendees and security. The function then returns 0, and the temp copy is
            ' still deleted at the end.
            IsDirectUpdateForDoneEmail = ExecSQLScalar("SELECT ContactID FROM tblCtcContact WHERE (Medium = N'Email' OR Medium = N'SMS') AND (TargetDate <= GETDATE()) AND (ContactID=" & ContactID & ")") > 0
            If Not IsDirectUpdateForDoneEmail Then
                'Start update process if tempCID has the security right
                RecCnt = GetTempRecCnt(TempCID)
                ' UPDATE ... FROM joins the record to its temp copy by ContactID. ContactPerson
                ' becomes the checking-in login, and RecCount becomes the number of temp attendee
                ' rows counted just before.
                sqlCmd = "UPDATE tblCtcContact SET ContactPerson=" & GetCurrentLoginID() & ", " &
                                "RoleTag=tblCtcTempContact.RoleTag, FilterCond=tblCtcTempContact.FilterCond, FilterRoleTag=tblCtcTempContact.FilterRoleTag, " &
                                "TargetDate=tblCtcTempContact.TargetDate, EndDate=tblCtcTempContact.EndDate, FromAddress=tblCtcTempContact.FromAddress, " &
                                "Subject=tblCtcTempContact.Subject, Message=tblCtcTempContact.Message, Medium=tblCtcTempContact.Medium, URL=tblCtcTempContact.URL, " &
                                "RecCount=" & RecCnt & ", Misc=tblCtcTempContact.Misc, Direction=tblCtcTempContact.Direction, " &
                                "BCCAddress=tblCtcTempContact.BCCAddress, ProjectID=tblCtcTempContact.ProjectID, Amount=tblCtcTempContact.Amount, " &
                                "OContactID=" & IIf(OContactID > 0, OContactID, "NULL") & ", " &
                                "InfoID=tblCtcTempContact.InfoID, FileID=tblCtcTempContact.FileID, " &
                                "ReportID=tblCtcTempContact.ReportID, OStatus=tblCtcTempContact.OStatus, ActualEndDate=tblCtcTempContact.ActualEndDate, " &
                                "ActualStartDate=tblCtcTempContact.ActualStartDate, Job=tblCtcTempContact.Job, Category=tblCtcTempContact.Category, " &
                                "ModifiedDate=" & IIf(CheckNothing(ModifiedDate, DBType.DBDate), "GETDATE()", SQLQuotes(ModifiedDate, DBType.DBDateTime)) &
                             " FROM tblCtcContact INNER JOIN tblCtcTempContact ON tblCtcContact.ContactID = tblCtcTempContact.ContactID " &
                             "WHERE TempCID=" & TempCID
                ' If no row was updated, the function leaves before TempDelCR, so the temp copy
                ' survives and the user's edits are not lost.
                If ExecSQLNonQuery(sqlCmd) <= 0 Then
                    ErrMsg &= "Error 145 on updating record - please check with support for help"
                    Exit Function
                Else    'Success in updating record
                    ' The existing attendee and security rows are cleared here and re-inserted
                    ' from the temp tables below, so the temp lists fully replace the stored ones.
                    ExecSQLNonQuery("DELETE FROM tblCtcContactInfo WHERE ContactID=" & ContactID)
                    ExecSQLNonQuery("DELETE FROM tblCtcContactSecurity WHERE ContactID=" & ContactID)
                End If
            End If
        ElseIf ContactID = 0 Then
            'Start update process if tempCID has the security right
            RecCnt = GetTempRecCnt(TempCID)
            ' A temp record without a ContactID becomes a new record with CreatedDate set by the
            ' server. The identity from SCOPE_IDENTITY becomes the ContactID used for attendees,
            ' security and children.
            sqlCmd = "INSERT INTO tblCtcContact (ContactPerson, CreatedDate, RoleTag, FilterCond, FilterRoleTag, " & _
                         "TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, RecCount, Misc, Direction, " & _
                         "BCCAddress, ProjectID, Amount, OContactID, InfoID, FileID, " & _
                         "ReportID, OStatus, ActualEndDate, ActualStartDate, Job, Category, ModifiedDate) " &
                     "SELECT " & GetCurrentLoginID() & ", GETDATE(), RoleTag, FilterCond, FilterRoleTag, TargetDate, " & _
                         "EndDate, FromAddress, Subject, Message, Medium, URL, " & RecCnt & ", Misc, Direction, BCCAddress, ProjectID, " & _
                         "Amount, " & IIf(OContactID > 0, OContactID, "NULL") & ", InfoID, FileID, ReportID, OStatus, ActualEndDate, ActualStartDate, Job, Category, " &
                         IIf(CheckNothing(ModifiedDate, DBType.DBDate), "GETDATE()", SQLQuotes(ModifiedDate, DBType.DBDateTime)) & " FROM tblCtcTempContact WHERE TempCID=" & TempCID & "; SELECT SCOPE_IDENTITY()"
            ContactID = NZInt(ExecSQLScalar(sqlCmd), 0)
            If ContactID <= 0 Then
                ErrMsg &= "Error 146 on inserting record - please check with support for help"
                Exit Function
            End If
        Else
            ErrMsg &= "You do not have the correct permissions to edit the record"
            Exit Function
        End If

        ' Medium, Misc and OStatus are read again from the saved row, so the rules below act on
        ' the values just written.
        If ContactID > 0 And Not IsDirectUpdateForDoneEmail Then     'A contactID has been setup (via update or insert)
            'Replicate the new Temp ctcinfo table to the final ctcinfo table.
            Dim dr As Data.DataRow, dt As New Data.DataTable, Medium As String = "", Misc As String = "", OStatus As String = ""

            If ExecSQLDR("SELECT Medium, Misc, OStatus FROM tblCtcContact WHERE ContactID = " & ContactID, dt) > 0 AndAlso dt IsNot Nothing Then
                Medium = NZStr(dt.Rows(0)("Medium"), "")
                Misc = NZStr(dt.Rows(0)("Misc"), "")
                OStatus = NZStr(dt.Rows(0)("OStatus"), "")
            End If

            Dim IsReportEmailSMS As Boolean = (Medium = "Email" Or Medium = "SMS"), FirstAttendee As String, sDtTm As Date

            'Update TargetDate if metadata is present for parent targetdate (only if targetdate is null)
            sqlCmd = ""
            ' Applies only to Email/SMS children in pending status, such as reminders made by
            ' NewReminder, whose Misc holds who|minutes. Their attendees come from that Misc
            ' instead of from the temp attendee list.
            If IsReportEmailSMS And OContactID > 0 And OStatus = EventPendingKey Then

                sDtTm = NZDate(ExecSQLScalar("SELECT TargetDate FROM tblCtcContact WHERE ContactID=" & OContactID), Date.MinValue)
                If Not CheckNothing(sDtTm, DBType.DBDate) Then
                    ' When the child has no TargetDate, it is set to the parent's TargetDate minus
                    ' the minutes after the first '|' in Misc, or minus 0 if that part is not
                    ' numeric. Example: Misc 'myself|30' with a parent at 10:00 gives 09:30.
                    sqlCmd = "UPDATE tblCtcContact SET TargetDate = DATEADD(mi,-CASE WHEN ISNUMERIC(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc))) = 1 THEN CAST(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc)) AS INTEGER) ELSE 0 END," & SQLQuotes(sDtTm, DBType.DBDateTime) & ") WHERE ContactID = " & ContactID & " AND CHARINDEX('|',Misc) > 0 AND TargetDate IS NULL"
                    ExecSQLNonQuery(sqlCmd)
                    sqlCmd = ""
                End If

                ' Only the text before the first '|' decides the attendees, compared
                ' case-insensitively. 'everyone' clones the parent's attendee rows with status F,
                ' 'myself' adds the current role, and any other value adds no attendee rows.
                FirstAttendee = LCase(Split(Misc, "|")(0))

                If FirstAttendee = "everyone" Then
                    'IF EVERYONE, then the attendees of the parent are cloned
                    sqlCmd = "INSERT INTO tblCtcContactInfo (RoleID, ContactID, ContactDate, Status, ContactedVia) " &
                                    "SELECT RoleID, " & ContactID & ", NULL, 'F', NULL " &
                                    "FROM tblCtcContactInfo WHERE ContactID=" & OContactID & ";"
                ElseIf FirstAttendee = "myself" Then
                    'IF TO = Myself, Insert into attendee myself
                    sqlCmd = "INSERT INTO tblCtcContactInfo (RoleID, ContactID, ContactDate, Status, ContactedVia) " &
                                    "VALUES (" & GetCurrentRoleID() & ", " & ContactID & ", NULL, 'F', NULL);"
                End If
            Else
                ' Cancelled Email/SMS records get no attendee rows, so nobody is counted as a
                ' recipient. All other records copy the temp attendee list.
                If Not (IsReportEmailSMS And OStatus = EventCancelledKey) Then
                    'Insert the contactinfos from the tempcontactinfo
                    sqlCmd = "INSERT INTO tblCtcContactInfo (RoleID, ContactID, ContactDate, Status, ContactedVia, Remarks) " &
                                "SELECT RoleID, " & ContactID & ", ContactDate, Status, ContactedVia, Remarks " &
                                "FROM tblCtcTempContactInfo WHERE TempCID=" & TempCID & ";"
                End If
            End If

            'Insert the contactsecurity
            sqlCmd &= " INSERT INTO tblCtcContactSecurity (ContactID, Permission, Target) " &
                        "SELECT " & ContactID & ", Permission, Target " &
                        "FROM tblCtcTempContactSecurity WHERE TempCID=" & TempCID
            ' The attendee and security inserts run in one batch, and security is copied on every
            ' path that reaches this point.
            ExecSQLNonQuery(sqlCmd)

            'Update Recipient count
            If IsReportEmailSMS Then
                ' RecCount is recomputed from the rows just inserted, because the UPDATE above
                ' counted temp rows and the Misc rules may have added a different set.
                ExecSQLNonQuery("UPDATE tblCtcContact SET RecCount=" & GetRecCnt(ContactID) & " WHERE ContactID = " & ContactID)
                UpdateContactViaCID2(ContactID, Medium, ErrMsg)
            End If

            'If there are any child records involved, then check them in as well using the correct parent id
            dt = Nothing
            ' Children are checked in before the TempDelCR below, which would otherwise delete
            ' their temp rows along with the parent's. Each child gets this ContactID as its
            ' OContactID.
            If ExecSQLDR("SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID, dt) > 0 Then
                For Each dr In dt.Rows
                    _CheckinCR2(CInt(dr("TempCID")), ContactID, ModifiedDate, ErrMsg)
                Next
            End If
            ' The closing TempDelCR runs on every path that did not exit early, including the
            ' skipped Email/SMS case.
            _CheckinCR2 = ContactID
        End If

        'Delete TempCtcInfo, TempSec and TempCR records if present..do not do a recursive check again if there are any child records
        TempDelCR(TempCID, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Copies a temp record with its temp attendees and temp security into a new temp record owned
    ''' by the current login, then copies its temp children down to MaxDepth levels. Requires Edit
    ''' on the source. Returns the new TempCID, or 0 with ErrMsg set.
    ''' </summary>
    Private Function _CopyTempCR(ByVal TempCID As Integer, ByVal OTempCID As Integer, Optional ByVal MaxDepth As Integer = 5, Optional ByVal CopyMode As CopyCRMode = CopyCRMode.All, Optional ByRef ErrMsg As String = "") As Integer
        'CopyMode determines if record being copied is filtered i.e. if mode = 1, then reset the targeted date and other things like remarks or infoid etc.
        Dim NewTempCID As Integer, sqlCmd As String, dt As Data.DataTable, dr As Data.DataRow

        If CheckTempPermission(TempCID, Permission.Edit) Then
            ' With NewFromTemplate, the planned dates and InfoID start empty and CreatedDate is
            ' set to now. ContactID is never copied, so the result always checks in as a new
            ' record.
            sqlCmd = "INSERT INTO tblCtcTempContact (ContactPerson, RoleTag, FilterCond, FilterRoleTag, " &
                        "TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, CreatedDate, RecCount, Misc, Direction, " &
                        "BCCAddress, ProjectID, Amount, OTempCID, InfoID, FileID, " &
                        "ReportID, OStatus, ActualStartDate, ActualEndDate, " &
                        "Job, EditDate, CheckoutID, Category) " &
                        "SELECT ContactPerson, RoleTag, FilterCond, FilterRoleTag, " &
                        IIf(CopyMode = CopyCRMode.All, "TargetDate, EndDate", "NULL, NULL") & ", FromAddress, Subject, Message, Medium, URL, " &
                        IIf(CopyMode = CopyCRMode.All, "CreatedDate", "GetDate()") & ", RecCount, Misc, Direction, " &
                        "BCCAddress, ProjectID, Amount, " & IIf(OTempCID > 0, OTempCID, "NULL") & ", " & IIf(CopyMode = CopyCRMode.All, "InfoID", "NULL") & ", " &
                        "FileID, ReportID, OStatus, ActualStartDate, ActualEndDate, " &
                        "Job, GETDATE(), " & GetCurrentLoginID() & ", Category FROM tblCtcTempContact WHERE TempCID=" & TempCID &
                        "; SELECT SCOPE_IDENTITY()"
            NewTempCID = NZInt(ExecSQLScalar(sqlCmd), 0)

            'Copy the relevant ContactInfo records to the new tempCID
            If NewTempCID > 0 Then
                ' NewFromTemplate rewrites c{...} creator tags in security targets to the current
                ' user name, so a template's rights follow whoever creates from it. All keeps the
                ' targets unchanged.
                sqlCmd = "INSERT INTO tblCtcTempContactInfo (TempCID, RoleID, ContactDate, Status, ContactedVia, Remarks) " &
                             "SELECT " & NewTempCID & ", RoleID, ContactDate, Status, ContactedVia, Remarks FROM tblCtcTempContactInfo " &
                             "WHERE TempCID = " & TempCID & "; " &
                            "INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) " &
                            "SELECT " & NewTempCID & ", Permission, " & IIf(CopyMode = CopyCRMode.NewFromTemplate, GenCreatorParserSQL("Target"), "Target") & " FROM tblCtcTempContactSecurity WHERE TempCID=" & TempCID
                ExecSQLNonQuery(sqlCmd)
                'If MaxDepth > 0 Then fill up child tempcontacts and toCTCinfo and S
                If MaxDepth > 0 Then
                    dt = Nothing : sqlCmd = "SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID
                    If ExecSQLDR(sqlCmd, dt) > 0 Then
                        For Each dr In dt.Rows
                            ' Children are always copied with All, so they keep their own dates,
                            ' and they are linked to the new parent through OTempCID.
                            _CopyTempCR(CInt(dr("TempCID")), NewTempCID, MaxDepth - 1, CopyCRMode.All, ErrMsg)
                        Next
                    End If
                End If
                _CopyTempCR = NewTempCID
            End If
        Else : ErrMsg &= "You do not have the correct permissions to copy this record"
        End If

    End Function

#End Region

#Region "Reminders"
    ''' <summary>
    ''' Creates a pending child temp record under ForTempCID from a template and returns its
    ''' TempCID. Nothing is saved until the parent is checked in; _CheckinCR2 then checks the
    ''' reminder in as its child. RemindWho is stored in Misc, which _CheckinCR2 reads as
    ''' who|minutes for Email and SMS.
    ''' </summary>
    Public Function NewReminder(ByVal ForTempCID As Integer, ByVal Medium As String, ByVal RemindWho As String, ByVal RemindOn As Date, ByVal ReminderMessage As String, Optional ByVal TemplateName As String = "DefaultEvent", _
                                Optional ByRef ErrMsg As String = "") As Integer
        'Create a CR for an event

        Dim NewTempCID As Integer = CheckoutNewCR(TemplateName, , ErrMsg)

        'Setup other parameters
        Dim emailAddr As String = ""
        ' For email reminders, the value emailAddr holds after this call becomes FromAddress,
        ' followed by '|' and a fixed label.
        SendMailInit2("", "", "", 0, emailAddr, "", False, "", ConnStr)

        'Setup an email reminder
        TempUpdCR(NewTempCID, ForTempCID, Medium, "Reminder", ReminderMessage, Nothing, Nothing, Nothing, Nothing, -1, RemindWho, -1, -1, -1, EventPendingKey, Nothing, Nothing, Nothing,
                  IIf(LCase(Medium) = "email", emailAddr & "|ZenmeRia Reminder", Nothing), Nothing, RemindOn, IgnoreDate, IgnoreDate, IgnoreDate, Nothing, ErrMsg)
        Return NewTempCID   'Return the TempCID - needed when you save the record.
    End Function

#End Region

#Region "Temp CR and TempInfo Table updates (Temptables, Temp CtcInfo/Sec tables as the bases)"
    ''' <summary>
    ''' Reads the editable fields of a temp record after a View check; without View it appends to
    ''' ErrMsg and returns 0.
    ''' </summary>
    Public Function TempGetCR(ByVal TempCID As Integer, ByRef dt As Data.DataTable, Optional ByRef ErrMsg As String = "") As Integer
        If CheckTempPermission(TempCID, Permission.View) = False Then
            ErrMsg &= "You do not have the correct permissions to edit this record (" & TempCID & ")"
            Exit Function
        End If
        Dim sqlCmd As String = "SELECT OTempCID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcTempContact WHERE TempCID = " & TempCID
        TempGetCR = ExecSQLDR(sqlCmd, dt)
    End Function

    ''' <summary>
    ''' Lists the direct children of a temp record, filtered by pipe-separated include and exclude
    ''' status lists. The status conditions are built first and then appended after the OTempCID
    ''' test.
    ''' </summary>
    Public Function TempGetCRsForParentCR(ByVal TempCID As Integer, ByRef dt As Data.DataTable, Optional ByVal OStatus As String = Nothing, Optional ByVal OExcludeStatus As String = Nothing, Optional ByRef ErrMsg As String = "") As Integer
        If CheckTempPermission(TempCID, Permission.View) = False Then
            ErrMsg &= "You do not have the correct permissions to edit this record (" & TempCID & ")"
            Exit Function
        End If
        Dim sqlcmd As String = "", s() As String, s2 As String, i As Integer

        If Len(OStatus) > 0 Then
            s2 = ""
            s = Split(OStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
            Next
            If Len(s2) > 0 Then sqlcmd &= " AND OStatus IN (" & Left(s2, Len(s2) - 1) & ") "
        End If

        If Len(OExcludeStatus) > 0 Then
            s2 = ""
            s = Split(OExcludeStatus, "|")
            For i = 0 To UBound(s)
                If Len(s(i)) > 0 Then s2 &= SQLQuotes(s(i), DBType.DBStringN) & ","
            Next
            If Len(s2) > 0 Then sqlcmd &= " AND OStatus NOT IN (" & Left(s2, Len(s2) - 1) & ") "
        End If


        sqlcmd = "SELECT TempCID, OTempCID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcTempContact WHERE OTempCID = " & TempCID & sqlcmd

        Return ExecSQLDR(sqlcmd, dt)
    End Function

    ''' <summary>
    ''' Joins attendee rows to roles and persons to get display names. The TempContactInfoID column
    ''' is the key that the update and delete functions below take.
    ''' </summary>
    Public Function TempGetCRCtcInfo(ByVal TempCID As Integer, ByRef dt As Data.DataTable, Optional ByRef ErrMsg As String = "") As Integer
        If CheckTempPermission(TempCID, Permission.View) = False Then
            ErrMsg &= "You do not have the correct permissions to view this record (" & TempCID & ")"
            Exit Function
        End If
        Dim sqlCmd As String = "SELECT dbo.tblCtcTempContactInfo.TempContactInfoID, dbo.tblCtcPersons.DisplayName, dbo.tblCtcRoles.RoleID, " &
                "dbo.tblCtcRoles.Organisation, dbo.tblCtcRoles.Department, dbo.tblCtcRoles.Designation " &
                "FROM dbo.tblCtcTempContactInfo INNER JOIN dbo.tblCtcRoles ON dbo.tblCtcTempContactInfo.RoleID = dbo.tblCtcRoles.RoleID " &
                "INNER JOIN dbo.tblCtcPersons ON dbo.tblCtcRoles.PersonID = dbo.tblCtcPersons.PersonID WHERE TempCID = " & TempCID
        Return ExecSQLDR(sqlCmd, dt)
    End Function

    ''' <summary>
    ''' Event edit: only the subject, message, dates, category, project, job and InfoID change. The
    ''' actual dates get IgnoreDate and the numeric fields get -1, which TempUpdCR skips. An InfoID
    ''' below 1 is turned into -1 so that it is skipped too.
    ''' </summary>
    Public Function TempUpdEventR(ByVal TempCID As Integer, ByVal Subject As String, ByVal Message As String, ByVal TargetDate As Date, ByVal EndDate As Date, ByVal Category As String, ByVal ProjectID As String, ByVal Job As String, ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return TempUpdCR(TempCID, -1, Medium:=Nothing, Subject:=Subject, Message:=Message, URL:=Nothing, Direction:=Nothing, ProjectID:=ProjectID, Job:=Job, Amount:=-1, Misc:=Nothing, InfoID:=IIf(InfoID < 1, -1, InfoID), FileID:=-1, ReportID:=-1, OStatus:=Nothing, RoleTag:=Nothing,
                     FilterCond:=Nothing, FilterRoleTag:=Nothing, FromAddress:=Nothing, BCCAddress:=Nothing, TargetDate:=TargetDate, EndDate:=EndDate,
                     ActualStartDate:=IgnoreDate, ActualEndDate:=IgnoreDate, Category:=Category, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Task edit: BeginOnDate and DueDate map to TargetDate and EndDate, while Status and the
    ''' actual dates are written as given.
    ''' </summary>
    Public Function TempUpdTaskR(ByVal TempCID As Integer, ByVal Subject As String, ByVal Message As String, ByVal BeginOnDate As Date, ByVal DueDate As Date, ByVal Category As String, ByVal ProjectID As String, ByVal Job As String, ByVal Status As String, ByVal ActualStartDate As Date, ByVal ActualEndDate As Date, ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return TempUpdCR(TempCID, -1, Medium:=Nothing, Subject:=Subject, Message:=Message, URL:=Nothing, Direction:=Nothing, ProjectID:=ProjectID, Job:=Job, Amount:=-1, Misc:=Nothing, InfoID:=IIf(InfoID < 1, -1, InfoID), FileID:=-1, ReportID:=-1, OStatus:=Status, RoleTag:=Nothing,
                     FilterCond:=Nothing, FilterRoleTag:=Nothing, FromAddress:=Nothing, BCCAddress:=Nothing, TargetDate:=BeginOnDate, EndDate:=DueDate,
                     ActualStartDate:=ActualStartDate, ActualEndDate:=ActualEndDate, Category:=Category, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Builds one UPDATE for tblCtcTempContact from the values the caller did not mark as ignored,
    ''' and returns True when a row changed. Edit permission on the temp record is required.
    ''' </summary>
    Public Function TempUpdCR(ByVal TempCID As Integer, ByVal OTempCID As Integer, ByVal Medium As String, ByVal Subject As String, ByVal Message As String, ByVal URL As String, ByVal Direction As String, ByVal ProjectID As String, ByVal Job As String, ByVal Amount As Double, ByVal Misc As String, ByVal InfoID As Integer, ByVal FileID As Integer, ByVal ReportID As Integer, ByVal OStatus As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, ByVal FromAddress As String, ByVal BCCAddress As String,
                     ByVal TargetDate As Date, ByVal EndDate As Date, ByVal ActualStartDate As Date, ByVal ActualEndDate As Date, ByVal Category As String, Optional ByRef ErrMsg As String = "", Optional ByVal IgnoreIntVal As Integer = -1, Optional ByVal IgnoreDateVal As Date = IgnoreDate) As Boolean
        Dim s As String, sqlCmd As String

        If CheckTempPermission(TempCID, Permission.Edit) = False Then
            ErrMsg &= "You do not have the correct permissions to edit this record (" & TempCID & ")"
            Exit Function
        End If

        s = ""
        ' Numeric IDs are written only when they differ from IgnoreIntVal and are positive, so 0
        ' or -1 leaves the stored ID unchanged. Amount is compared only with IgnoreIntVal, so an
        ' Amount of 0 is written.
        If OTempCID <> IgnoreIntVal And OTempCID > 0 Then AddUpdField(s, OTempCID, "OTempCID", DBType.DBNumeric, False)
        AddUpdField(s, Medium, "Medium", DBType.DBStringN, True)
        AddUpdField(s, Subject, "Subject", DBType.DBStringN, True)
        AddUpdField(s, Message, "Message", DBType.DBStringN, True)
        AddUpdField(s, URL, "URL", DBType.DBStringN, True)
        AddUpdField(s, Direction, "Direction", DBType.DBStringN, True)
        AddUpdField(s, ProjectID, "ProjectID", DBType.DBStringN, True)
        AddUpdField(s, Job, "Job", DBType.DBStringN, True)
        If Amount <> IgnoreIntVal Then AddUpdField(s, Amount, "Amount", DBType.DBNumeric, False)
        AddUpdField(s, Misc, "Misc", DBType.DBStringN, True)
        If InfoID <> IgnoreIntVal And InfoID > 0 Then AddUpdField(s, InfoID, "InfoID", DBType.DBNumeric, False)
        If FileID <> IgnoreIntVal And FileID > 0 Then AddUpdField(s, FileID, "FileID", DBType.DBNumeric, False)
        If ReportID <> IgnoreIntVal And ReportID > 0 Then AddUpdField(s, ReportID, "ReportID", DBType.DBNumeric, False)
        AddUpdField(s, OStatus, "OStatus", DBType.DBStringN, True)
        AddUpdField(s, RoleTag, "RoleTag", DBType.DBStringN, True)
        AddUpdField(s, FilterCond, "FilterCond", DBType.DBStringN, True)
        AddUpdField(s, FilterRoleTag, "FilterRoleTag", DBType.DBStringN, True)
        AddUpdField(s, FromAddress, "FromAddress", DBType.DBStringN, True)
        AddUpdField(s, BCCAddress, "BCCAddress", DBType.DBStringN, True)

        ' A date equal to IgnoreDateVal is left unchanged. Any other value, including Nothing, is
        ' handed to AddUpdField.
        If TargetDate <> IgnoreDateVal Then AddUpdField(s, TargetDate, "TargetDate", DBType.DBDateTime, True)
        If EndDate <> IgnoreDateVal Then AddUpdField(s, EndDate, "EndDate", DBType.DBDateTime, True)
        If ActualStartDate <> IgnoreDateVal Then AddUpdField(s, ActualStartDate, "ActualStartDate", DBType.DBDateTime, True)
        If ActualEndDate <> IgnoreDateVal Then AddUpdField(s, ActualEndDate, "ActualEndDate", DBType.DBDateTime, True)
        AddUpdField(s, Category, "Category", DBType.DBStringN, True)

        ' If AddUpdField added nothing, no UPDATE runs and the function returns False.
        If Len(s) > 0 Then
            sqlCmd = "UPDATE tblCtcTempContact SET " & s & " WHERE TempCID=" & TempCID
            TempUpdCR = (ExecSQLNonQuery(sqlCmd) > 0)
        End If
    End Function

    ''' <summary>
    ''' Cancels a temp record tree: children first, depth-first down to MaxDepth levels, then this
    ''' record. The first child that fails stops the walk and returns False, and any children
    ''' already cancelled stay cancelled. Records are marked with the key looked up for 'Cancelled',
    ''' not deleted.
    ''' </summary>
    Public Function TempCancelCR(ByVal TempCID As Integer, Optional ByVal MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlcmd As String, dt As Data.DataTable, dr As Data.DataRow, ChildID As Integer

        If CheckTempPermission(TempCID, Permission.Edit) = False Then
            ErrMsg &= "You do not have the correct permissions to delete this record (" & TempCID & ")"
            Exit Function
        End If

        If MaxDepth > 0 Then
            dt = Nothing : sqlcmd = "SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID
            If ExecSQLDR(sqlcmd, dt) > 0 Then
                For Each dr In dt.Rows
                    ChildID = CInt(dr("TempCID"))
                    If Not TempCancelCR(ChildID, MaxDepth - 1, ErrMsg) Then Exit Function
                Next
            End If
        End If

        'Update the record OStatus to CXL
        sqlcmd = "UPDATE tblCtcTempContact SET OStatus = " & SQLQuotes(EventCancelledKey, DBType.DBStringN) & " WHERE TempCID=" & TempCID
        TempCancelCR = (ExecSQLNonQuery(sqlcmd) > 0)
    End Function

    ''' <summary>
    ''' Deletes a temp record after deleting its children bottom-up, down to MaxDepth levels; a
    ''' failed child stops the walk with False. These statements delete only tblCtcTempContact rows.
    ''' </summary>
    Public Function TempDelCR(ByVal TempCID As Integer, Optional ByVal MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlcmd As String, dt As Data.DataTable, dr As Data.DataRow, ChildID As Integer

        If CheckTempPermission(TempCID, Permission.Edit) = False Then
            ErrMsg &= "You do not have the correct permissions to delete this record (" & TempCID & ")"
            Exit Function
        End If

        If MaxDepth > 0 Then
            dt = Nothing : sqlcmd = "SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID
            If ExecSQLDR(sqlcmd, dt) > 0 Then
                For Each dr In dt.Rows
                    ChildID = CInt(dr("TempCID"))
                    If Not TempDelCR(ChildID, MaxDepth - 1, ErrMsg) Then Exit Function
                Next
            End If
        End If

        sqlcmd = "DELETE FROM tblCtcTempContact WHERE TempCID=" & TempCID
        TempDelCR = (ExecSQLNonQuery(sqlcmd) > 0)
    End Function
#End Region

#Region "Temp ctcInfo (Participation list) table maintenance functions"
    ''' <summary>
    ''' Returns the new TempContactInfoID, or 0 when TempCID is missing or the caller lacks
    ''' Edit on it.
    ''' </summary>
    Public Function TempAddCtcInfoCR(ByVal TempCID As Integer, ByVal RoleID As Integer, ByVal ContactDate As Date, ByVal ContactedVia As String, ByVal Remarks As String, ByVal Status As String, Optional ByRef ErrMsg As String = "") As Integer
        Dim Fld As String, Values As String, sqlCmd As String

        If TempCID <= 0 Then
            ErrMsg &= "TempCID is a required field"
            Exit Function
        End If

        If CheckTempPermission(TempCID, Permission.Edit) = False Then
            ErrMsg &= "You do not have the correct permissions to edit this record"
            Exit Function
        End If

        ' The field list and value list grow together, so column and value positions always line
        ' up. The string fields use size-specific DBType values.
        Fld = "" : Values = ""
        AddInsertField(Fld, Values, TempCID, "TempCID", DBType.DBNumeric)
        AddInsertField(Fld, Values, RoleID, "RoleID", DBType.DBNumeric)
        AddInsertField(Fld, Values, ContactDate, "ContactDate", DBType.DBDateTime)
        AddInsertField(Fld, Values, ContactedVia, "ContactedVia", DBType.DBStringN150)
        AddInsertField(Fld, Values, Remarks, "Remarks", DBType.DBStringN255)
        AddInsertField(Fld, Values, Status, "Status", DBType.DBStringN20)

        If Len(Fld) > 0 Then
            sqlCmd = "INSERT INTO tblCtcTempContactInfo (" & Fld & ") VALUES (" & Values & "); SELECT SCOPE_IDENTITY() AS TempCIID"
            TempAddCtcInfoCR = NZInt(ExecSQLScalar(sqlCmd), 0)
        End If
    End Function

    ''' <summary>
    ''' Checks Edit through the attendee row's temp record, then writes all five columns; RoleID is
    ''' always written.
    ''' </summary>
    Public Function TempUpdCtcInfoCR(ByVal TempCtcInfoID As Integer, ByVal RoleID As Integer, ByVal ContactDate As Date, ByVal ContactedVia As String, ByVal Remarks As String, ByVal Status As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim s As String, sqlCmd As String

        If CheckTempCtcInfoPermission(TempCtcInfoID, Permission.Edit) = False Then
            ErrMsg &= "You do not have the correct permissions to edit this record"
            Exit Function
        End If

        s = ""
        AddUpdField(s, RoleID, "RoleID", DBType.DBNumeric, False)
        AddUpdField(s, ContactDate, "ContactDate", DBType.DBDateTime, True)
        AddUpdField(s, ContactedVia, "ContactedVia", DBType.DBStringN, True)
        AddUpdField(s, Remarks, "Remarks", DBType.DBStringN, True)
        AddUpdField(s, Status, "Status", DBType.DBStringN, True)

        If Len(s) > 0 Then
            sqlCmd = "UPDATE tblCtcTempContactInfo SET " & s & " WHERE TempContactInfoID=" & TempCtcInfoID
            TempUpdCtcInfoCR = (ExecSQLNonQuery(sqlCmd) > 0)
        End If
    End Function

    ''' <summary>
    ''' Deletes one attendee row after the same check through its temp record.
    ''' </summary>
    Public Function TempDelCtcInfoCR(ByVal TempCtcInfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlCmd As String

        If CheckTempCtcInfoPermission(TempCtcInfoID, Permission.Edit) = False Then
            ErrMsg &= "You do not have the correct permissions to delete this record"
            Exit Function
        End If

        sqlCmd = "DELETE FROM tblCtcTempContactInfo WHERE TempContactInfoID=" & TempCtcInfoID
        TempDelCtcInfoCR = (ExecSQLNonQuery(sqlCmd) > 0)
    End Function
#End Region

#Region "Temp security table maintenance functions"
    ''' <summary>
    ''' With InclSecDescription, rows are joined to the Permission lookup category to get a
    ''' Description, and lookup key 3 is left out. Otherwise the raw Permission and Target are
    ''' returned. Both forms sort by Permission.
    ''' </summary>
    Public Function GetTempSecurity(ByVal TempCID As Integer, ByRef DT As Data.DataTable, Optional ByVal InclSecDescription As Boolean = False) As Integer
        Dim sqlCmd As String = IIf(InclSecDescription, "SELECT Description, Permission, Target" & _
                                                       " FROM tblCtcTempContactSecurity cts INNER JOIN tblCtcLookup cl ON LookupKey = Permission WHERE LookupCat = 'Permission' AND LookupKey <> 3 AND TempCID=" & TempCID & " ORDER BY Permission", _
                                    "SELECT Permission, Target FROM tblCtcTempContactSecurity" &
                                    " WHERE TempCID=" & TempCID & " ORDER BY Permission")

        Return ExecSQLDR(sqlCmd, DT)
    End Function

    ''' <summary>
    ''' Updates the target for one permission and inserts a row when none was updated. The Security
    ''' right on TempCID is required.
    ''' </summary>
    Public Function TempSecurityUpdate(ByVal TempCID As Integer, ByVal Permission As Permission, ByVal Target As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlCmd As String
        If CheckTempPermission(TempCID, Permission.Security) Then
            sqlCmd = "UPDATE tblCtcTempContactSecurity SET Target=" & SQLQuotes(Target, DBType.DBStringN) & " WHERE TempCID=" & TempCID & " AND Permission=" & Permission
            If ExecSQLNonQuery(sqlCmd) > 0 Then
                TempSecurityUpdate = True
            Else
                TempSecurityUpdate = TempSecurityInsert(TempCID, Permission, Target, ErrMsg)
            End If
        Else
            ErrMsg &= "You do not have enough security privileges to change security."
        End If
    End Function

    ''' <summary>
    ''' Inserts one security row. TempSecurityUpdate calls it only after its UPDATE touched no row.
    ''' </summary>
    Friend Function TempSecurityInsert(ByVal TempCID As Integer, ByVal Permission As Permission, ByVal Target As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlCmd As String
        If CheckTempPermission(TempCID, Permission.Security) Then
            sqlCmd = "INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) VALUES (" & TempCID & ", " & Permission & ", " & SQLQuotes(Target, DBType.DBStringN) & ")"
            If ExecSQLNonQuery(sqlCmd) > 0 Then TempSecurityInsert = True
        Else
            ErrMsg &= "You do not have enough security privileges to change security."
        End If
    End Function

    ''' <summary>
    ''' Copies security targets from one temp record to another by matching Permission, rewriting
    ''' c{...} creator tags to the current user along the way. Only permissions the destination
    ''' already has are updated: CloneAll covers all of them, otherwise only the given Permission.
    ''' Security rights are needed on both records.
    ''' </summary>
    Friend Function TempCloneSecurity(ByVal FromTempCID As Integer, ByVal ToTempCID As Integer, ByVal Permission As Permission, Optional ByVal CloneAll As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlCmd As String
        If CheckTempPermission(FromTempCID, Permission.Security) And CheckTempPermission(ToTempCID, Permission.Security) Then
            sqlCmd = "UPDATE tctcs SET tctcs.Target = " & GenCreatorParserSQL("tctcsF.Target") & " FROM tblCtcTempContactSecurity tctcs " &
                "INNER JOIN tblCtcTempContactSecurity tctcsF ON tctcs.Permission = tctcsF.Permission " &
                "WHERE tctcsF.TempCID = " & FromTempCID & " AND tctcs.TempCID = " & ToTempCID &
                IIf(CloneAll, "", " AND tctcs.Permission = " & Permission)
            If ExecSQLNonQuery(sqlCmd) > 0 Then TempCloneSecurity = True
        Else
            ErrMsg &= "You do not have enough security privileges to change security."
        End If
    End Function
#End Region

#Region "Other temp CR info getting functions"
    ''' <summary>
    ''' GROUP BY with HAVING gives the count for one temp record. A record with no attendee rows
    ''' produces no group, so the result is 0.
    ''' </summary>
    Private Function GetTempRecCnt(ByVal TempCID As Integer) As Integer
        Dim sqlCmd As String = "SELECT COUNT(TempContactInfoID) AS RecCnt FROM tblCtcTempContactInfo GROUP BY TempCID HAVING TempCID=" & TempCID
        GetTempRecCnt = NZInt(ExecSQLScalar(sqlCmd), 0)
    End Function

    ''' <summary>
    ''' Checks the exact RoleID only, unlike IsParticipant, which matches any role of the same
    ''' person.
    ''' </summary>
    Public Function TempIsRoleReminded(ByVal TempCID As Integer, ByVal RoleID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlCmd As String = "SELECT TOP 1 RoleID FROM tblCtcTempContactInfo WHERE TempCID = " & TempCID & " AND RoleID = " & RoleID
        TempIsRoleReminded = NZInt(ExecSQLScalar(sqlCmd), 0) > 0
    End Function

    ''' <summary>
    ''' The role condition comes from GetRolecipientString2 for the given login, so any role that
    ''' condition selects counts.
    ''' </summary>
    Public Function TempIsLoginIDReminded(ByVal TempCID As Integer, ByVal LoginID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Dim sqlCmd As String = "SELECT TOP 1 RoleID FROM tblCtcTempContactInfo WHERE TempCID = " & TempCID & " AND " & GetRolecipientString2(LoginID, -1)
        TempIsLoginIDReminded = NZInt(ExecSQLScalar(sqlCmd), 0) > 0
    End Function

#End Region

#Region "CR info getting functions (Contact as the base source)"

    ''' <summary>
    ''' Returns the status of the saved record, not of any temp copy. An empty string with ErrMsg
    ''' set means the caller lacks View permission.
    ''' </summary>
    Public Function GetCRStatus(ByVal CID As Integer, Optional ByRef ErrMsg As String = "") As String
        'Only used if record is checked out and record object is not 'handy'. E.g. use GetCRStatus(record.contactid)
        Dim sqlCmd As String = ""
        If CheckPermission(CID, Permission.View) = False Then
            ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
            Return ""
        End If
        sqlCmd = "SELECT OStatus FROM tblCtcContact WHERE ContactID = " & CID
        Return ExecSQLScalar(sqlCmd)
    End Function

    ''' <summary>
    ''' Reads the saved record after CheckPermission for View; otherwise it appends to ErrMsg and
    ''' returns 0.
    ''' </summary>
    Public Function GetCR(ByVal CID As Integer, ByRef dt As Data.DataTable, Optional ByRef ErrMsg As String = "") As Integer
        If CheckPermission(CID, Permission.View) = False Then
            ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
            Exit Function
        End If
        Dim sqlCmd As String
        sqlCmd = "SELECT ContactID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcContact WHERE ContactID = " & CID
        GetCR = ExecSQLDR(sqlCmd, dt)
    End Function

    ''' <summary>
    ''' Lists saved child records by OContactID. The View check is made on the parent only.
    ''' </summary>
    Public Function GetCRsForParentCR(ByVal CID As Integer, ByRef dt As Data.DataTable, Optional ByRef ErrMsg As String = "") As Integer
        If CheckPermission(CID, Permission.View) = False Then
            ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
            Exit Function
        End If
        Dim sqlCmd As String
        sqlCmd = "SELECT ContactID, OContactID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcContact WHERE OContactID = " & CID
        GetCRsForParentCR = ExecSQLDR(sqlCmd, dt)
    End Function

    ''' <summary>
    ''' Attendee list of a saved record with person display names; the saved-record counterpart of
    ''' TempGetCRCtcInfo.
    ''' </summary>
    Public Function GetCRCtcInfo(ByVal CID As Integer, ByRef dt As Data.DataTable, Optional ByRef ErrMsg As String = "") As Integer
        If CheckPermission(CID, Permission.View) = False Then
            ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
            Exit Function
        End If
        Dim sqlCmd As String = "SELECT dbo.tblCtcContactInfo.ContactInfoID, dbo.tblCtcPersons.DisplayName, dbo.tblCtcRoles.RoleID, " & _
                "dbo.tblCtcRoles.Organisation, dbo.tblCtcRoles.Department, dbo.tblCtcRoles.Designation " & _
                "FROM dbo.tblCtcContactInfo INNER JOIN dbo.tblCtcRoles ON dbo.tblCtcContactInfo.RoleID = dbo.tblCtcRoles.RoleID " & _
                "INNER JOIN dbo.tblCtcPersons ON dbo.tblCtcRoles.PersonID = dbo.tblCtcPersons.PersonID WHERE ContactID = " & CID
        Return ExecSQLDR(sqlCmd, dt)
    End Function

    ''' <summary>
    ''' Saved-record counterpart of GetTempSecurity, with the same two forms and the same sort.
    ''' </summary>
    Public Function GetSecurity(ByVal CID As Integer, ByRef DT As Data.DataTable, Optional ByVal InclSecDescription As Boolean = False) As Integer
        Dim sqlCmd As String = IIf(InclSecDescription, "SELECT Description, Permission, Target" & _
                                                       " FROM tblCtcContactSecurity cts INNER JOIN tblCtcLookup cl ON LookupKey = Permission WHERE LookupCat = 'Permission' AND LookupKey <> 3 AND ContactID=" & CID & " ORDER BY Permission", _
                                    "SELECT Permission, Target FROM tblCtcContactSecurity" &
                                    " WHERE ContactID=" & CID & " ORDER BY Permission")
        Return ExecSQLDR(sqlCmd, DT)
    End Function

    ''' <summary>
    ''' Counts the attendee rows of a saved record; used to refresh RecCount after Email/SMS
    ''' checkins.
    ''' </summary>
    Private Function GetRecCnt(ByVal CID As Integer) As Integer
        Dim sqlCmd As String = "SELECT COUNT(ContactInfoID) AS RecCnt FROM tblCtcContactInfo GROUP BY ContactID HAVING ContactID=" & CID
        GetRecCnt = NZInt(ExecSQLScalar(sqlCmd), 0)
    End Function

#End Region

#Region "Category-related"

    Public Function GetCategoriesForScope(ByVal Scope As String, ByRef dt As Data.DataTable) As Int16
        Dim sqlCmd As String, RetCnt As Int16

        'Genetate the SQL
        sqlCmd = "SELECT CategoryID, Category, TabCaption, RelativeURL, SortOrder FROM tblCtcCategories WHERE Scope = " & SQLQuotes(Scope, DBType.DBStringN) & " ORDER BY SortOrder, Category"

        'Return Cat Data Reader
        RetCnt = ExecSQLDR(sqlCmd, dt)

        'Return # of categories found
        GetCategoriesForScope = RetCnt
    End Function

    ''' <summary>
    ''' Same query as GetCategoriesForScope without the Scope condition.
    ''' </summary>
    Public Function GetAllCategories(ByRef dt As Data.DataTable) As Int16
        Dim sqlCmd As String, RetCnt As Int16

        'Genetate the SQL
        sqlCmd = "SELECT CategoryID, Category, TabCaption, RelativeURL, SortOrder FROM tblCtcCategories ORDER BY SortOrder, Category"

        'Return Cat Data Reader
        RetCnt = ExecSQLDR(sqlCmd, dt)

        'Return # of categories found
        GetAllCategories = RetCnt
    End Function

#End Region

#Region "Calendar CheckOut Record server-side cache edit functions"
    ''' <summary>
    ''' True while the lock end time stored by FlagAsAccessed lies in the future. A missing entry
    ''' gives Date.MinValue and therefore False.
    ''' </summary>
    Friend Function CheckIfStillAccessed(ByVal ContactID As Integer) As Boolean
        CheckIfStillAccessed = (Now() < NZDate(HttpContext.Current.Cache("CtcRecLock" & ContactID.ToString), Date.MinValue))
    End Function
    Friend Sub FlagAsAccessed(ByVal ContactID As Integer)
        Dim ExpireDate As Date = Date.Now.AddMilliseconds(RecordLockDurationMSecs)

        ' The cached value is the lock's end time. The entry has an absolute expiration one minute
        ' later and no sliding expiration, so reads never extend it, and CheckIfStillAccessed
        ' stops honouring the lock before the entry is evicted. Example: with the default 300000
        ' ms, the lock ends 5 minutes after checkout and the entry is removed after 6.
        HttpContext.Current.Cache.Insert("CtcRecLock" & ContactID.ToString, ExpireDate, Nothing, DateAdd(DateInterval.Minute, 1, ExpireDate), TimeSpan.Zero)
        'Release this record from server-cache if the user does not release the record on manner
    End Sub
    ''' <summary>
    ''' Removes the lock immediately, so another login can take over the record without waiting for
    ''' it to expire.
    ''' </summary>
    Friend Sub UnflagAsAccessed(ByVal ContactID As Integer)
        HttpContext.Current.Cache.Remove("CtcRecLock" & ContactID.ToString)
    End Sub

#End Region

#Region "Simplified CTC Info functions"
    ''' <summary>
    ''' Adds one attendee row to a temp record with no date, channel, remarks or status.
    ''' </summary>
    Public Function AddAttendee(ByVal TempCID As Integer, ByVal RoleID As Integer, Optional ByVal ErrMsg As String = "") As Integer
        Return TempAddCtcInfoCR(TempCID, RoleID, Nothing, Nothing, Nothing, Nothing, ErrMsg)
    End Function

    ''' <summary>
    ''' Rows are added as given, without a duplicate check. The same RoleID twice makes two attendee
    ''' rows and counts twice in RecCount. Returns the number of rows added.
    ''' </summary>
    Public Function AddAttendees(ByVal TempCID As Integer, ByVal dt As Data.DataTable, Optional ByRef ErrMsg As String = "") As Integer
        If dt Is Nothing Then Return 0

        Dim i As Integer

        For i = 0 To dt.Rows.Count - 1
            ' A row whose RoleID is NULL is passed as 0, and only inserts that return a positive
            ' id are counted.
            If TempAddCtcInfoCR(TempCID, NZInt(dt.Rows(i)("RoleID"), 0), Nothing, Nothing, Nothing, Nothing, ErrMsg) > 0 Then AddAttendees += 1
        Next
    End Function

    ''' <summary>
    ''' Returns the current role, creating one if it is missing. A login with no person gets a new
    ''' person and role; otherwise a role is created for the existing person. The role is read again
    ''' afterwards; if it is still below 1, the failure and ErrMsg are logged and the value is
    ''' returned as it is.
    ''' </summary>
    Friend Function EnsureCurUserHasRole(Optional ByRef ErrMsg As String = "") As Integer
        EnsureCurUserHasRole = GetCurrentRoleID()
        If EnsureCurUserHasRole < 1 Then
            Dim PersonID As Integer = GetCurrentPersonID()
            If PersonID < 1 Then
                CreatePersonRoleContact2("", "", "", "", "", GetCurrentDispName, "", "", "", "", "", GetCurrentLoginID(), "Default", "", "", "", "", "", "", "", "", "", "", "", "", ErrMsg:=ErrMsg)
            Else : CreateRoleContact2(PersonID, ErrMsg:=ErrMsg)
            End If
            EnsureCurUserHasRole = GetCurrentRoleID()
            If EnsureCurUserHasRole < 1 Then ModuleLog("Unable to create user's roleID for calendar. Reason from iContact: " & ErrMsg, SeverityLvl.ErrorNotify)
        End If
    End Function

    ''' <summary>
    ''' Role id of the shared calendar, stored as text in the MyCommonCalendar lookup; 0 when the
    ''' row is missing.
    ''' </summary>
    Friend Function getCommonCalenderRoleID() As Integer
        Dim sqlCmd As String = "SELECT Description FROM tblCtcLookup WHERE LookupCat=N'MyCommonCalendar' AND LookupKey=N'RoleID'"
        getCommonCalenderRoleID = NZInt(ExecSQLScalar(sqlCmd), 0)
    End Function

#End Region

#Region "Initialize and other Calendar-control code helpers"

    ''' <summary>
    ''' Reads the connection string from configuration into ConnStr and loads the full-day times.
    ''' Call it before anything that depends on ConnStr, FullDayStartTime or FullDayEndTime.
    ''' </summary>
    Friend Function InitApp() As String
        ConnStr = NZStr(System.Configuration.ConfigurationManager.ConnectionStrings("CydeVio").ConnectionString, "") '12 July 2016 - Updated conn str code
        InitApp = ConnStr
        FullDayStartTime = GetFullDayStartTime()
        FullDayEndTime = GetFullDayEndTime()
    End Function

    ''' <summary>
    ''' Returns the first lookup key in the Status category whose description matches; used to set
    ''' the module's status-key fields.
    ''' </summary>
    Private Function GetStatusKey(ByVal Description As String) As String
        Dim sqlCmd As String = "SELECT TOP 1 LookupKey FROM tblCtcLookup WHERE LookupCat = 'Status' AND Description = " & SQLQuotes(Description, DBType.DBStringN)
        GetStatusKey = ExecSQLScalar(sqlCmd)
    End Function

    Private Function GetRecordLockDurationInMSecs() As Integer
        Const Desc As String = "LockDuration"
        Dim sqlCmd As String = "SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat = 'CalendarConfig' AND LookupKey = '" & Desc & "'"
        GetRecordLockDurationInMSecs = NZInt(ExecSQLScalar(sqlCmd), 0)
        ' A result of 0, whether from a missing row or a stored 0, falls back to 300000 ms.
        GetRecordLockDurationInMSecs = CInt(IIf(GetRecordLockDurationInMSecs = 0, 5 * 60 * 1000, GetRecordLockDurationInMSecs))        'Default duration = 5 mins
    End Function

    ''' <summary>
    ''' Returns the stored time when it parses as a date. Otherwise it inserts a '00:00' row and
    ''' returns the default Date, whose time of day is also midnight, so both paths give the same
    ''' time.
    ''' </summary>
    Public Function GetFullDayStartTime() As Date
        Dim sqlCmd As String = "SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat=N'CalendarConfig' AND LookupKey=N'FullDayStartTime'"
        Dim s As String = NZStr(ExecSQLScalar(sqlCmd), "")
        If Len(s) > 0 And IsDate(s) Then Return CDate(s)

        'Otherwise the time is not present. Let's insert a midnight full day start time
        ExecSQLNonQuery("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (N'CalendarConfig', N'FullDayStartTime', N'00:00')")
    End Function

    ''' <summary>
    ''' Same pattern with 23:59; the fallback value returned matches the value inserted.
    ''' </summary>
    Public Function GetFullDayEndTime() As Date
        Dim sqlCmd As String = "SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat=N'CalendarConfig' AND LookupKey=N'FullDayEndTime'"
        Dim s As String = NZStr(ExecSQLScalar(sqlCmd), "")
        If Len(s) > 0 And IsDate(s) Then Return CDate(s)

        'Otherwise the time is not present. Let's insert a midnight full day end time
        GetFullDayEndTime = #11:59:00 PM#
        ExecSQLNonQuery("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (N'CalendarConfig', N'FullDayEndTime', N'23:59')")
    End Function

    ''' <summary>
    ''' Selects Value in a list control, inserting it when it is absent. Setting SelectedValue to a
    ''' value that is not in the list throws. The handler acts only when Err.Number is 5 and
    ''' AddIfNotPresent is set; any other error ends the Sub without action.
    ''' </summary>
    Friend Sub AssignDDLValue(ByVal Value As Object, ByRef DDL As ListControl, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Text As String = "", Optional ByVal Index As Integer = 0)
        On Error GoTo L0
        DDL.SelectedValue = NZStr(Value, "")
        Exit Sub
L0:
        If AddIfNotPresent Then
            Select Case Err.Number
                Case 5
                    ' Index is clamped to the range 0 to Items.Count, so an out-of-range index
                    ' appends. Example: Index 10 with 3 items inserts at position 3. The item text
                    ' defaults to the value.
                    Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
                    DDL.Items.Insert(Index, New ListItem(IIf(Len(Text) > 0, Text, NZStr(Value, "")), NZStr(Value, "")))
                    DDL.SelectedIndex = Index
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Format info with a space as the date separator and the pattern d MM yyyy: day without a
    ''' leading zero, two-digit month and four-digit year.
    ''' </summary>
    Friend Function GetDTFI() As System.Globalization.DateTimeFormatInfo
        Dim dateTimeInfo As New System.Globalization.DateTimeFormatInfo()
        dateTimeInfo.DateSeparator = " "
        dateTimeInfo.ShortDatePattern = "d MM yyyy"
        Return dateTimeInfo
    End Function

    Friend Function GenTargetSpecialTagParserSQL(ByVal Fieldname As String, ByVal PrefixPattern As String, ByVal SuffixPattern As String) As String
        'Change into @fld case if this is already a field and not a value. Will also change anything found in the field as a RoleTag after PrefixPattern and before SuffixPattern
        'E.g. PrefixPattern = 's|' and SuffixPattern = '|'. If dataset has the f = 's|myself|' then the  result = 's|User Smith|'. In this case, RoleTags can be standard 'user' or 'myself' in the dataset, but with an 's|' in front.
        GenTargetSpecialTagParserSQL = Replace(" CASE WHEN CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & ", @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & ", @fld), CHARINDEX(" & SQLQuotes(SuffixPattern, DBType.DBStringN) & ", SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & ", @fld), LEN(@fld)))), " & SQLQuotes(PrefixPattern & GetCurrentUserName() & SuffixPattern, DBType.DBStringN) & ")  ELSE @fld END", "@fld", Fieldname)
    End Function

    ''' <summary>
    ''' Example: for a Target of 'x c{anyone} y', 'c{' is found at position 3 and the first '}' lies
    ''' 9 characters into the rest, so 'c{anyone}' is replaced by c{ plus the current user name plus
    ''' }. Targets without 'c{' are returned unchanged.
    ''' </summary>
    Friend Function GenCreatorParserSQL(ByVal Fieldname As String) As String
        'Change into @fld case if this is already a field and not a value. Will also change anything found in the field as a creator tag between 'c{' and '}'
        GenCreatorParserSQL = Replace(" CASE WHEN CHARINDEX('c{', @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX('c{', @fld), CHARINDEX('}', SUBSTRING(@fld, CHARINDEX('c{', @fld), LEN(@fld)))), " & SQLQuotes("c{" & GetCurrentUserName() & "}", DBType.DBStringN) & ") ELSE @fld END ", "@fld", Fieldname)
    End Function

    ''' <summary>
    ''' Adds hover handlers to each grid row and registers the matching highlight script once per
    ''' page under the key hiLiteDgRow. The script appends ' hgh ' to the row's class on hover and
    ''' removes it on exit, so the page needs a CSS rule for hgh.
    ''' </summary>
    Friend Sub HighlightRowOnHover(ByVal pg As Page, Optional ByVal dg As DataGrid = Nothing)
        If dg IsNot Nothing Then
            Dim itm As DataGridItem
            For Each itm In dg.Items
                itm.Attributes.Add("onMouseOver", "highlight(this, 1)")
                itm.Attributes.Add("onMouseOut", "highlight(this, 0)")
            Next
        End If
        If Not pg.ClientScript.IsClientScriptBlockRegistered("hiLiteDgRow") Then
            pg.ClientScript.RegisterClientScriptBlock(GetType(String), "hiLiteDgRow", "<script>function highlight(elrw, flag) { elrw.className = (flag == 1) ? elrw.className + ' hgh ' : elrw.className.replace(' hgh ','') } </script>")
        End If
    End Sub

#End Region
End Module
