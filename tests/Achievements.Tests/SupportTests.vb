Imports Xunit
Imports Achievements

Public Class SupportTests
    <Fact>
    Public Sub EncryptIDRoundTripsThroughLettersAndDigits()
        ' The cipher must hold only letters and digits, so it can sit in a URL, and must decrypt
        ' back to the same number.
        Dim cipher As String = EncryptID(4711)
        Assert.Matches("^[A-Za-z0-9]+$", cipher)
        Assert.Equal(4711, DecryptID(cipher))
    End Sub

    <Fact>
    Public Sub DecryptIDOfForeignTextGivesMinus999()
        ' Text encrypted under another passphrase and text that is no cipher at all both come back
        ' as -999 rather than throwing.
        Assert.Equal(-999, DecryptID(New cTripleDES("another passphrase").EncryptToAlphaNum("4711")))
        Assert.Equal(-999, DecryptID("not a cipher"))
    End Sub

    <Fact>
    Public Sub SimpleEncryptURLSafeRoundTripsAndExpires()
        Dim enc As String = SimpleEncrypt_URLSafe("id=42&x=a/b+c", "pass", Now.AddHours(1))
        Assert.DoesNotMatch("[+/=]", enc)
        Assert.Equal("id=42&x=a/b+c", SimpleDecrypt_URLSafe(enc, "pass"))
        ' An expiry a minute in the past gives an empty string, as does text with no separator on
        ' the next line.
        Assert.Equal("", SimpleDecrypt_URLSafe(SimpleEncrypt_URLSafe("id=42", "pass", Now.AddMinutes(-1)), "pass"))
        Assert.Equal("", SimpleDecrypt_URLSafe("no separator", "pass"))
    End Sub

    <Fact>
    Public Sub SQLQuotesQuotesEachType()
        Assert.Equal("N'O''Brien'", SQLQuotes("O'Brien", DBType.DBStringN))
        ' Chr(146) is treated like a straight quote and doubled, and DBString adds no N prefix.
        Assert.Equal("'It''s'", SQLQuotes("It" & Chr(146) & "s", DBType.DBString))
        Assert.Equal("'15 Dec 2026 09:05:03.000'", SQLQuotes(#12/15/2026 9:05:03 AM#, DBType.DBDateTime))
        Assert.Equal("'15 Dec 2026'", SQLQuotes(#12/15/2026 9:05:03 AM#, DBType.DBDate))
        Assert.Equal("42", SQLQuotes(42, DBType.DBNumeric))
        ' Non-numeric text for a number and unparseable text for a date both become an unquoted
        ' NULL.
        Assert.Equal("NULL", SQLQuotes("4 2", DBType.DBNumeric))
        Assert.Equal("NULL", SQLQuotes("no date", DBType.DBDateTime))
    End Sub

    <Fact>
    Public Sub FieldNamesLoseQuotesAndCommentMarkers()
        Assert.Equal("Subject, TargetDate DESC", MakeFieldNamesSafe("Subject;, TargetDate' DESC"))
        ' Removing the quote from "-'-" leaves "--", which is then removed too, so two spaces
        ' remain between "Subject" and "x".
        Assert.Equal("Subject  x", MakeFieldNamesSafe("Subject -'- x"))
    End Sub
End Class
