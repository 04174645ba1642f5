' Stand-in for Google's servers, reached as an HTTPS proxy (https_proxy=http://127.0.0.1:PORT): the OAuth token
' endpoint, a plain sign-in stand-in, and the Calendar v3 API, a small working replacement kept in memory.
' It prints one line a request. Usage: GoogleServer.exe PORT [--calendar ID]... [--page-size N] [--cert PFX]
Imports System.Collections.Specialized
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json.Linq

Module GoogleServer
    Private ReadOnly Calendars As New Dictionary(Of String, SortedDictionary(Of Integer, JObject))
    Private ReadOnly AccessTokens As New HashSet(Of String), RefreshTokens As New HashSet(Of String)
    Private PageSize As Integer = 250, NextEvent As Integer = 1
    Private Certificate As X509Certificate2

    Sub Main(args As String())
        Dim certPath = "stubs/certs/server.pfx"
        For i = 1 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--calendar" : Calendars(args(i + 1)) = New SortedDictionary(Of Integer, JObject)
                Case "--page-size" : PageSize = CInt(args(i + 1))
                Case "--cert" : certPath = args(i + 1)
            End Select
        Next
        Certificate = New X509Certificate2(certPath, "")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine($"Google server stand-in on 127.0.0.1:{args(0)}, calendars: {String.Join(", ", Calendars.Keys)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    ''' <summary>Reads an HTTP head byte by byte, so that nothing after it is taken: its first line, and its headers into headers.</summary>
    Private Function ReadHead(stream As Stream, headers As Dictionary(Of String, String)) As String
        Dim lines As New List(Of String), bytes As New List(Of Byte)
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            If b <> 10 Then
                bytes.Add(CByte(b))
                Continue Do
            End If
            Dim line = Encoding.ASCII.GetString(bytes.ToArray()).TrimEnd(ChrW(13))
            bytes.Clear()
            If line = "" Then Exit Do
            lines.Add(line)
        Loop
        For Each line In lines.Skip(1)
            Dim colon = line.IndexOf(":"c)
            headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Next
        Return lines(0)
    End Function

    Private Sub Write(stream As Stream, text As String, Optional payload As Byte() = Nothing)
        Dim bytes = Encoding.ASCII.GetBytes(text).Concat(If(payload, {})).ToArray()
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using raw = client.GetStream()
                Dim host = ReadHead(raw, New Dictionary(Of String, String)).Split(" "c)(1).Split(":"c)(0)
                Write(raw, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Using tls As New SslStream(raw)
                    tls.AuthenticateAsServer(Certificate)
                    Do
                        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), value As String = Nothing
                        Dim request = ReadHead(tls, headers)?.Split(" "c)
                        If request Is Nothing Then Exit Do
                        If headers.TryGetValue("Expect", value) Then Write(tls, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                        Dim body(If(headers.TryGetValue("Content-Length", value), CInt(value), 0) - 1) As Byte, read = 0
                        While read < body.Length
                            read += tls.Read(body, read, body.Length - read)
                        End While
                        Dim input As Stream = New MemoryStream(body)
                        If headers.TryGetValue("Content-Encoding", value) AndAlso value = "gzip" Then input = New GZipStream(input, CompressionMode.Decompress)
                        Dim text = New StreamReader(input).ReadToEnd(), answer As JObject = Nothing, status As Integer
                        SyncLock Calendars
                            status = Respond(request(0), host, request(1), headers, text, answer)
                        End SyncLock
                        Console.WriteLine($"{request(0)} {host} {request(1)} {status}")
                        Dim payload = If(answer Is Nothing, {}, Encoding.UTF8.GetBytes(answer.ToString()))
                        Write(tls, $"HTTP/1.1 {status} {If(status < 300, "OK", "Error")}{vbCrLf}Content-Type: application/json; charset=UTF-8{vbCrLf}Content-Length: {payload.Length}{vbCrLf}{vbCrLf}", payload)
                    Loop
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("connection ended: " & ex.Message)
        End Try
    End Sub

    Private Function ParseForm(text As String) As NameValueCollection
        Dim form As New NameValueCollection
        For Each pair In text.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim kv = (pair & "=").Split("="c).Select(Function(s) Uri.UnescapeDataString(s.Replace("+", " "))).ToArray()
            form(kv(0)) = kv(1)
        Next
        Return form
    End Function

    Private Function CalendarError(ByRef answer As JObject, status As Integer, message As String) As Integer
        answer = New JObject From {{"error", New JObject From {{"code", status}, {"message", message}}}}
        Return status
    End Function

    ''' <summary>Answers one request: its status, and its JSON in answer (Nothing for no body).</summary>
    Private Function Respond(method As String, host As String, target As String, headers As Dictionary(Of String, String), body As String, ByRef answer As JObject) As Integer
        Dim path = target.Split("?"c)(0), query = ParseForm(If(target.Contains("?"), target.Substring(target.IndexOf("?"c) + 1), ""))
        If host = "oauth2.googleapis.com" AndAlso method = "POST" AndAlso path = "/token" Then
            Dim form = ParseForm(body), grant = form("grant_type")
            ' Any nonempty code is accepted here, unlike Google, which takes only a code it issued
            ' for this client and redirect address.
            If Not ((grant = "authorization_code" AndAlso form("code") <> "") OrElse (grant = "refresh_token" AndAlso RefreshTokens.Contains(form("refresh_token")))) Then
                answer = New JObject From {{"error", "invalid_grant"}}
                Return 400
            End If
            ' Access tokens here are never rejected later, even though expires_in says 3600
            ' seconds. Google rejects a token with 401 once it has expired.
            answer = New JObject From {{"access_token", "at-" & Guid.NewGuid().ToString("N")}, {"token_type", "Bearer"}, {"expires_in", 3600}}
            AccessTokens.Add(answer("access_token"))
            If grant = "authorization_code" Then
                answer("refresh_token") = "rt-" & Guid.NewGuid().ToString("N")
                RefreshTokens.Add(answer("refresh_token"))
            End If
            Return 200
        End If

        Const Api = "/calendar/v3/"
        If host <> "www.googleapis.com" OrElse Not path.StartsWith(Api) Then Return CalendarError(answer, 404, "Not Found")
        Dim auth As String = Nothing
        If Not headers.TryGetValue("Authorization", auth) OrElse Not AccessTokens.Contains(auth.Replace("Bearer ", "")) Then Return CalendarError(answer, 401, "Invalid Credentials")
        Dim segments = path.Substring(Api.Length).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
        If method = "GET" AndAlso String.Join("/", segments) = "users/me/calendarList" Then
            answer = New JObject From {{"kind", "calendar#calendarList"}, {"items", New JArray(Calendars.Keys.Select(Function(id) New JObject From {{"id", id}}))}}
            Return 200
        End If
        Dim events As SortedDictionary(Of Integer, JObject) = Nothing, number As Integer
        If segments.Length < 3 OrElse segments.Length > 4 OrElse segments(0) <> "calendars" OrElse segments(2) <> "events" OrElse
           Not Calendars.TryGetValue(segments(1), events) Then Return CalendarError(answer, 404, "Not Found")

        If segments.Length = 3 AndAlso method = "POST" Then
            answer = JObject.Parse(body)
            number = NextEvent
            NextEvent += 1
            answer("id") = "ev" & number
            If answer("status") Is Nothing Then answer("status") = "confirmed"
            If answer("sequence") Is Nothing Then answer("sequence") = 0
            events(number) = answer
        ElseIf segments.Length = 3 Then
            ' A page token is the number of the first event not listed yet, so it stays good while earlier events go.
            Dim from = CInt(Val(query("pageToken")))
            ' Only pageToken is read from the query. Google also filters a listing by timeMin,
            ' timeMax, showDeleted and other parameters.
            Dim page = events.Where(Function(e) e.Key >= from).Take(PageSize + 1).ToList()
            answer = New JObject From {{"kind", "calendar#events"}, {"items", New JArray(page.Take(PageSize).Select(Function(e) e.Value))}}
            If page.Count > PageSize Then answer("nextPageToken") = page(PageSize).Key.ToString()
        ElseIf Not segments(3).StartsWith("ev") OrElse Not Integer.TryParse(segments(3).Substring(2), number) OrElse Not events.ContainsKey(number) Then
            Return CalendarError(answer, 404, "Not Found")
        ElseIf method = "GET" Then
            answer = events(number)
        ElseIf method = "PUT" Then
            answer = JObject.Parse(body)
            answer("id") = segments(3)
            events(number) = answer
        ElseIf method = "DELETE" Then
            ' The event is dropped outright here, so a later GET or DELETE of it gives 404. Google
            ' keeps a deleted event with status cancelled and answers a second delete with 410.
            events.Remove(number)
            Return 204
        End If
        Return 200
    End Function
End Module
