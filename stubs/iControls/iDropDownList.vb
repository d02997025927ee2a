' Stand-in for the iControls library's iDropDownList: a DropDownList that fills itself from a SQL
' statement. Only the members that the application calls.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class iDropDownList
    Inherits DropDownList

    Public Property SQLString As String
    Public Property ConnectionString As String

    ''' <summary>
    ''' Runs SQLString on ConnectionString, binds the rows through DataTextField and DataValueField,
    ''' and puts the blank item first where AddBlank is True.
    ''' </summary>
    Public Sub Populate(AddBlank As Boolean, BlankText As String, BlankValue As String)
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(SQLString, ConnectionString)
            da.Fill(dt)
        End Using
        DataSource = dt
        DataBind()
        If AddBlank Then Items.Insert(0, New ListItem(BlankText, BlankValue))
    End Sub
End Class
