' Stand-in for the SafeNet (BlackShield ID) authentication server, a sign-in service that can't be had here.
' Usage: Server.exe PORT TOKENFILE. It answers the status check with 1, and the authenticate request from the
' token file's lines "username passcode [code [challenge]]": a matching passcode answers the line's code (1 where
' none is written) and challenge, anything else 0; the state, and the challenge where none is written, come back
' as they were sent.
Imports System.IO
Imports System.Net
Imports System.Web

Module Server
    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://localhost:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String = "1"
            If context.Request.Url.AbsolutePath = "/authenticate" Then
                Dim form = HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
                answer = "0"
                Dim challenge As String = form("challenge")
                For Each line As String In File.ReadAllLines(args(1))
                    Dim token As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If token.Length > 1 AndAlso token(0) = form("user") AndAlso token(1) = form("passcode") Then
                        answer = If(token.Length > 2, token(2), "1")
                        If token.Length > 3 Then challenge = token(3)
                        Exit For
                    End If
                Next
                answer &= vbLf & challenge & vbLf & form("state")
            End If
            Using writer As New StreamWriter(context.Response.OutputStream)
                writer.Write(answer)
            End Using
        Loop
    End Sub
End Module
