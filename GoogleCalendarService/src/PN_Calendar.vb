' Sets up OAuth for the calendar in Cal_ID and builds the CalendarService used for API calls. The
' saved RefreshToken is seeded into a StoredResponse that the broker reads through SavedDataStore.
' Progress goes out through Msg and PipeClient_Send.
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports Google.Apis.Calendar.v3
Imports System.Timers
Imports System.IO.Pipes
Imports System.Threading
Imports System.ServiceProcess

''' <summary>
''' Same field names as StoredResponse, but expires_in is kept as text.
''' </summary>
Public Class Token
    Public Property access_token As String
    Public Property token_type As String
    Public Property expires_in As String
    Public Property refresh_token As String
    Public Property Issued As String
End Class


Partial Public Class GoogleCalendar_Service
    Inherits ServiceBase

    Private Async Function InitializeOAuth() As Task
        Try
            Msg = "Authentifizierung für " & Cal_ID & " wird initialisiert ..."
            PipeClient_Send()
            Dim storedResponse As New GoogleOauthAPI.StoredResponse(RefreshToken)
            Dim secrets As New ClientSecrets()
            secrets.ClientId = "YOUR_CLIENT_ID.apps.googleusercontent.com"
            secrets.ClientSecret = "YOUR_CLIENT_SECRET"
            Dim scopes As String() = {CalendarService.Scope.Calendar}
            OAUth2Credential = Await GoogleWebAuthorizationBroker.AuthorizeAsync(secrets, scopes, Cal_ID, CancellationToken.None, New GoogleOauthAPI.SavedDataStore(storedResponse))
            Msg = ""
            ' service is set only when a credential with a token comes back; otherwise it keeps
            ' its earlier value.
            If OAUth2Credential IsNot Nothing Then
                If OAUth2Credential.Token IsNot Nothing Then
                    Dim initializer As New BaseClientService.Initializer()
                    initializer.HttpClientInitializer = OAUth2Credential
                    initializer.ApplicationName = "VB.NET Calendar"
                    service = New CalendarService(initializer)
                End If
            End If
        Catch ex As Exception
            ' Not rethrown, so awaiting callers see normal completion.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function

End Class
