Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports ClosedXML.Excel
Public Module modSupport
    Friend DTFI As System.Globalization.DateTimeFormatInfo = GetDTFI()
    Friend DateFormat As String = "d MM yyyy"
    Private DebugLevel As Integer = 0
    ''' <summary>
    ''' A single shared instance backs EncryptID and DecryptID, so an ID encrypted in one request
    ''' decrypts in any other with the same key and salt.
    ''' </summary>
    Friend TriDes As New cTripleDES("CHANGE_ME_PASSPHRASE", "CHANGE_ME_SALT")

    Public Enum Permission
        Security = 1
        Edit = 2
        ViewDetail = 3
        View = 4
    End Enum

    ''' <summary>
    ''' Returns -999 when the cipher does not decrypt to an integer. On Error Resume Next leaves tmp
    ''' at -999 if decryption throws.
    ''' </summary>
    Public Function DecryptID(Cipher As String) As Integer
        On Error Resume Next
        Dim tmp As Integer = -999
        tmp = NZInt(TriDes.DecryptFrAlphaNum(Cipher), -999)
        Return tmp
    End Function

    ''' <summary>
    ''' If encryption throws, Resume Next skips the Return and the function yields Nothing.
    ''' </summary>
    Public Function EncryptID(ID As Integer) As String
        On Error Resume Next
        Return TriDes.EncryptToAlphaNum(ID)
    End Function

    ''' <summary>
    ''' Fills the three ByRef outputs from the first row of vwCtcPRoles and returns True only when a
    ''' row exists. When there is no row, the outputs are untouched and the result is False. On
    ''' error it logs and returns False.
    ''' </summary>
    Friend Function GetRoleData(RoleID As Integer, ByRef Organisation As String, ByRef MailerDetails As String, ByRef AttnTo As String) As Boolean
        On Error GoTo L1

        Dim dt As DataTable = Nothing
        Dim strSQL, tmp As String
        strSQL = "SELECT DisplayName, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Fax, Mobile, Email1 FROM vwCtcPRoles WHERE RoleID=" & RoleID
        If ExecSQLDR(strSQL, dt) > 0 Then
            Dim dr As DataRow = dt.Rows(0)

            MailerDetails = NZStr(dr("Address"), "")
            ' Builds the second address line as Country, State, City, PostalCode in that order,
            ' skipping blanks. For example, Country "X" and City "Y" give "X, Y", placed on a new
            ' line after Address.
            tmp = NZStr(dr("Country"), "")
            If Len(NZStr(dr("State"), "")) > 0 Then tmp = IIf(Len(tmp) > 0, tmp & ", ", "") & NZStr(dr("State"), "")
            If Len(NZStr(dr("City"), "")) > 0 Then tmp = IIf(Len(tmp) > 0, tmp & ", ", "") & NZStr(dr("City"), "")
            If Len(NZStr(dr("PostalCode"), "")) > 0 Then tmp = IIf(Len(tmp) > 0, tmp & ", ", "") & NZStr(dr("PostalCode"), "")
            If Len(tmp) > 0 Then MailerDetails = IIf(Len(MailerDetails) > 0, MailerDetails & vbCrLf, "") & tmp

            ' Builds a contact line such as "Tel: a, Mobile: c"; each label appears only when its
            ' field is non-empty.
            tmp = ""
            If Len(NZStr(dr("Tel1"), "")) > 0 Then
                tmp = "Tel: " & NZStr(dr("Tel1"), "")
            End If
            If Len(NZStr(dr("Fax"), "")) > 0 Then
                tmp = IIf(Len(tmp) > 0, tmp & ", ", "") & "Fax: " & NZStr(dr("Fax"), "")
            End If
            If Len(NZStr(dr("Mobile"), "")) > 0 Then
                tmp = IIf(Len(tmp) > 0, tmp & ", ", "") & "Mobile: " & NZStr(dr("Mobile"), "")
            End If
            If Len(NZStr(dr("Email1"), "")) > 0 Then
                tmp = IIf(Len(tmp) > 0, tmp & ", ", "") & "Email: " & NZStr(dr("Email1"), "")
            End If
            If Len(tmp) > 0 Then MailerDetails = IIf(Len(MailerDetails) > 0, MailerDetails & vbCrLf, "") & tmp

            ' AttnTo becomes DisplayName followed by "(Designation, Department)", and the
            ' parentheses are left out when both are blank.
            tmp = NZStr(dr("Designation"), "")
            If Len(NZStr(dr("Department"), "")) > 0 Then tmp = IIf(Len(tmp) > 0, tmp & ", ", "") & NZStr(dr("Department"), "")
            AttnTo = NZStr(dr("DisplayName"), "")
            If Len(tmp) > 0 Then AttnTo = AttnTo & " (" & tmp & ")"
            Organisation = NZStr(dr("Organisation"), "")
            dr = Nothing
            GetRoleData = True
        End If
' Both the normal and the error path end here, so dt is cleared either way; L1 logs and then jumps
' back.
L0:
        dt = Nothing
        Exit Function
L1:
        ModuleLog("modSupport.GetRoleData() Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify)
        GoTo L0
    End Function

    ''' <summary>
    ''' Produces a fixed format object with a space separator and "d MMM yyyy", independent of the
    ''' server culture.
    ''' </summary>
    Friend Function GetDTFI() As System.Globalization.DateTimeFormatInfo
        Dim tmp As New System.Globalization.DateTimeFormatInfo
        tmp.DateSeparator = " "
        tmp.ShortDatePattern = "d MMM yyyy"
        Return tmp
    End Function

    ''' <summary>
    ''' Returns the lookup Description, or "" when no row matches; both values are passed through
    ''' SQLQuotes as N'' literals.
    ''' </summary>
    Friend Function GetBRLookupDesc(Category As String, Key As String) As String
        Dim strSQL, ret As String
        strSQL = "SELECT TOP 1 Description FROM tblBPLookup WHERE (LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
        ret = NZStr(ExecSQLScalar(strSQL), "")
        Return ret
    End Function

    Friend Function GetBRLookupDispOrder(Category As String, Key As String, Optional DefValue As Integer = 0) As Integer
        Dim strSQL As String
        strSQL = "SELECT TOP 1 DispOrder FROM tblBPLookup WHERE (LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
        ' DefValue is returned when no row matches or DispOrder is null.
        Dim ret As Integer = NZInt(ExecSQLScalar(strSQL), DefValue)
        Return ret
    End Function

    ''' <summary>
    ''' The script runs in a fixed order: fill hRefresh in the opener and submit its form, then
    ''' alert, then close. Response.End stops any further page output.
    ''' </summary>
    Friend Sub CloseMe(Optional ByVal Message As String = "", Optional ByVal ParentSubmitData As String = "")
        'Close current popup window and refresh parent by causing asp:button on frmBlank to trigger undocommand & hcmd
        Dim cmd As String = ""

        'Clean Response-stream 
        HttpContext.Current.Response.Clear()

        'Close With Refreshing
        If Len(ParentSubmitData) > 0 Then
            ' Backslashes are doubled before quotes are escaped, so the backslash added before
            ' each quote is not doubled again. For example, "it's" becomes it\'s.
            cmd = "if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value='" & Replace(Replace(ParentSubmitData, "\", "\\"), "'", "\'") & "'; window.opener.document.forms[0].submit();}}"
        End If

        'Close with Message
        If Len(Message) > 0 Then
            cmd = IIf(Len(cmd) > 0, cmd & vbCrLf, "") & "alert('" & Replace(Replace(Message, "\", "\\"), "'", "\'") & "');"
        End If

        'Close without Message
        cmd = IIf(Len(cmd) > 0, cmd & vbCrLf, "") & "self.close();"

        HttpContext.Current.Response.Write("<SCRIPT>" & cmd & "</SCRIPT>")
        HttpContext.Current.Response.End()
    End Sub

    ''' <summary>
    ''' Same script as CloseMe, except that the last step navigates the window to URL instead of
    ''' closing it.
    ''' </summary>
    Friend Sub RedirectMe(URL As String, Optional ByVal Message As String = "", Optional ByVal ParentSubmitData As String = "")
        'Close current popup window and refresh parent by causing asp:button on frmBlank to trigger undocommand & hcmd
        Dim cmd As String = ""

        'Clean Response-stream 
        HttpContext.Current.Response.Clear()

        'Close With Refreshing
        If Len(ParentSubmitData) > 0 Then
            cmd = "if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value='" & Replace(Replace(ParentSubmitData, "\", "\\"), "'", "\'") & "'; window.opener.document.forms[0].submit();}}"
        End If

        'Close with Message
        If Len(Message) > 0 Then
            cmd = IIf(Len(cmd) > 0, cmd & vbCrLf, "") & "alert('" & Replace(Replace(Message, "\", "\\"), "'", "\'") & "');"
        End If

        'Close without Message
        cmd = IIf(Len(cmd) > 0, cmd & vbCrLf, "") & "document.location.href='" & URL & "';"

        HttpContext.Current.Response.Write("<SCRIPT>" & cmd & "</SCRIPT>")
        HttpContext.Current.Response.End()
    End Sub

    ''' <summary>
    ''' Returns the highest Key value in Tbl plus one, with Cond inserted as raw SQL before ORDER
    ''' BY. For example, a highest value of 41 gives 42, and an empty result gives 0 + 1 = 1.
    ''' </summary>
    Friend Function GetNextNo2(_ConnStr As String, ByVal Key As String, ByVal Tbl As String, Optional ByVal Cond As String = "") As Integer
        On Error Resume Next
        Dim strSQL As String
        strSQL = "SELECT TOP 1 " & Key & " FROM " & Tbl & " " & Cond & " ORDER BY " & Key & " DESC"
        ModuleLog("GetNextNo2: strSQL = " & strSQL, modLogging.SeverityLvl.DebugInfo)
        ' Presetting 0 means that if the query raises an error, Resume Next leaves the result at
        ' 0.
        GetNextNo2 = 0
        GetNextNo2 = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0) + 1
        ModuleLog("GetNextNo2: " & GetNextNo2, modLogging.SeverityLvl.DebugInfo)
    End Function

    'Format data for SQL
    ' Data String containing value to be formatted
    ' DataType Required data type according to enum
    ' returns value formatted for SQL
    Friend Function SQLQuotes(Data As Object, Optional ByVal DataType As DBType = DBType.DBStringN) As String
        Dim tmp As String = ""
        Select Case DataType
            Case DBType.DBString
                ' Apostrophes are doubled inside the literal, so O'Neil becomes 'O''Neil' here and
                ' N'O''Neil' for DBStringN.
                tmp = "'" & Replace(ReplaceWordSpecialChar(Data), "'", "''") & "'"
            Case DBType.DBStringN
                tmp = "N'" & Replace(ReplaceWordSpecialChar(Data), "'", "''") & "'"
            Case DBType.DBDate
                ' A value that IsDate rejects becomes an unquoted NULL; the same rule applies to
                ' the other date types and to DBNumeric with IsNumeric.
                If IsDate(Data) Then
                    tmp = "'" & Format(CDate(Data), "d MMM yyyy") & "'"
                Else
                    tmp = "NULL"
                End If
            Case DBType.DBDateTime
                If IsDate(Data) Then
                    tmp = "'" & Format(CDate(Data), "d MMM yyyy HH:mm:ss.fff") & "'"
                Else
                    tmp = "NULL"
                End If
            Case DBType.DBShortDateTime
                If IsDate(Data) Then
                    tmp = "'" & Format(CDate(Data), "d MMM yyyy HH:mm") & "'"
                Else
                    tmp = "NULL"
                End If
            Case DBType.DBNumeric
                If IsNumeric(Data) Then
                    ' A numeric value is written without quotes, with any apostrophes stripped.
                    tmp = Replace(Data, "'", "")
                Else
                    tmp = "NULL"
                End If
        End Select
        SQLQuotes = tmp
    End Function

    Friend Function ReplaceWordSpecialChar(strText As String) As String
        Dim tmp As String
        ' Maps character codes 145 and 146 to an apostrophe, 147 and 148 to a double quote, 149 to
        ' "o" and 150 to "-", so SQLQuotes sees only these plain characters.
        tmp = Replace(Replace(Replace(Replace(Replace(Replace(strText, Chr(145), "'"), Chr(146), "'"), Chr(147), """"), Chr(148), """"), Chr(149), "o"), Chr(150), "-")
        ReplaceWordSpecialChar = tmp
    End Function

    ''' <summary>
    ''' Reads the Description stored under category "FieldDataValueList" for Key in tblCtcLookup.
    ''' </summary>
    Public Function GetFieldValueList(_ConnStr As String, Key As String) As String
        'abtract from tblCtcLookup
        Dim strSQL As String = "SELECT Description FROM tblCtcLookup WHERE LookupKey = " & SQLQuotes(Key) & " AND LookupCat = " & SQLQuotes("FieldDataValueList")
        Dim ret As String = ExecSQLScalar(strSQL, 240, False, "")
        Return ret
    End Function

    Friend Sub ExportToExcel(sql As String, ByRef strError As String, Optional filename As String = "")
        On Error GoTo L0
        Dim dt As New DataTable
        ' Only the exact spellings "<BR>" and "<br>" are turned into line breaks before the query
        ' runs.
        Dim strSQL As String = Replace(Replace(sql, "<BR>", vbCrLf), "<br>", vbCrLf)
        ' When the query returns no rows, strError is set instead of sending a file; the file name
        ' defaults to "Exported.xls".
        If ExecSQLDR(strSQL, dt) > 0 Then
            SendHTML(dt, IIf(Len(filename) > 0, filename, "Exported.xls"))
        Else
            strError = "<br>Unable to export results into excel file."
        End If

        Exit Sub
L0:
        ModuleLog("Error: " & Err.Number & ", Description: " & Err.Description, modLogging.SeverityLvl.ErrorNotify)
        strError = "<br>Unable to export results into excel file."
    End Sub

    ''' <summary>
    ''' Sends the table as an HTML table that Excel opens, as an attachment named FileName, and
    ''' ends the request without aborting the thread.
    ''' </summary>
    Friend Sub SendHTML(dt As DataTable, FileName As String)
        ' Header names and cell values are HTML-encoded, and null cells become empty cells.
        Dim sb As New System.Text.StringBuilder("<table border=""1""><tr>")
        For Each col As DataColumn In dt.Columns
            sb.Append("<th>" & HttpUtility.HtmlEncode(col.ColumnName) & "</th>")
        Next
        sb.Append("</tr>")
        For Each dr As DataRow In dt.Rows
            sb.Append("<tr>")
            For Each col As DataColumn In dt.Columns
                sb.Append("<td>" & HttpUtility.HtmlEncode(NZStr(dr(col), "")) & "</td>")
            Next
            sb.Append("</tr>")
        Next
        sb.Append("</table>")
        With HttpContext.Current.Response
            .Clear()
            .ContentType = "application/vnd.ms-excel"
            .AddHeader("Content-Disposition", "attachment; filename=" & FileName)
            .Write(sb.ToString)
            ' Flush sends the table before SuppressContent discards anything the page writes
            ' afterwards; CompleteRequest then skips the rest of the pipeline.
            .Flush()
            .SuppressContent = True
        End With
        HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Sub

    Friend Sub ModuleLog(strData As String, Optional NotifySeverityLevel As modLogging.SeverityLvl = modLogging.SeverityLvl.ErrorNotify, Optional ForceLogToTxtFile As Boolean = False, Optional ForceDoNotLogToDB As Boolean = False)
        ' Every entry from this module is logged under the fixed source "Achievements".
        Log("Achievements", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub

    ''' <summary>
    ''' Removes ";", "'", "\", "/" and "--" from the text, and returns "" for empty input. For
    ''' example, "Name;Age" becomes "NameAge".
    ''' </summary>
    Friend Function MakeFieldNamesSafe(FieldNames As String) As String
        Dim tmp As String = ""

        If Len(FieldNames) > 0 Then
            tmp = Replace(Replace(Replace(Replace(Replace(FieldNames, ";", ""), "'", ""), "\", ""), "/", ""), "--", "")
        End If

        Return tmp
    End Function

End Module
