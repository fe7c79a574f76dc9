' Stand-in for SafeNet's BlackShield ID client library (CRYPTOCard.BSIDAPI), which can't be had here: it reads
' the service URL from the registry and asks the SafeNet server stand-in (stubs/server) over HTTP.
Imports System.Collections.Specialized
Imports System.Net
Imports Microsoft.Win32

Namespace CRYPTOCard
    Public Class BSIDAPI
        Private ReadOnly serviceUrl As String

        Public Sub New(registryKey As String, Optional valueName As String = "ServiceURL")
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(registryKey)
                serviceUrl = key.GetValue(valueName).ToString()
            End Using
        End Sub

        ' 1 when the server answers.
        Public Function CheckServerStatus() As Integer
            Try
                Using client As New WebClient
                    Return CInt(client.DownloadString(serviceUrl & "status"))
                End Using
            Catch ex As WebException
                Return 0
            End Try
        End Function

        ' The server's answer code; challenge and state come back as the server returns them.
        Public Function Authenticate(userName As String, reserved1 As String, reserved2 As String, passcode As String, ByRef challenge As String, ByRef state As String) As Integer
            Dim form As New NameValueCollection From {{"user", userName}, {"passcode", passcode}, {"challenge", challenge}, {"state", state}}
            Using client As New WebClient
                Dim answer As String() = Text.Encoding.UTF8.GetString(client.UploadValues(serviceUrl & "authenticate", form)).Split(ChrW(10))
                challenge = answer(1)
                state = answer(2)
                Return CInt(answer(0))
            End Using
        End Function
    End Class
End Namespace
