' Stand-in for Google.Apis.Calendar.v3.Data: the Calendar v3 resources MPGCal reads and writes, in the API's JSON names.
Imports Newtonsoft.Json

Namespace Google.Apis.Calendar.v3.Data
    Public Class CalendarList
        <JsonProperty("items")> Public Property Items As IList(Of CalendarListEntry)
    End Class

    Public Class CalendarListEntry
        <JsonProperty("id")> Public Property Id As String
    End Class

    Public Class Events
        <JsonProperty("items")> Public Property Items As IList(Of [Event])
        <JsonProperty("nextPageToken")> Public Property NextPageToken As String
    End Class

    ''' <summary>
    ''' Only these fields are carried. Google's Event has many more, such as Attendees and
    ''' Reminders, and EventDateTime here lacks Date and TimeZone.
    ''' </summary>
    Public Class [Event]
        <JsonProperty("id")> Public Property Id As String
        <JsonProperty("summary")> Public Property Summary As String
        <JsonProperty("description")> Public Property Description As String
        <JsonProperty("location")> Public Property Location As String
        <JsonProperty("colorId")> Public Property ColorId As String
        <JsonProperty("status")> Public Property Status As String
        <JsonProperty("sequence")> Public Property Sequence As Integer?
        <JsonProperty("start")> Public Property Start As EventDateTime
        <JsonProperty("end")> Public Property [End] As EventDateTime
    End Class

    Public Class EventDateTime
        <JsonProperty("dateTime")> Public Property DateTime As Date?
    End Class
End Namespace
