Namespace ASP
    ' The site's HttpApplication, named by Global.asax.
    Public Class global_asax
        Inherits HttpApplication

        ' A new session carries what the larger program's sign-in sets (from web.config's appSettings here).
        Sub Session_Start(sender As Object, e As EventArgs)
            For Each name As String In {"BruteForceAttempts", "DialogLogoFileName", "SafeNetUsernameAutoPop", "SafeNetUsernameReadOnly", "UserID", "FirstName", "Surname", "SafeNetUserName"}
                Session(name) = ConfigurationManager.AppSettings(name)
            Next
            Session("LoginFailureCount") = 0
        End Sub

        ' The list that a request names is the session's list from then on.
        Sub Application_PreRequestHandlerExecute(sender As Object, e As EventArgs)
            If Request.QueryString("PasswordListID") IsNot Nothing Then
                Session("PasswordListID") = Request.QueryString("PasswordListID")
            End If
        End Sub
    End Class
End Namespace
