' Stand-in for the part of the NuGet package Google.Apis.Calendar.v3 (not served here) that the
' service and the form call. Built on the served Google.Apis: each request carries the credential
' and goes to Google's Calendar REST API; its errors arrive as Google.GoogleApiException.
Imports Google.Apis.Services

Namespace Google.Apis.Calendar.v3

    Public Class CalendarService
        Inherits BaseClientService

        Public Class Scope
            Public Const Calendar As String = "https://www.googleapis.com/auth/calendar"
        End Class

        Public Sub New(initializer As BaseClientService.Initializer)
            MyBase.New(initializer)
            Events = New EventsResource(Me)
        End Sub

        Public ReadOnly Property Events As EventsResource

        Public Overrides ReadOnly Property Name As String
            Get
                Return "calendar"
            End Get
        End Property

        Public Overrides ReadOnly Property BaseUri As String
            Get
                Return "https://www.googleapis.com/calendar/v3/"
            End Get
        End Property

        Public Overrides ReadOnly Property BasePath As String
            Get
                Return "calendar/v3/"
            End Get
        End Property

        Public Overrides ReadOnly Property Features As IList(Of String)
            Get
                Return New String() {}
            End Get
        End Property
    End Class

End Namespace
