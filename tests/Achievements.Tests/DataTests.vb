Imports Xunit
Imports Achievements

''' <summary>
''' Tests the raw SQL helpers against the test database. A row written with ExecSQLNonQuery, with
''' its key quoted by SQLQuotes, is read back through ExecSQLDR and ExecSQLScalar. NULL results come
''' back as Nothing. A failing statement returns 0 and is written to tblAppLog, unless the call's
''' extra arguments make it throw.
''' </summary>
Public Class DataTests
    <Fact>
    Public Sub RowWrittenIsReadBack()
        Dim key As String = "T" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' The doubled quote in the SQL literal is read back as a single apostrophe.
        Assert.Equal(1, ExecSQLNonQuery("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'DataTest', " & SQLQuotes(key, DBType.DBStringN) & ", N'It''s here', 7)"))
        Dim dt As DataTable = Nothing
        Assert.Equal(1, ExecSQLDR("SELECT LookupKey, Description, DispOrder FROM tblCtcLookup WHERE LookupKey=" & SQLQuotes(key, DBType.DBStringN), dt))
        Assert.Equal("It's here", dt.Rows(0)("Description"))
        Assert.Equal("DispOrder", dt.Columns(2).ColumnName)
        Assert.Equal(7, ExecSQLScalar("SELECT DispOrder FROM tblCtcLookup WHERE LookupKey=" & SQLQuotes(key, DBType.DBStringN)))
    End Sub

    <Fact>
    Public Sub NullScalarIsNothing()
        Assert.Null(ExecSQLScalar("SELECT NULL"))
        Assert.Null(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat = N'no such'"))
    End Sub

    <Fact>
    Public Sub FailingStatementIsLoggedAndGivesZero()
        Dim dt As DataTable = Nothing
        Assert.Equal(0, ExecSQLDR("SELECT NoSuchColumn FROM tblCtcLookup", dt))
        Dim marker As String = Guid.NewGuid.ToString("N")
        Assert.Equal(0, ExecSQLNonQuery("UPDATE tblNoSuchTable SET x = '" & marker & "'"))
        ' Exactly one log row contains the unique marker from the failed UPDATE.
        Assert.Equal(1, NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblAppLog WHERE Data LIKE '%" & marker & "%'"), 0))
        Assert.Throws(Of SqlClient.SqlException)(Function() ExecSQLScalar("SELECT NoSuchColumn FROM tblCtcLookup", 240, False, ""))
    End Sub
End Class
