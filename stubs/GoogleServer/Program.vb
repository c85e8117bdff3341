' Stand-in for Google's sign-in (accounts.google.com, oauth2.googleapis.com) and the Calendar API
' server (www.googleapis.com), which cannot be reached here. It listens on 127.0.0.1 as an HTTPS
' proxy: it answers CONNECT for those three hosts only and then serves TLS itself with a
' certificate from the CA that backend.sh up makes. Accounts, tokens and events live in a JSON file.
' Usage: GoogleServer PORT STATE.json CERT.pfx
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Module Program
    ReadOnly Hosts As String() = {"accounts.google.com", "oauth2.googleapis.com", "www.googleapis.com"}
    Dim certificate As X509Certificate2
    Dim statePath As String
    Dim state As JsonObject
    ReadOnly stateLock As New Object

    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        statePath = args(1)
        certificate = X509CertificateLoader.LoadPkcs12FromFile(args(2), "")
        state = If(File.Exists(statePath), JsonNode.Parse(File.ReadAllText(statePath)).AsObject(),
                   New JsonObject From {{"codes", New JsonObject}, {"refresh", New JsonObject}, {"access", New JsonObject}, {"calendars", New JsonObject}})
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Try
                Dim raw = client.GetStream()
                Dim connect = ReadHead(raw)
                Dim parts = connect(0).Split(" "c)
                Dim host = parts(1).Split(":"c)(0)
                If parts(0) <> "CONNECT" OrElse Not Hosts.Contains(host) Then
                    WriteText(raw, "HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                    Return
                End If
                WriteText(raw, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Using tls As New SslStream(raw)
                    tls.AuthenticateAsServer(certificate)
                    Dim head = ReadHead(tls)
                    Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each line In head.Skip(1)
                        Dim colon = line.IndexOf(":"c)
                        If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                    Next
                    Dim body = ReadBody(tls, headers)
                    Dim request = head(0).Split(" "c)
                    Dim response As Reply
                    SyncLock stateLock
                        response = Handle(host, request(0), request(1), headers, body)
                        If response.Changed Then File.WriteAllText(statePath, state.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
                    End SyncLock
                    Dim payload = Encoding.UTF8.GetBytes(If(response.Json?.ToJsonString(), ""))
                    Dim text As New StringBuilder($"HTTP/1.1 {response.Status} {CType(response.Status, HttpStatusCode)}" & vbCrLf)
                    If response.Location IsNot Nothing Then text.Append("Location: " & response.Location & vbCrLf)
                    If payload.Length > 0 Then text.Append("Content-Type: application/json; charset=UTF-8" & vbCrLf)
                    ' Each connection answers one request and then closes, while Google's servers
                    ' keep connections open for more requests.
                    text.Append($"Content-Length: {payload.Length}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    WriteText(tls, text.ToString())
                    tls.Write(payload)
                    tls.Flush()
                End Using
            Catch ex As Exception
                Console.WriteLine("connection: " & ex.Message)
            End Try
        End Using
    End Sub

    Structure Reply
        Public Status As Integer
        Public Json As JsonNode
        Public Location As String
        Public Changed As Boolean
    End Structure

    Function Answer(status As Integer, json As JsonNode, Optional changed As Boolean = False) As Reply
        Return New Reply With {.Status = status, .Json = json, .Changed = changed}
    End Function

    Function Handle(host As String, method As String, target As String, headers As Dictionary(Of String, String), body As String) As Reply
        Dim path = target.Split("?"c)(0)
        Dim query = ParseForm(If(target.Contains("?"), target.Substring(target.IndexOf("?"c) + 1), ""))
        Select Case host
            Case "accounts.google.com"
                Return SignIn(query)
            Case "oauth2.googleapis.com"
                If method = "POST" AndAlso path = "/token" Then Return IssueToken(ParseForm(body))
            Case "www.googleapis.com"
                If path.StartsWith("/calendar/v3/calendars/") Then Return Calendar(method, path.Substring(23).Split("/"c), query, headers, body)
        End Select
        Return Answer(404, GoogleError(404, "notFound", "Not Found"))
    End Function

    ' Authorization endpoint: signs in the account named by login_hint and sends the browser back.
    Function SignIn(query As Dictionary(Of String, String)) As Reply
        ' Unlike Google's sign-in, which shows login and consent pages, this signs in whatever
        ' account login_hint names at once, rejects requests without login_hint and checks neither
        ' client_id nor scope.
        Dim account = query.GetValueOrDefault("login_hint")
        If String.IsNullOrEmpty(account) OrElse Not query.ContainsKey("redirect_uri") Then
            Return Answer(400, New JsonObject From {{"error", "invalid_request"}, {"error_description", "login_hint and redirect_uri are required"}})
        End If
        Dim code = NewToken("code")
        state("codes")(code) = account
        Calendars().TryAdd(account, New JsonArray)
        Dim location = query("redirect_uri") & If(query("redirect_uri").Contains("?"), "&", "?") & "code=" & Uri.EscapeDataString(code)
        If query.ContainsKey("state") Then location &= "&state=" & Uri.EscapeDataString(query("state"))
        Return New Reply With {.Status = 302, .Location = location, .Changed = True}
    End Function

    ' Token endpoint: a code or an issued refresh token gives an access token of the same account.
    Function IssueToken(form As Dictionary(Of String, String)) As Reply
        Dim account As String = Nothing
        Dim refreshToken As String = Nothing
        ' The client_id, client_secret and redirect_uri of a token request are never checked here,
        ' unlike Google's token endpoint, which rejects an unknown client.
        Select Case form.GetValueOrDefault("grant_type")
            Case "authorization_code"
                Dim codes = state("codes").AsObject()
                Dim code = form.GetValueOrDefault("code", "")
                If codes.ContainsKey(code) Then
                    account = codes(code).GetValue(Of String)()
                    codes.Remove(code)
                    ' A refresh token is issued on every code exchange here, whereas Google issues
                    ' one only when offline access was requested.
                    refreshToken = NewToken("refresh")
                    state("refresh")(refreshToken) = account
                End If
            Case "refresh_token"
                Dim token = form.GetValueOrDefault("refresh_token", "")
                If state("refresh").AsObject().ContainsKey(token) Then account = state("refresh")(token).GetValue(Of String)()
        End Select
        If account Is Nothing Then
            Return Answer(400, New JsonObject From {{"error", "invalid_grant"}, {"error_description", If(form.GetValueOrDefault("grant_type") = "refresh_token", "Token has been revoked.", "Bad Request")}})
        End If
        Dim accessToken = NewToken("access")
        state("access")(accessToken) = account
        ' expires_in says 3599 seconds, but access tokens stored here are never expired or
        ' removed, whereas Google's stop working after about an hour.
        Dim reply As New JsonObject From {{"access_token", accessToken}, {"expires_in", 3599}, {"token_type", "Bearer"}, {"scope", "https://www.googleapis.com/auth/calendar"}}
        If refreshToken IsNot Nothing Then reply("refresh_token") = refreshToken
        Return Answer(200, reply, True)
    End Function

    ' Events of the calendar calendars/{id}/events[/{eventId}], opened only by its own account's token.
    Function Calendar(method As String, segments As String(), query As Dictionary(Of String, String), headers As Dictionary(Of String, String), body As String) As Reply
        Dim bearer = headers.GetValueOrDefault("Authorization", "")
        Dim token = If(bearer.StartsWith("Bearer "), bearer.Substring(7), "")
        If Not state("access").AsObject().ContainsKey(token) Then
            Return Answer(401, GoogleError(401, "authError", "Invalid Credentials"))
        End If
        Dim calendarId = Uri.UnescapeDataString(segments(0))
        ' Only the account's own calendar, addressed by its account name, is served; Google also
        ' accepts the alias primary and calendars shared with the account, which get 404 here.
        If segments.Length < 2 OrElse segments(1) <> "events" OrElse calendarId <> state("access")(token).GetValue(Of String)() Then
            Return Answer(404, GoogleError(404, "notFound", "Not Found"))
        End If
        Dim events = Calendars()(calendarId).AsArray()
        Dim eventId = If(segments.Length > 2, Uri.UnescapeDataString(segments(2)), Nothing)
        Dim found = events.FirstOrDefault(Function(e) e("id").GetValue(Of String)() = eventId)
        Dim now = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'.000Z'")
        Select Case method
            Case "GET"
                If eventId IsNot Nothing Then Return If(found Is Nothing, Answer(404, GoogleError(404, "notFound", "Not Found")), Answer(200, found.DeepClone()))
                Dim items As New JsonArray
                Dim showDeleted = query.GetValueOrDefault("showDeleted") = "true"
                Dim maxResults = CInt(query.GetValueOrDefault("maxResults", "250"))
                For Each item In events
                    If item("status").GetValue(Of String)() = "cancelled" AndAlso Not showDeleted Then Continue For
                    If query.ContainsKey("timeMax") AndAlso EventTime(item("start")) >= DateTimeOffset.Parse(query("timeMax")) Then Continue For
                    If query.ContainsKey("timeMin") AndAlso EventTime(item("end")) <= DateTimeOffset.Parse(query("timeMin")) Then Continue For
                    ' Items beyond maxResults are dropped and no nextPageToken is returned, so
                    ' there is no second page, unlike Google, which pages the rest.
                    If items.Count < maxResults Then items.Add(item.DeepClone())
                Next
                Return Answer(200, New JsonObject From {{"kind", "calendar#events"}, {"items", items}})
            Case "POST"
                If eventId IsNot Nothing Then Exit Select
                Dim created = JsonNode.Parse(body).AsObject()
                ' Any id in the posted body is overwritten, while Google keeps a valid id given by
                ' the client.
                created("id") = Guid.NewGuid().ToString("N")
                created("status") = "confirmed"
                created("updated") = now
                created("htmlLink") = "https://www.google.com/calendar/event?eid=" & created("id").GetValue(Of String)()
                events.Add(created)
                Return Answer(200, created.DeepClone(), True)
            Case "PUT"
                If found Is Nothing Then Return Answer(404, GoogleError(404, "notFound", "Not Found"))
                Dim replaced = JsonNode.Parse(body).AsObject()
                replaced("id") = eventId
                If replaced("status") Is Nothing Then replaced("status") = "confirmed"
                replaced("updated") = now
                replaced("htmlLink") = found("htmlLink").GetValue(Of String)()
                events(events.IndexOf(found)) = replaced
                Return Answer(200, replaced.DeepClone(), True)
            Case "DELETE"
                If found Is Nothing Then Return Answer(404, GoogleError(404, "notFound", "Not Found"))
                If found("status").GetValue(Of String)() = "cancelled" Then Return Answer(410, GoogleError(410, "deleted", "Resource has been deleted"))
                found("status") = "cancelled"
                found("updated") = now
                Return Answer(204, Nothing, True)
        End Select
        Return Answer(405, GoogleError(405, "methodNotAllowed", "Method Not Allowed"))
    End Function

    ' Start or end of an event: dateTime for a timed event, date (UTC midnight) for an all-day one.
    Function EventTime(value As JsonNode) As DateTimeOffset
        If value?("dateTime") IsNot Nothing Then Return DateTimeOffset.Parse(value("dateTime").GetValue(Of String)())
        If value?("date") IsNot Nothing Then Return New DateTimeOffset(DateTime.Parse(value("date").GetValue(Of String)()), TimeSpan.Zero)
        Return DateTimeOffset.MinValue
    End Function

    Function Calendars() As JsonObject
        Return state("calendars").AsObject()
    End Function

    Function GoogleError(code As Integer, reason As String, message As String) As JsonObject
        Return New JsonObject From {{"error", New JsonObject From {
            {"code", code}, {"message", message},
            {"errors", New JsonArray(New JsonObject From {{"domain", "global"}, {"reason", reason}, {"message", message}})}}}}
    End Function

    Function NewToken(kind As String) As String
        Return kind & "-" & Convert.ToHexString(RandomNumberGenerator.GetBytes(16)).ToLowerInvariant()
    End Function

    Function ParseForm(text As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each pair In text.Split("&"c, StringSplitOptions.RemoveEmptyEntries)
            Dim kv = pair.Split("="c, 2)
            values(Uri.UnescapeDataString(kv(0).Replace("+", " "))) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1).Replace("+", " ")), "")
        Next
        Return values
    End Function

    ' Request line and header lines up to the blank line.
    Function ReadHead(stream As Stream) As List(Of String)
        Dim lines As New List(Of String)
        Do
            Dim line = ReadLine(stream)
            If line = "" Then Return lines
            lines.Add(line)
        Loop
    End Function

    Function ReadBody(stream As Stream, headers As Dictionary(Of String, String)) As String
        Dim data As New MemoryStream
        If headers.ContainsKey("Content-Length") Then
            Dim length = CInt(headers("Content-Length"))
            Dim buffer(length - 1) As Byte
            stream.ReadExactly(buffer, 0, length)
            data.Write(buffer, 0, length)
        ElseIf headers.GetValueOrDefault("Transfer-Encoding", "").Contains("chunked") Then
            Do
                Dim size = Convert.ToInt32(ReadLine(stream).Split(";"c)(0), 16)
                If size = 0 Then ReadLine(stream) : Exit Do
                Dim buffer(size - 1) As Byte
                stream.ReadExactly(buffer, 0, size)
                data.Write(buffer, 0, size)
                ReadLine(stream)
            Loop
        End If
        data.Position = 0
        If headers.GetValueOrDefault("Content-Encoding", "") = "gzip" Then
            Using unzip As New GZipStream(data, CompressionMode.Decompress), reader As New StreamReader(unzip)
                Return reader.ReadToEnd()
            End Using
        End If
        Return Encoding.UTF8.GetString(data.ToArray())
    End Function

    ' One line, read byte by byte so that nothing of the body or of the TLS handshake after a
    ' CONNECT is consumed; "" at the end of the stream.
    Function ReadLine(stream As Stream) As String
        Dim line As New StringBuilder
        Do
            Dim b = stream.ReadByte()
            If b < 0 OrElse b = 10 Then Return line.ToString().TrimEnd(ChrW(13))
            line.Append(ChrW(b))
        Loop
    End Function

    Sub WriteText(stream As Stream, text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub
End Module
