' Stand-in for Google's Calendar client library, Google.Apis.Calendar.v3, which no registry here serves.
' Only the members MPGCal calls, built on the real Google.Apis: each call is a real HTTPS request to the
' Calendar v3 API in its JSON, and an error answer raises Google.GoogleApiException.
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Discovery
Imports Google.Apis.Requests
Imports Google.Apis.Services
Imports Google.Apis.Util

Namespace Google.Apis.Calendar.v3
    Public Class CalendarService
        Inherits BaseClientService

        Public Class Scope
            Public Const Calendar As String = "https://www.googleapis.com/auth/calendar"
        End Class

        Public Sub New(initializer As Initializer)
            MyBase.New(initializer)
            CalendarList = New CalendarListResource(Me)
            Events = New EventsResource(Me)
        End Sub

        Public ReadOnly Property CalendarList As CalendarListResource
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

    ''' <summary>One Calendar v3 call: its HTTP method, REST path, path and query parameters and body.</summary>
    Public Class CalendarRequest(Of TResponse)
        Inherits ClientServiceRequest(Of TResponse)
        Private ReadOnly _method As String, _path As String, _body As Object

        Public Sub New(service As IClientService, method As String, path As String, calendarId As String,
                       Optional eventId As String = Nothing, Optional body As Object = Nothing)
            MyBase.New(service)
            _method = method : _path = path : _body = body
            Me.CalendarId = calendarId : Me.EventId = eventId
            InitParameters()
        End Sub

        Protected Overrides Sub InitParameters()
            MyBase.InitParameters()
            For Each p In {"calendarId", "eventId", "pageToken"}
                RequestParameters.Add(p, New Parameter With {.Name = p, .ParameterType = If(p = "pageToken", "query", "path")})
            Next
        End Sub

        <RequestParameter("calendarId", RequestParameterType.Path)> Public Property CalendarId As String
        <RequestParameter("eventId", RequestParameterType.Path)> Public Property EventId As String
        <RequestParameter("pageToken", RequestParameterType.Query)> Public Property PageToken As String

        Public Overrides ReadOnly Property MethodName As String
            Get
                Return _path
            End Get
        End Property
        Public Overrides ReadOnly Property HttpMethod As String
            Get
                Return _method
            End Get
        End Property
        Public Overrides ReadOnly Property RestPath As String
            Get
                Return _path
            End Get
        End Property
        Protected Overrides Function GetBody() As Object
            Return _body
        End Function
    End Class

    Public Class CalendarListResource
        Private ReadOnly _service As IClientService
        Public Sub New(service As IClientService)
            _service = service
        End Sub
        Public Function List() As CalendarRequest(Of CalendarList)
            Return New CalendarRequest(Of CalendarList)(_service, "GET", "users/me/calendarList", Nothing)
        End Function
    End Class

    Public Class EventsResource
        Private Const EventPath As String = "calendars/{calendarId}/events/{eventId}"
        Private ReadOnly _service As IClientService
        Public Sub New(service As IClientService)
            _service = service
        End Sub

        ''' <summary>
        ''' This request sends only pageToken as a query parameter. Google's ListRequest also offers
        ''' filters such as TimeMin, TimeMax, ShowDeleted and SingleEvents, and this class has none
        ''' of them.
        ''' </summary>
        Public Class ListRequest
            Inherits CalendarRequest(Of Events)
            Public Sub New(service As IClientService, calendarId As String)
                MyBase.New(service, "GET", "calendars/{calendarId}/events", calendarId)
            End Sub
        End Class

        Public Function [Get](calendarId As String, eventId As String) As CalendarRequest(Of [Event])
            Return New CalendarRequest(Of [Event])(_service, "GET", EventPath, calendarId, eventId)
        End Function
        Public Function Insert(body As [Event], calendarId As String) As CalendarRequest(Of [Event])
            Return New CalendarRequest(Of [Event])(_service, "POST", "calendars/{calendarId}/events", calendarId, body:=body)
        End Function
        Public Function Update(body As [Event], calendarId As String, eventId As String) As CalendarRequest(Of [Event])
            Return New CalendarRequest(Of [Event])(_service, "PUT", EventPath, calendarId, eventId, body)
        End Function
        Public Function Delete(calendarId As String, eventId As String) As CalendarRequest(Of String)
            Return New CalendarRequest(Of String)(_service, "DELETE", EventPath, calendarId, eventId)
        End Function
    End Class
End Namespace
