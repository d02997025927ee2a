Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Application log: a row in tblAppLog, and a line in App_Data\&lt;AppName&gt;.log where asked for
''' or where the table cannot be written. It opens its own connection, so a failure here never
''' goes back through modData's error logging.
''' </summary>
Public Module modLogging
    Public Enum SeverityLvl
        DebugInfo = 0
        ErrorNotify = 1
    End Enum

    Public Sub Log(AppName As String, Data As String, Severity As SeverityLvl, ForceLogToTxtFile As Boolean, ForceDoNotLogToDB As Boolean)
        Dim toFile As Boolean = ForceLogToTxtFile
        If Not ForceDoNotLogToDB Then
            Try
                Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand("INSERT INTO tblAppLog (LogDate, AppName, Severity, Data) VALUES (GETDATE(), @AppName, @Severity, @Data)", cn)
                    cmd.Parameters.AddWithValue("@AppName", AppName)
                    cmd.Parameters.AddWithValue("@Severity", CInt(Severity))
                    cmd.Parameters.AddWithValue("@Data", NZStr(Data, ""))
                    cn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            Catch
                toFile = True
            End Try
        End If
        If toFile Then
            Try
                Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
                Directory.CreateDirectory(folder)
                File.AppendAllText(Path.Combine(folder, AppName & ".log"), Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & Severity.ToString & vbTab & Data & vbCrLf)
            Catch
            End Try
        End If
    End Sub
End Module
