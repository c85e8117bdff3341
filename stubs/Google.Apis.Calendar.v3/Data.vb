' Stand-in (see CalendarService.vb): the JSON resources of the events requests.
Imports Newtonsoft.Json

Namespace Google.Apis.Calendar.v3.Data

    ''' <summary>
    ''' Maps only ten of an event's fields, unlike the library's Event, which has many more; other
    ''' JSON fields are dropped when read.
    ''' </summary>
    Public Class [Event]
        <JsonProperty("id")> Public Property Id As String
        <JsonProperty("status")> Public Property Status As String
        <JsonProperty("summary")> Public Property Summary As String
        <JsonProperty("description")> Public Property Description As String
        <JsonProperty("location")> Public Property Location As String
        <JsonProperty("start")> Public Property Start As EventDateTime
        <JsonProperty("end")> Public Property [End] As EventDateTime
        <JsonProperty("attendees")> Public Property Attendees As IList(Of EventAttendee)
        <JsonProperty("updated")> Public Property Updated As Date?
        <JsonProperty("htmlLink")> Public Property HtmlLink As String
    End Class

    Public Class EventDateTime
        <JsonProperty("dateTime")> Public Property DateTime As Date?
        <JsonProperty("date")> Public Property [Date] As String
    End Class

    Public Class EventAttendee
        <JsonProperty("email")> Public Property Email As String
    End Class

    Public Class Events
        <JsonProperty("items")> Public Property Items As IList(Of [Event])
    End Class

End Namespace
