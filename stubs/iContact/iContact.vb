' Stand-in for the iContact library: creates persons and roles, reads the sender address of the
' mail settings, and fills the attendees' ContactedVia. Only the members that the application calls.
Imports System.Data.SqlClient

''' <summary>
''' Every query opens its own connection through Scalar, which turns a DBNull result into Nothing,
''' and each insert returns its new key by following the INSERT with SELECT SCOPE_IDENTITY() in the
''' same batch. Each public function catches its own errors, appends the message to ErrMsg and
''' returns 0 or False. SendMailInit2 sets only FromAddress and leaves the other ByRef SMTP
''' arguments as they were passed in.
''' </summary>
Public Module iContact
    Private ReadOnly ConnStr As String = ReadConnStr()

    Private Function ReadConnStr() As String
        Dim cs As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings("CydeVio")
        Return If(cs Is Nothing, "", cs.ConnectionString)
    End Function

    Private Function Scalar(ConnectionString As String, SQL As String, ParamArray Params() As SqlParameter) As Object
        Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(SQL, cn)
            cmd.Parameters.AddRange(Params)
            cn.Open()
            Dim ret As Object = cmd.ExecuteScalar()
            Return IIf(IsDBNull(ret), Nothing, ret)
        End Using
    End Function

    ''' <summary>Makes a person and its first role; returns the RoleID, 0 on failure.</summary>
    Public Function CreatePersonRoleContact2(Salutation As String, FirstName As String, MiddleName As String, LastName As String, NickName As String, DisplayName As String,
                                             Gender As String, Nationality As String, IDNo As String, BirthDate As String, PersonRemarks As String, LoginID As Integer,
                                             RoleName As String, Organisation As String, Designation As String, Department As String, Address As String, City As String,
                                             State As String, Country As String, PostalCode As String, Tel1 As String, Tel2 As String, Fax As String, Mobile As String,
                                             Optional Email1 As String = "", Optional Email2 As String = "", Optional ByRef ErrMsg As String = "") As Integer
        Try
            Dim personID As Integer = Scalar(ConnStr, "INSERT INTO tblCtcPersons (Salutation, FirstName, MiddleName, LastName, NickName, DisplayName, Gender, Nationality, IDNo, BirthDate, Remarks, LoginID) " &
                "VALUES (@Salutation, @FirstName, @MiddleName, @LastName, @NickName, @DisplayName, @Gender, @Nationality, @IDNo, @BirthDate, @Remarks, @LoginID); SELECT SCOPE_IDENTITY()",
                New SqlParameter("@Salutation", Salutation), New SqlParameter("@FirstName", FirstName), New SqlParameter("@MiddleName", MiddleName),
                New SqlParameter("@LastName", LastName), New SqlParameter("@NickName", NickName), New SqlParameter("@DisplayName", DisplayName),
                New SqlParameter("@Gender", Gender), New SqlParameter("@Nationality", Nationality), New SqlParameter("@IDNo", IDNo),
                New SqlParameter("@BirthDate", IIf(IsDate(BirthDate), BirthDate, DBNull.Value)), New SqlParameter("@Remarks", PersonRemarks), New SqlParameter("@LoginID", LoginID))
            Return Scalar(ConnStr, "INSERT INTO tblCtcRoles (PersonID, RoleName, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2) " &
                "VALUES (@PersonID, @RoleName, @Organisation, @Designation, @Department, @Address, @City, @State, @Country, @PostalCode, @Tel1, @Tel2, @Fax, @Mobile, @Email1, @Email2); SELECT SCOPE_IDENTITY()",
                New SqlParameter("@PersonID", personID), New SqlParameter("@RoleName", RoleName), New SqlParameter("@Organisation", Organisation),
                New SqlParameter("@Designation", Designation), New SqlParameter("@Department", Department), New SqlParameter("@Address", Address),
                New SqlParameter("@City", City), New SqlParameter("@State", State), New SqlParameter("@Country", Country), New SqlParameter("@PostalCode", PostalCode),
                New SqlParameter("@Tel1", Tel1), New SqlParameter("@Tel2", Tel2), New SqlParameter("@Fax", Fax), New SqlParameter("@Mobile", Mobile),
                New SqlParameter("@Email1", Email1), New SqlParameter("@Email2", Email2))
        Catch ex As Exception
            ErrMsg &= ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Adds a Default role to PersonID; returns the RoleID, 0 on failure.</summary>
    Public Function CreateRoleContact2(PersonID As Integer, Optional ByRef ErrMsg As String = "") As Integer
        Try
            Return Scalar(ConnStr, "INSERT INTO tblCtcRoles (PersonID, RoleName) VALUES (@PersonID, N'Default'); SELECT SCOPE_IDENTITY()", New SqlParameter("@PersonID", PersonID))
        Catch ex As Exception
            ErrMsg &= ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Fills FromAddress from the mail setting (tblCtcLookup, MailConfig/FromAddress) of the database
    ''' that ConnectionString names.
    ''' </summary>
    Public Function SendMailInit2(ByRef SmtpServer As String, ByRef SmtpUser As String, ByRef SmtpPassword As String, ByRef SmtpPort As Integer, ByRef FromAddress As String,
                                  ByRef FromName As String, ByRef EnableSsl As Boolean, ByRef ErrMsg As String, ConnectionString As String) As Boolean
        Try
            Dim ret As Object = Scalar(ConnectionString, "SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat=N'MailConfig' AND LookupKey=N'FromAddress'")
            If ret Is Nothing Then
                ErrMsg &= "No sender address is set."
                Return False
            End If
            FromAddress = ret
            Return True
        Catch ex As Exception
            ErrMsg &= ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets ContactedVia of each attendee of ContactID to the role's Email1 for Email, Mobile for SMS.
    ''' </summary>
    Public Function UpdateContactViaCID2(ContactID As Integer, Medium As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim col As String = IIf(LCase(Medium) = "sms", "Mobile", "Email1")
        Try
            Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand("UPDATE tblCtcContactInfo SET ContactedVia = (SELECT " & col & " FROM tblCtcRoles WHERE tblCtcRoles.RoleID = tblCtcContactInfo.RoleID) WHERE ContactID=@ContactID", cn)
                cmd.Parameters.AddWithValue("@ContactID", ContactID)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            ErrMsg &= ex.Message
            Return False
        End Try
    End Function
End Module
