Namespace Passwordstate
    Public Class Common
        ' The pages are only for a signed-in session: one with no UserID ends the request with 401.
        Public Shared Sub QuerySessionStatus(path As String)
            Dim context As HttpContext = HttpContext.Current
            ' A missing session entry gives Nothing, and CStr(Nothing) is Nothing, so
            ' IsNullOrEmpty treats a missing UserID the same as an empty one.
            If String.IsNullOrEmpty(CStr(context.Session("UserID"))) Then
                context.Response.StatusCode = 401
                ' The path is HTML-encoded because it is written straight into the response body.
                context.Response.Write("Sign in to open " & HttpUtility.HtmlEncode(path))
                ' Response.End stops the request here, so the calling page's own code never runs
                ' for a session without a UserID.
                context.Response.End()
            End If
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            Return "<link href=""/css/site.css"" rel=""stylesheet"" type=""text/css"" />"
        End Function

        ''' <summary>
        ''' Returns a connection that is already open, built from the "Database" connection string;
        ''' the caller owns it and must dispose it, as Audit and PasswordList do with Using.
        ''' </summary>
        Friend Shared Function OpenDatabase() As SqliteConnection
            Dim connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("Database").ConnectionString)
            connection.Open()
            Return connection
        End Function
    End Class
End Namespace
