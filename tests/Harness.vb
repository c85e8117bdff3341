Imports System.IO
Imports System.IO.Pipes
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq

' What the tests share: the layout, the PN database, the Google stand-in and the programs, as
' backend.sh lays them out and starts them (RUN, GOOGLE_PORT, DISPLAY in the environment).
Public Module Harness
    Public ReadOnly RunDir As String = Environment.GetEnvironmentVariable("RUN")
    Public ReadOnly HandwerkDir As String = Path.Combine(RunDir, "HW")
    ' One suffix per test run, so that the stand-in's accounts of earlier runs do not meet these.
    Public ReadOnly RunId As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Function Account(name As String) As String
        Return name & "." & RunId & "@example.com"
    End Function

    ' ---- PN database ----
    Public Function Sql(text As String, ParamArray values() As Object) As DataTable
        ' Each call opens its own connection and closes it at End Using, so no connection is
        ' shared between calls. Values bind by position as @p0, @p1 and so on, so the SQL text
        ' must use those names; one name may appear twice, as @p1 does in AddAppointment.
        Using cn As New MySqlConnection("server=127.0.0.1;uid=pn;pwd=pn;database=pn_adressen")
            cn.Open()
            Dim cmd As New MySqlCommand(text, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable
            ' Load reads every row the reader returns. For DELETE and INSERT statements the table
            ' is simply empty, and callers ignore it.
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Public Sub ResetDatabase()
        ' Clears the four tables the tests fill, one statement each. The table name is
        ' concatenated into the text because identifiers cannot be bound as parameters.
        For Each table In {"Mitarb", "Kalendertermine", "KalenderTermineMitarbeiter", "KalenderTermine_MobilSenden"}
            Sql("DELETE FROM " & table)
        Next
    End Sub

    ''' <summary>Inserts a Kalendertermine row from date and hours and returns its ID.</summary>
    Public Function AddAppointment(mitNr As Integer, day As Date, fromHour As Integer, toHour As Integer, subject As String,
                                   Optional googleUid As String = Nothing, Optional lastUpdated As Date? = Nothing,
                                   Optional syncTime As Date? = Nothing) As Integer
        ' Time columns keep only the time of day, on the day 1899-12-30, so fromHour 9 is stored
        ' as 1899-12-30 09:00. bisDatum reuses @p1, so the appointment ends on the day it starts.
        ' Defaults are LastUpdated now and GoogleSyncTime two days ago. GoogleSyncMaster gets "PN"
        ' only when a Google UID is given; otherwise Nothing is passed for it.
        Sql("INSERT INTO Kalendertermine (MitarbeiterNr, vonDatum, vonZeit, bisDatum, bisZeit, Suchbegriff, Beschreibung, GoogleUID, LastUpdated, GoogleSyncTime, GoogleSyncMaster) " &
            "VALUES (@p0, @p1, @p2, @p1, @p3, @p4, '', @p5, @p6, @p7, @p8)",
            mitNr, day.Date, New Date(1899, 12, 30, fromHour, 0, 0), New Date(1899, 12, 30, toHour, 0, 0), subject,
            googleUid, If(lastUpdated, Now), If(syncTime, Now.AddDays(-2)), If(googleUid Is Nothing, Nothing, "PN"))
        ' The new ID is read back as the largest ID in the table. That is the row just inserted as
        ' long as nothing else inserts in between.
        Return CInt(Sql("SELECT MAX(ID) FROM Kalendertermine").Rows(0)(0))
    End Function

    Public Function Appointment(id As Integer) As DataRow
        ' Rows(0) throws when no row has this ID, rather than returning Nothing.
        Return Sql("SELECT * FROM Kalendertermine WHERE ID = @p0", id).Rows(0)
    End Function

    ' ---- Google stand-in, through the proxy as a person with curl would reach it ----
    Private ReadOnly Http As New HttpClient(New HttpClientHandler With {
        .Proxy = New WebProxy("http://127.0.0.1:" & Environment.GetEnvironmentVariable("GOOGLE_PORT")),
        .UseProxy = True, .AllowAutoRedirect = False})

    ''' <summary>Signs the account in and returns its refresh token.</summary>
    Public Function SignIn(account As String) As String
        ' Redirects are not followed by the shared client, so the answer stays a redirect whose
        ' Location carries the code. login_hint selects the account that is signed in.
        Dim redirect = Http.GetAsync("https://accounts.google.com/o/oauth2/v2/auth?response_type=code&redirect_uri=http://127.0.0.1:1/&login_hint=" & account).Result
        ' Takes the value after the first "=" in the first query part that contains "code=". For
        ' example "?code=abc&state=s" splits into "?code=abc" and "state=s", which yields "abc".
        Dim code = redirect.Headers.Location.Query.Split("&"c).First(Function(p) p.Contains("code=")).Split("="c)(1)
        ' Exchanges the authorization code at the token endpoint and keeps only its refresh_token.
        Return Token("authorization_code", "code", code)("refresh_token").ToString()
    End Function

    Public Function Token(grantType As String, name As String, value As String) As JObject
        Dim form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"grant_type", grantType}, {name, value}})
        ' The HTTP status is not checked, so an error answer is parsed and returned like any other
        ' JSON.
        Return JObject.Parse(Http.PostAsync("https://oauth2.googleapis.com/token", form).Result.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>One Calendar request as the account (its own token); returns the status and the JSON answer.</summary>
    Public Function Calendar(account As String, method As String, Optional eventPath As String = "", Optional body As JObject = Nothing, Optional refreshToken As String = Nothing) As Tuple(Of Integer, JObject)
        ' Every call obtains a fresh access token. Without a refreshToken argument it signs in
        ' first, so one Calendar call makes up to three requests before the calendar request
        ' itself.
        Dim access = Token("refresh_token", "refresh_token", If(refreshToken, SignIn(account)))("access_token").ToString()
        Dim request As New HttpRequestMessage(New HttpMethod(method), "https://www.googleapis.com/calendar/v3/calendars/" & Uri.EscapeDataString(account) & "/events" & eventPath)
        request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", access)
        If body IsNot Nothing Then request.Content = New StringContent(body.ToString(), System.Text.Encoding.UTF8, "application/json")
        Dim response = Http.SendAsync(request).Result
        Dim text = response.Content.ReadAsStringAsync().Result
        ' An empty body, as a DELETE may return, gives Nothing instead of a parse error. The
        ' status is returned as a number, for example 404.
        Return Tuple.Create(CInt(response.StatusCode), If(text = "", Nothing, JObject.Parse(text)))
    End Function

    Public Function AddGoogleEvent(account As String, summary As String, start As JObject, [end] As JObject, Optional description As String = "") As JObject
        ' Returns the created event as the server answers it, including id, updated and htmlLink,
        ' which SyncCycle reads later.
        Return Calendar(account, "POST", "", New JObject From {{"summary", summary}, {"description", description}, {"start", start}, {"end", [end]}}).Item2
    End Function

    Public Function Timed(value As Date) As JObject
        ' The zzz specifier appends the local offset, such as +02:00, so the instant stays
        ' unambiguous for the server.
        Return New JObject From {{"dateTime", value.ToString("yyyy-MM-dd'T'HH:mm:sszzz")}}
    End Function

    Public Function GoogleEvents(account As String) As JArray
        ' showDeleted=true keeps cancelled events in the list, with status "cancelled", which
        ' PnChangesReachGoogle relies on.
        Return CType(Calendar(account, "GET", "?showDeleted=true").Item2("items"), JArray)
    End Function

    ' ---- the programs ----
    Public Function Run(file As String, arguments As String, folder As String, Optional env As Dictionary(Of String, String) = Nothing) As Process
        ' UseShellExecute must be False for EnvironmentVariables to apply to the child process.
        Dim info As New ProcessStartInfo(file, arguments) With {.WorkingDirectory = folder, .UseShellExecute = False}
        For Each pair In If(env, New Dictionary(Of String, String))
            ' A Nothing value removes the variable from the child's environment, as ServiceRun
            ' does with DISPLAY; any other value adds or overrides it.
            If pair.Value Is Nothing Then info.EnvironmentVariables.Remove(pair.Key) Else info.EnvironmentVariables(pair.Key) = pair.Value
        Next
        ' Returns at once; each caller decides whether to wait for the exit.
        Return Process.Start(info)
    End Function

    Public Sub WaitUntil(condition As Func(Of Boolean), seconds As Integer, what As String)
        ' The condition is tested before the deadline, so a condition that is already true returns
        ' immediately, even with 0 seconds. Otherwise it polls every 200 ms and throws
        ' TimeoutException carrying "what" once the deadline has passed.
        Dim until = Now.AddSeconds(seconds)
        While Not condition()
            If Now > until Then Throw New TimeoutException(what)
            Thread.Sleep(200)
        End While
    End Sub

    Public Function ErrorLog(file As String) As String
        ' A missing file reads as an empty string, so Contains assertions fail with a message
        ' instead of throwing.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function
End Module

''' <summary>
''' The service as mono-service runs it, with a listener on its progress pipe, and its event log.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    Public ReadOnly ErrorFile As String = Path.Combine(RunDir, "C:", "Error.txt")
    Private ReadOnly lockFile As String = Path.Combine(RunDir, "service.lock")
    Private ReadOnly logDir As String = Path.Combine(RunDir, "eventlog", "GoogleCalendar_Service_NewLog")
    ''' <summary>
    ''' Counts taken at construction. Messages and Entries skip this many items, because the pipe
    ''' list and the log folder accumulate across runs.
    ''' </summary>
    Private ReadOnly firstEntry, firstMessage As Integer
    ' One listener on the progress pipe for all runs, as the pipe name is fixed.
    Private Shared ReadOnly PipeMessages As New List(Of String)
    Private Shared listener As Thread

    Public Sub New(intervalMs As Integer)
        ' The interval is written and flushed before mono-service starts, so the service process
        ' can read it.
        Using key = Microsoft.Win32.Registry.Users.CreateSubKey(".DEFAULT\Software\JalviTra\PN_Google_Service")
            key.SetValue("ServiceIntervall", intervalMs)
            key.Flush()
        End Using
        ' firstEntry is still 0 at this point, so Entries returns the full log and the count
        ' includes every earlier run.
        firstEntry = Entries().Count
        ' Removes the previous run's error file, so ErrorLog shows only this run's errors.
        If File.Exists(ErrorFile) Then File.Delete(ErrorFile)
        If listener Is Nothing Then
            ' Started only by the first ServiceRun. IsBackground keeps the endless loop from
            ' holding the test process open.
            listener = New Thread(AddressOf Listen) With {.IsBackground = True}
            listener.Start()
        End If
        ' Counted while firstMessage is still 0, so all messages so far are skipped later.
        firstMessage = Messages().Count
        ' DISPLAY is removed from the service's environment. After the launcher exits, the
        ' constructor waits up to 20 s for the lock file, whose content Stop reads as the process
        ' ID.
        Run("mono-service", "-l:" & lockFile & " -m:GoogleCalendar_Service " & Path.Combine(HandwerkDir, "Service", "GoogleCalendarService.exe"),
            RunDir, New Dictionary(Of String, String) From {{"DISPLAY", Nothing}}).WaitForExit()
        WaitUntil(Function() File.Exists(lockFile), 20, "service lock file")
    End Sub

    Private Shared Sub Listen()
        ' The pipe name is fixed, so only this single server exists. Each client connection is
        ' read to its end as one message, and then the pipe is disconnected to accept the next
        ' client.
        Using pipe As New NamedPipeServerStream("Pipe_PN_CalendarService", PipeDirection.In)
            Do
                pipe.WaitForConnection()
                ' The reader is not disposed, because disposing it would close the pipe stream
                ' that the loop reuses.
                Dim line = New StreamReader(pipe).ReadToEnd().Trim()
                ' Locked because Messages reads the list from the test thread.
                SyncLock PipeMessages
                    PipeMessages.Add(line)
                End SyncLock
                pipe.Disconnect()
            Loop
        End Using
    End Sub

    ''' <summary>The progress messages read from the pipe since this run's start.</summary>
    Public Function Messages() As List(Of String)
        SyncLock PipeMessages
            ' Copies under the lock, so the caller gets a snapshot that the listener cannot
            ' change.
            Return PipeMessages.Skip(firstMessage).ToList()
        End SyncLock
    End Function

    ''' <summary>This run's event log entries: time written and message.</summary>
    Public Function Entries() As List(Of Tuple(Of Date, String))
        Dim list As New List(Of Tuple(Of Date, String))
        If Not Directory.Exists(logDir) Then Return list
        ' Sorts by the number in the file name, so 10.log comes after 9.log rather than after
        ' 1.log; a non-numeric name makes CInt throw.
        For Each file In Directory.GetFiles(logDir, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f)))
            ' An entry file: header lines, then the message, ended by a NUL; one still being written is left for later.
            Dim lines = IO.File.ReadAllLines(file)
            Dim stamp = lines.FirstOrDefault(Function(l) l.StartsWith("TimeGenerated: "))
            ' Stops at the first file without a stamp instead of skipping it. This keeps later
            ' files from being counted ahead of it and keeps the firstEntry offset consistent.
            If stamp Is Nothing Then Exit For
            ' The 15-character prefix is cut off and 17 digits are parsed. The message is every
            ' line after ReplacementStrings, joined with LF, with NULs and spaces trimmed from
            ' both ends.
            list.Add(Tuple.Create(Date.ParseExact(stamp.Substring(15), "yyyyMMddHHmmssfff", Nothing),
                                  String.Join(vbLf, lines.SkipWhile(Function(l) Not l.StartsWith("ReplacementStrings")).Skip(1)).Trim(ChrW(0), " "c)))
        Next
        Return list.Skip(firstEntry).ToList()
    End Function

    Public Sub WaitForEntry(message As String, count As Integer, seconds As Integer)
        ' Counts entries whose message equals the text exactly and throws after the given seconds.
        WaitUntil(Function() Entries().Where(Function(e) e.Item2 = message).Count() >= count, seconds, "event log: " & message)
    End Sub

    ''' <summary>Stops the service as the service manager does (SIGTERM: OnStop) and waits for its end.</summary>
    Public Sub [Stop]()
        ' Without a lock file there is nothing to stop, so a second Stop, or Dispose after Stop,
        ' does nothing.
        If Not File.Exists(lockFile) Then Return
        Dim pid = CInt(File.ReadAllText(lockFile).Trim())
        ' kill with no option sends SIGTERM.
        Run("kill", pid.ToString(), RunDir).WaitForExit()
        ' The process has ended once its /proc folder is gone; the wait lasts up to 60 s.
        WaitUntil(Function() Not Directory.Exists("/proc/" & pid), 60, "service end")
        ' Removing the lock file makes later Stop calls no-ops, and it lets the next ServiceRun
        ' wait for a fresh lock file.
        File.Delete(lockFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class
