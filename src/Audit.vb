Namespace Passwordstate
    Public Class Audit
        ''' <summary>
        ''' Each call writes one Auditing row through its own connection from Common.OpenDatabase,
        ''' disposed with the command at End Using. The time is local server time as text in
        ''' year-month-day order, so rows compare in time order as plain strings.
        ''' </summary>
        Public Shared Sub AddAuditing(activity As String, description As String, passwordListID As Integer, passwordID As Integer)
            Using connection As SqliteConnection = Common.OpenDatabase(), command As SqliteCommand = connection.CreateCommand()
                command.CommandText = "INSERT INTO Auditing (DateTime, Activity, Description, PasswordListID, PasswordID) VALUES (@time, @activity, @description, @list, @password)"
                command.Parameters.AddWithValue("@time", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                command.Parameters.AddWithValue("@activity", activity)
                command.Parameters.AddWithValue("@description", description)
                command.Parameters.AddWithValue("@list", passwordListID)
                ' The list and password IDs are stored as given; nothing here checks that they
                ' name existing rows.
                command.Parameters.AddWithValue("@password", passwordID)
                command.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
