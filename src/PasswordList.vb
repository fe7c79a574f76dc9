Namespace Passwordstate
    Public Class PasswordList
        ' A row (PasswordList, ImageFileName) for each of the given list IDs that exists.
        Public Shared Function QueryPasswordListAccess(ids As String()) As DataTable
            Dim dt As New DataTable
            Using connection As SqliteConnection = Common.OpenDatabase(), command As SqliteCommand = connection.CreateCommand()
                Dim names As New List(Of String)
                ' Each ID gets its own numbered parameter, so no ID text enters the SQL. For {"3",
                ' "7"} the clause becomes IN (@id0,@id1).
                For i As Integer = 0 To ids.Length - 1
                    names.Add("@id" & i)
                    command.Parameters.AddWithValue("@id" & i, ids(i))
                Next
                command.CommandText = "SELECT PasswordList, ImageFileName FROM PasswordLists WHERE PasswordListID IN (" & String.Join(",", names) & ")"
                ' DataTable.Load reads every matching row before the connection closes. IDs with
                ' no row add nothing, and the rows are not ordered by the ID array.
                dt.Load(command.ExecuteReader())
            End Using
            Return dt
        End Function
    End Class
End Namespace
