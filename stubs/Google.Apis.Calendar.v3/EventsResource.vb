' Stand-in (see CalendarService.vb): the events requests list, insert, update and delete.
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Discovery
Imports Google.Apis.Requests
Imports Google.Apis.Services
Imports Google.Apis.Util

Namespace Google.Apis.Calendar.v3

    ''' <summary>
    ''' Unlike the library's EventsResource, this one offers only List, Insert and Update; the
    ''' library also has Delete, Get, Patch and more.
    ''' </summary>
    Public Class EventsResource
        Private ReadOnly service As IClientService

        Public Sub New(service As IClientService)
            Me.service = service
        End Sub

        Public Function List(calendarId As String) As ListRequest
            Return New ListRequest(service, calendarId)
        End Function

        Public Function Insert(body As [Event], calendarId As String) As InsertRequest
            Return New InsertRequest(service, body, calendarId)
        End Function

        Public Function Update(body As [Event], calendarId As String, eventId As String) As UpdateRequest
            Return New UpdateRequest(service, body, calendarId, eventId)
        End Function

        ''' <summary>Common part of the events requests: the calendar id in the path.</summary>
        Public MustInherit Class EventsRequest(Of TResponse)
            Inherits ClientServiceRequest(Of TResponse)

            Protected Sub New(service As IClientService, calendarId As String)
                MyBase.New(service)
                Me.CalendarId = calendarId
                InitParameters()
            End Sub

            <RequestParameter("calendarId", RequestParameterType.Path)>
            Public Overridable Property CalendarId As String

            ''' <summary>The event sent as the request body (insert, update).</summary>
            Protected Body As [Event]

            Protected Overrides Function GetBody() As Object
                Return Body
            End Function

            Public Overrides ReadOnly Property RestPath As String
                Get
                    Return "calendars/{calendarId}/events"
                End Get
            End Property

            Protected Sub AddParameter(name As String, type As String)
                RequestParameters.Add(name, New Parameter With {.Name = name, .IsRequired = type = "path", .ParameterType = type})
            End Sub

            Protected Overrides Sub InitParameters()
                MyBase.InitParameters()
                AddParameter("calendarId", "path")
            End Sub
        End Class

        ''' <summary>Common part of the requests on one event: the event id in the path.</summary>
        Public MustInherit Class EventRequest(Of TResponse)
            Inherits EventsRequest(Of TResponse)

            Protected Sub New(service As IClientService, calendarId As String, eventId As String)
                MyBase.New(service, calendarId)
                Me.EventId = eventId
            End Sub

            <RequestParameter("eventId", RequestParameterType.Path)>
            Public Overridable Property EventId As String

            Public Overrides ReadOnly Property RestPath As String
                Get
                    Return "calendars/{calendarId}/events/{eventId}"
                End Get
            End Property

            Protected Overrides Sub InitParameters()
                MyBase.InitParameters()
                AddParameter("eventId", "path")
            End Sub
        End Class

        Public Class ListRequest
            Inherits EventsRequest(Of Events)

            Public Sub New(service As IClientService, calendarId As String)
                MyBase.New(service, calendarId)
            End Sub

            ''' <summary>
            ''' The library's ListRequest has many more query parameters, such as pageToken, orderBy
            ''' and singleEvents; this one can send only these four.
            ''' </summary>
            <RequestParameter("timeMin", RequestParameterType.Query)>
            Public Overridable Property TimeMin As Date?

            <RequestParameter("timeMax", RequestParameterType.Query)>
            Public Overridable Property TimeMax As Date?

            <RequestParameter("showDeleted", RequestParameterType.Query)>
            Public Overridable Property ShowDeleted As Boolean?

            <RequestParameter("maxResults", RequestParameterType.Query)>
            Public Overridable Property MaxResults As Integer?

            Public Overrides ReadOnly Property MethodName As String
                Get
                    Return "list"
                End Get
            End Property

            Public Overrides ReadOnly Property HttpMethod As String
                Get
                    Return "GET"
                End Get
            End Property

            Protected Overrides Sub InitParameters()
                MyBase.InitParameters()
                AddParameter("timeMin", "query")
                AddParameter("timeMax", "query")
                AddParameter("showDeleted", "query")
                AddParameter("maxResults", "query")
            End Sub
        End Class

        ''' <summary>
        ''' The library's insert and update requests also take query parameters such as sendUpdates;
        ''' these two send none.
        ''' </summary>
        Public Class InsertRequest
            Inherits EventsRequest(Of [Event])

            Public Sub New(service As IClientService, body As [Event], calendarId As String)
                MyBase.New(service, calendarId)
                Me.Body = body
            End Sub

            Public Overrides ReadOnly Property MethodName As String
                Get
                    Return "insert"
                End Get
            End Property

            Public Overrides ReadOnly Property HttpMethod As String
                Get
                    Return "POST"
                End Get
            End Property
        End Class

        Public Class UpdateRequest
            Inherits EventRequest(Of [Event])

            Public Sub New(service As IClientService, body As [Event], calendarId As String, eventId As String)
                MyBase.New(service, calendarId, eventId)
                Me.Body = body
            End Sub

            Public Overrides ReadOnly Property MethodName As String
                Get
                    Return "update"
                End Get
            End Property

            Public Overrides ReadOnly Property HttpMethod As String
                Get
                    Return "PUT"
                End Get
            End Property
        End Class

        Public Class DeleteRequest
            Inherits EventRequest(Of String)

            Public Sub New(service As IClientService, calendarId As String, eventId As String)
                MyBase.New(service, calendarId, eventId)
            End Sub

            Public Overrides ReadOnly Property MethodName As String
                Get
                    Return "delete"
                End Get
            End Property

            Public Overrides ReadOnly Property HttpMethod As String
                Get
                    Return "DELETE"
                End Get
            End Property
        End Class
    End Class

End Namespace
