Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports CRYPTOCard
Imports Passwordstate

Partial Public Class passwords_auth_safenet
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Number of timer ticks since the last red status message, kept in session so it survives
    ''' partial postbacks; a missing session value reads as 0. Timer1_Tick counts it up and
    ''' LogonButton_Click resets it.
    ''' </summary>
    Public Property Counter As Integer
        Get
            Return If(Session("SafeNetCounter"), 0)
        End Get
        Set(value As Integer)
            Session("SafeNetCounter") = value
        End Set
    End Property

    ''' <summary>
    ''' Server state string kept in session between logon attempts and passed to
    ''' BSIDAPI.Authenticate on each attempt, so a follow-up logon after a challenge reply (case 2)
    ''' is sent with it; cases 0 and 1 clear it.
    ''' </summary>
    Private Property m_state As String
        Get
            Return If(Session("SafeNetState"), String.Empty).ToString()
        End Get
        Set(value As String)
            Session("SafeNetState") = value
        End Set
    End Property

    ''' <summary>
    ''' Challenge text kept in session alongside m_state; it is passed to Authenticate and shown as
    ''' the status in case 2. A missing value reads as an empty string.
    ''' </summary>
    Private Property m_challenge As String
        Get
            Return If(Session("SafeNetChallenge"), String.Empty).ToString()
        End Get
        Set(value As String)
            Session("SafeNetChallenge") = value
        End Set
    End Property

    ''' <summary>
    ''' All setup runs only on the first GET; postbacks from the button or timer leave the labels,
    ''' logo and fields as the view state restores them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack = True Then

            ' Called before any controls are filled.
            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = System.Environment.NewLine + Common.ReturnCSSStyling()

            DescriptionLabel.Text = "Please authenticate to gain access to this Password List."
   
            ' Fills the title and icon, which are also quoted in every audit entry written by
            ' AuthenticateSafeNet.
            QueryPasswordListOptions()

            ' A custom dialog logo replaces the default image source only when the session names a
            ' non-empty file.
            If Not Session("DialogLogoFileName").ToString() = "" Then
                Logo.Attributes("src") = "/images/logos/" & Session("DialogLogoFileName").ToString()
            End If

            ' When auto-population is on, the username comes from session; it is locked only when
            ' the read-only flag holds the text "True".
            If Session("SafeNetUsernameAutoPop") = True Then
                If Session("SafeNetUsernameReadOnly") = "True" Then
                    Username.Enabled = False
                End If
                Username.Text = Session("SafeNetUserName").ToString()
            End If

            ' Focus goes to the first field the user still has to fill.
            If Not Username.Text = "" Then
                Passcode.Focus()
            Else
                Username.Focus()
            End If

            ' A session that has already used up its allowed failures is sent straight to the
            ' brute-force page, even before the form is shown. For example, 3 failures against a
            ' limit of 3 redirects. Passing True ends the response there.
            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then              
                HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
            End If

        End If ' IsPostBack
    End Sub

    ''' <summary>
    ''' Looks up the current list through a one-element array of its ID. With no rows the title and
    ''' icon stay as designed. With several rows the last row wins, since each pass overwrites both.
    ''' </summary>
    Sub QueryPasswordListOptions()
        Dim passwordListIDs(0) As String
        passwordListIDs(0) = Session("PasswordListID")
        Dim dt As DataTable = PasswordList.QueryPasswordListAccess(passwordListIDs)
        If dt.Rows.Count = 0 Then
        Else
            For Each dr As DataRow In dt.Rows
                TitleLabel.Text = HttpUtility.HtmlEncode(dr("PasswordList").ToString())

                ' A list without its own image falls back to the generic key bullet.
                If Not dr("ImageFileName").ToString() = "" Then
                    TitleImage.ImageUrl = "~/images/lookupimages/" & dr("ImageFileName").ToString()
                Else
                    TitleImage.ImageUrl = "~/images/bullet_key.png"
                End If
            Next
        End If

        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Clears a red status message once it has been shown for six ticks. EnableTimerMessage starts
    ''' the timer, and this handler stops it and resets the counter, so the next message gets a full
    ''' six ticks.
    ''' </summary>
    Protected Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Counter += 1

        If Counter = 6 Then
            StatusLabel.Text = "Status: Awaiting Login"
            StatusLabel.ForeColor = Drawing.Color.FromArgb(119, 119, 119)
            Timer1.Enabled = False
            Counter = 0
            Passcode.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Resets the status and timer first so that an old message or a half-run countdown does not
    ''' carry into this attempt.
    ''' </summary>
    Protected Sub LogonButton_Click(sender As Object, e As EventArgs) Handles LogonButton.Click
        StatusLabel.Text = "Status: Awaiting Login"
        StatusLabel.ForeColor = Drawing.Color.FromArgb(119, 119, 119)
        Timer1.Enabled = False
        Counter = 0

        ' Blank fields are rejected before any server is contacted. They are not audited and do
        ' not count as login failures.
        If Username.Text = "" Then
            EnableTimerMessage("Status: Username cannot be blank.")
        ElseIf Passcode.Text = "" Then
            EnableTimerMessage("Status: Passcode cannot be blank.")
        Else

            AuthenticateSafeNet()

            ' The per-list flag, keyed as "PasswordListAuthenticated_" plus the list ID, is set to
            ' True only by case 1. The redirect passes on the current query string so the view
            ' page gets the same parameters.
            If Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True Then
                Response.Redirect("/passwords/shared/viewpasswords.aspx?" & Request.QueryString.ToString())
            End If

        End If

    End Sub

    ''' <summary>
    ''' Picks a live server, primary first, then the one from the "ServiceURL2" setting. It then
    ''' sends the username, passcode and the stored challenge and state, and maps the return code to
    ''' session flags, audit entries, the status message and the failure count.
    ''' </summary>
    Sub AuthenticateSafeNet()
        Dim BSIDAPI As BSIDAPI = New BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI")
        Dim ContinueByCheckingServerStatus As Boolean = False

        ' When both servers fail their status check, the attempt is audited and the list is marked
        ' unauthenticated. The failure count is left unchanged, and the message shows through the
        ' same timer as other errors.
        If PrimaryAuthServerAlive() = False Then

            If FailOverAuthServerAlive() = False Then
                Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'. Error = 'SafeNet Server appears to be Unavailable'.", Session("PasswordListID"), 0)

                StatusLabel.Text = "Status: SafeNet Server Unavailable"
                StatusLabel.ForeColor = Drawing.Color.Red
                Timer1.Enabled = True
                ScriptManager.RegisterStartupScript(Me, Me.GetType, "CloseWindow", "hideLoadingImage();", True)
            Else
                ContinueByCheckingServerStatus = True
                ' Replaces the primary client so that Authenticate goes to the failover server
                ' that just answered.
                BSIDAPI = New BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI", "ServiceURL2")
            End If
        Else
            ContinueByCheckingServerStatus = True
        End If

        If ContinueByCheckingServerStatus = True Then
            Dim retCode As Integer = BSIDAPI.Authenticate(Username.Text, String.Empty, String.Empty, Passcode.Text, m_challenge, m_state)

            ' Codes 0, 3, 4, 5, 6 and any unknown code all audit, clear the list flag, add one
            ' failure and may redirect. Codes 7 and 8 only show a message. Code 2 keeps the
            ' challenge and state for the next attempt.
            Select Case retCode
                Case 0 ' Auth Error
                    m_state = String.Empty
                    m_challenge = String.Empty
                    Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'. Error = 'Check UserName and Passcode'.", Session("PasswordListID"), 0)
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    EnableTimerMessage("Status: Authentication Failed. Check UserName and Passcode.")

                    ' Example: with BruteForceAttempts 3 and two earlier failures, the count
                    ' becomes 3, and since 3 >= 3 the user is redirected and the response ends.
                    System.Web.HttpContext.Current.Session("LoginFailureCount") += 1
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                    End If

                Case 1 ' Success
                    ' Success clears the challenge state so the next logon starts fresh, and it
                    ' resets the failure count shared with the brute-force check.
                    m_state = String.Empty
                    m_challenge = String.Empty
                    Audit.AddAuditing("Password List Authentication", Session("FirstName") & " " & Session("Surname") & " (" & Session("UserID") & ") successfully authenticated (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'.", Session("PasswordListID"), 0)
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True
                    Session("LoginFailureCount") = 0

                ' m_state and m_challenge are not cleared here, so the user's next logon is sent
                ' with them.
                Case 2 ' Challenge Response
                    EnableTimerMessage("Status: " & m_challenge)
                    ' The timer is turned off right after EnableTimerMessage so the challenge text
                    ' stays on screen instead of reverting after six ticks.
                    Timer1.Enabled = False

                Case 3 ' New PIN
                    Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'. Error = 'A new PIN needs to be allocated'.", Session("PasswordListID"), 0)
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    EnableTimerMessage("Status: Authentication Failed. A new PIN needs to be allocated.")

                    System.Web.HttpContext.Current.Session("LoginFailureCount") += 1
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                    End If

                Case 4 'Account is disabled
                    Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'. Error = 'Account is disabled'.", Session("PasswordListID"), 0)
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    EnableTimerMessage("Status: Authentication Failed. Account is disabled.")

                    System.Web.HttpContext.Current.Session("LoginFailureCount") += 1
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                    End If

                Case 5 ' New Challenge
                    Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'. Error = 'Please re-authenticate using your next passcode'.", Session("PasswordListID"), 0)
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    EnableTimerMessage("Status: Please re-authenticate using your next passcode.")

                    System.Web.HttpContext.Current.Session("LoginFailureCount") += 1
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                    End If

                Case 6 ' Static Password Change Required
                    Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'. Error = 'A new static password is required'.", Session("PasswordListID"), 0)
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    EnableTimerMessage("Status: Authentication Failed. A new static password is required.")

                    System.Web.HttpContext.Current.Session("LoginFailureCount") += 1
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                    End If

                ' These two codes write no audit entry, do not change the list flag and do not add
                ' to the failure count.
                Case 7 ' Login Future
                    EnableTimerMessage("Status: Authentication Failed. Login is not allowed yet.")
                Case 8 ' System Error
                    EnableTimerMessage("Status: Authentication Failed. SafeNet System Error.")

                ' Any code outside 0 to 8 is treated as a counted failure.
                Case Else
                    Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (SafeNet Authentication) to the Password List called '" & TitleLabel.Text & "'. Error = 'Unknown return code'.", Session("PasswordListID"), 0)
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    EnableTimerMessage("Status: Authentication Failed. Unknown return code.")

                    System.Web.HttpContext.Current.Session("LoginFailureCount") += 1
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                    End If
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the primary server reports status 1. Any exception while building the
    ''' client or checking the server gives False, so the caller moves on to the failover server.
    ''' </summary>
    Public Function PrimaryAuthServerAlive() As Boolean
        Dim returnValue As Boolean = False

        Try
            Dim BSIDAPI As BSIDAPI = New BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI")
            If BSIDAPI.CheckServerStatus = 1 Then ' Indicates that the Authentication Server is Alive
                returnValue = True
            End If

            BSIDAPI = Nothing
        Catch ex As Exception
            Return False
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Same check as PrimaryAuthServerAlive but against the "ServiceURL2" setting. It is only
    ''' called once the primary check has returned False.
    ''' </summary>
    Public Function FailOverAuthServerAlive() As Boolean
        Dim returnValue As Boolean = False

        Try
            Dim BSIDAPI As BSIDAPI = New BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI", "ServiceURL2")
            If BSIDAPI.CheckServerStatus = 1 Then ' Indicates that the Authentication Server is Alive
                returnValue = True
            End If

            BSIDAPI = Nothing
        Catch ex As Exception
            Return False
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Shows an error in red and starts the timer, which clears it after six ticks. It also
    ''' registers a client script that calls hideLoadingImage after the postback. ScriptManager
    ''' registers a given type and key only once per request.
    ''' </summary>
    Sub EnableTimerMessage(ByVal Message As String)
        StatusLabel.Text = Message
        StatusLabel.ForeColor = Drawing.Color.Red
        Timer1.Enabled = True
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "CloseWindow", "hideLoadingImage();", True)
    End Sub
End Class
