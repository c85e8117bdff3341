Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' One service cycle on prepared data: employee 1 (account A) has a token, employee 2 (account B)
''' only takes part in a PN appointment. Each Google event and PN row below carries one rule.
''' </summary>
Public Class SyncCycle
    Implements IDisposable

    ''' <summary>
    ''' Each test run gets fresh addresses, so earlier runs' calendars do not interfere.
    ''' </summary>
    Public ReadOnly A As String = Account("anna"), B As String = Account("bernd")
    Public ReadOnly Tomorrow As Date = Today.AddDays(1)
    Public ReadOnly NewTimed, NewAllDay, Cancelled, GoogleNewer, PnNewer, Equal, Retired As JObject
    Public ReadOnly RowCancelled, RowGoogleNewer, RowPnNewer, RowEqual, RowNewPn, RowRetired, RowLonely As Integer
    Public ReadOnly Service As ServiceRun
    Public ReadOnly Entries As List(Of Tuple(Of Date, String))

    Public Sub New()
        ResetDatabase()
        ' Employee 1 has account A and a refresh token from a real sign-in. Employee 2 has account
        ' B and a NULL token.
        Sql("INSERT INTO Mitarb VALUES (1, @p0, @p1), (2, @p2, NULL)", A, SignIn(A), B)
        NewTimed = AddGoogleEvent(A, "Neu bei Google", Timed(Tomorrow.AddHours(9)), Timed(Tomorrow.AddHours(10)), "kurz")
        ' All-day event with date-only bounds, given a 60-character description;
        ' GoogleChangesReachPn expects 50 characters in Beschreibung.
        NewAllDay = AddGoogleEvent(A, "Ganztags", New JObject From {{"date", Today.AddDays(3).ToString("yyyy-MM-dd")}},
                                   New JObject From {{"date", Today.AddDays(4).ToString("yyyy-MM-dd")}}, New String("x"c, 60))
        Cancelled = AddGoogleEvent(A, "Abgesagt", Timed(Tomorrow.AddHours(11)), Timed(Tomorrow.AddHours(12)))
        ' Deleted right after creation, so the server lists it as cancelled, while RowCancelled
        ' still points to it.
        Calendar(A, "DELETE", "/" & Cancelled("id").ToString())
        GoogleNewer = AddGoogleEvent(A, "Bei Google geändert", Timed(Tomorrow.AddHours(13)), Timed(Tomorrow.AddHours(14)))
        PnNewer = AddGoogleEvent(A, "Alt bei Google", Timed(Tomorrow.AddHours(15)), Timed(Tomorrow.AddHours(16)))
        Equal = AddGoogleEvent(A, "Gleich", Timed(Tomorrow.AddHours(17)), Timed(Tomorrow.AddHours(18)))
        Retired = AddGoogleEvent(A, "Im PN gelöscht", Timed(Tomorrow.AddHours(19)), Timed(Tomorrow.AddHours(20)))

        ' The last argument is LastUpdated: one day back where Google should win, one day ahead
        ' for RowPnNewer, and the event's own updated time for RowEqual and RowRetired. RowRetired
        ' is dated 100 years back.
        RowCancelled = AddAppointment(1, Tomorrow, 11, 12, "Abgesagt", Cancelled("id").ToString(), Now.AddDays(-1))
        RowGoogleNewer = AddAppointment(1, Tomorrow, 13, 14, "Alt im PN", GoogleNewer("id").ToString(), Now.AddDays(-1))
        RowPnNewer = AddAppointment(1, Tomorrow, 15, 16, "Im PN geändert", PnNewer("id").ToString(), Now.AddDays(1))
        RowEqual = AddAppointment(1, Tomorrow, 17, 18, "Gleich", Equal("id").ToString(), Updated(Equal))
        RowRetired = AddAppointment(1, Tomorrow.AddYears(-100), 19, 20, "Im PN gelöscht", Retired("id").ToString(), Updated(Retired))
        ' "verschwunden" matches no event ID on the server.
        RowLonely = AddAppointment(1, Tomorrow, 21, 22, "Bei Google verschwunden", "verschwunden", Now.AddDays(-1))
        ' No UID and no GoogleSyncMaster. Employees 1 and 2 are linked as participants on the next
        ' line.
        RowNewPn = AddAppointment(1, Tomorrow, 7, 8, "Neu im PN")
        Sql("INSERT INTO KalenderTermineMitarbeiter (KalID, MitarbeiterNr) VALUES (@p0, 1), (@p0, 2)", RowNewPn)
        ' Removes an earlier output file, so CancelledRowsAreQueued reads this cycle's file.
        If File.Exists(OutputFile) Then File.Delete(OutputFile)

        Service = New ServiceRun(3000)
        ' Stopping right after the first "Beende Sync" keeps a second cycle from changing the
        ' data. Entries are read after the stop, so the stop message is included.
        Service.WaitForEntry("Beende Sync", 1, 120)
        Service.Stop()
        Entries = Service.Entries()
    End Sub

    Public ReadOnly Property OutputFile As String
        Get
            Return Path.Combine(RunDir, "Temp", "GoogleSync_Output.xml")
        End Get
    End Property

    Private Shared Function Updated(googleEvent As JObject) As Date
        ' Converted to local time so it matches LastUpdated, which is stored as a local Date.
        Return DateTimeOffset.Parse(googleEvent("updated").ToString()).LocalDateTime
    End Function

    Public Function RowOf(googleEvent As JObject) As DataRow
        ' Throws if no row carries this event's ID.
        Return Sql("SELECT * FROM Kalendertermine WHERE GoogleUID = @p0", googleEvent("id").ToString()).Rows(0)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service was already stopped in the constructor, so this Stop returns at once.
        Service.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit creates one SyncCycle for all tests in this class, passes it to each constructor, and
''' disposes it after the last test.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of SyncCycle)

    Private ReadOnly cycle As SyncCycle

    Public Sub New(cycle As SyncCycle)
        Me.cycle = cycle
    End Sub

    ' From Google to PN: new timed and all-day events, a cancelled one, one newer on Google.
    <Fact>
    Public Sub GoogleChangesReachPn()
        Dim timed = cycle.RowOf(cycle.NewTimed)
        Assert.Equal("Neu bei Google", timed("Suchbegriff"))
        Assert.Equal(cycle.Tomorrow, timed("vonDatum"))
        Assert.Equal(New Date(1899, 12, 30, 9, 0, 0), timed("vonZeit"))
        Assert.Equal(New Date(1899, 12, 30, 10, 0, 0), timed("bisZeit"))
        Assert.Equal("Google", timed("GoogleSyncMaster"))
        Assert.Equal(cycle.NewTimed("htmlLink").ToString(), timed("GoogleEditURL"))

        Dim allDay = cycle.RowOf(cycle.NewAllDay)
        ' Expected: a one-day all-day event starts and ends on its first day, from 06:00 to 22:00.
        Assert.Equal(Today.AddDays(3), allDay("vonDatum"))
        Assert.Equal(Today.AddDays(3), allDay("bisDatum"))
        Assert.Equal(New Date(1899, 12, 30, 6, 0, 0), allDay("vonZeit"))
        Assert.Equal(New Date(1899, 12, 30, 22, 0, 0), allDay("bisZeit"))
        Assert.Equal(New String("x"c, 50), allDay("Beschreibung"))

        Dim cancelled = Appointment(cycle.RowCancelled)
        ' The cancelled event's row is moved back 100 years and loses its UID.
        Assert.Equal(cycle.Tomorrow.AddYears(-100), cancelled("vonDatum"))
        Assert.Equal(DBNull.Value, cancelled("GoogleUID"))
        Assert.Equal("Google", cancelled("GoogleSyncMaster"))

        Dim newer = Appointment(cycle.RowGoogleNewer)
        Assert.Equal("Bei Google geändert", newer("Suchbegriff"))
        Assert.Equal("Google", newer("GoogleSyncMaster"))
        ' Equal timestamps on both sides give GoogleSyncMaster "Sync".
        Assert.Equal("Sync", Appointment(cycle.RowEqual)("GoogleSyncMaster"))
    End Sub

    ' From PN to Google: a newer PN row, a new row with attendees, a retired row, a lonely row.
    <Fact>
    Public Sub PnChangesReachGoogle()
        Dim events = GoogleEvents(cycle.A)
        ' First throws if no event has the ID, so a missing event fails the test.
        Dim byId = Function(id As String) events.Cast(Of JObject)().First(Function(e) e("id").ToString() = id)

        Assert.Equal("Im PN geändert", byId(cycle.PnNewer("id").ToString())("summary").ToString())
        Assert.Equal("PN", Appointment(cycle.RowPnNewer)("GoogleSyncMaster"))

        Dim added = Appointment(cycle.RowNewPn)
        Assert.Equal("PN", added("GoogleSyncMaster"))
        Dim created = byId(added("GoogleUID").ToString())
        Assert.Equal("Neu im PN", created("summary").ToString())
        Assert.Equal(cycle.Tomorrow.AddHours(7), DateTimeOffset.Parse(created("start")("dateTime").ToString()).LocalDateTime)
        ' Emails are sorted before comparing, so both participants must be present regardless of
        ' the server's order.
        Assert.Equal({cycle.A, cycle.B}, created("attendees").Select(Function(a) a("email").ToString()).OrderBy(Function(m) m))

        Assert.Equal("cancelled", byId(cycle.Retired("id").ToString())("status").ToString())
        Assert.Equal(DBNull.Value, Appointment(cycle.RowRetired)("GoogleUID"))

        Dim lonely = Appointment(cycle.RowLonely)
        Assert.Equal(DBNull.Value, lonely("GoogleUID"))
        Assert.Equal("PN", lonely("GoogleSyncMaster"))
    End Sub

    ' The rows retired by Google cancellations are queued after the cycle.
    <Fact>
    Public Sub CancelledRowsAreQueued()
        Dim output As New DataSet
        output.ReadXml(cycle.OutputFile)
        ' The output XML's first table holds exactly one row, the RowCancelled ID.
        Assert.Equal(New String() {cycle.RowCancelled.ToString()}, output.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("ID").ToString()))
        ' Exactly one queue entry: RowCancelled for employee 1.
        Dim queued = Sql("SELECT KalID, MitNr FROM KalenderTermine_MobilSenden").Rows
        Assert.Equal(1, queued.Count)
        Assert.Equal(cycle.RowCancelled, queued(0)("KalID"))
        Assert.Equal(1, queued(0)("MitNr"))
    End Sub

    ' The progress messages arrive on the pipe, one per line.
    <Fact>
    Public Sub ProgressReachesThePipe()
        Dim messages = cycle.Service.Messages()
        Assert.Contains("Mitarbeiter: 1 mit dem Konto: " & cycle.A & " wird synchronisiert", messages)
        Assert.Contains(cycle.A & ": Verarbeite 7 Termine", messages)
        ' The messages are compared whole, so the wording and every count must match exactly.
        Assert.Contains("Google: Es wurden 1 Termin(e) entfernt, 1 Termin(e) editiert und 1 Termin(e) addiert.", messages)
        Assert.Contains("PN: Es wurden 2 Termin(e) entfernt, 1 Termin(e) editiert und 2 Termin(e) addiert.", messages)
    End Sub

    ' Start, one cycle and stop stand in the event log.
    <Fact>
    Public Sub StartCycleAndStopAreLogged()
        ' Exactly these four entries in this order, which proves that one cycle ran between start
        ' and stop.
        Assert.Equal(New String() {"GoogleCalendar_Service wird gestartet", "Starte Sync", "Beende Sync", "GoogleCalendar_Service wird beendet"},
                     cycle.Entries.Select(Function(e) e.Item2))
    End Sub
End Class

Public Class ServiceRunTests
    ' The pause between cycles is the registry value ServiceIntervall, read each cycle.
    <Fact>
    Public Sub NextCycleFollowsThePause()
        ' Empty tables keep both cycles short.
        ResetDatabase()
        Using service As New ServiceRun(4000)
            service.WaitForEntry("Starte Sync", 2, 30)
            Dim entries = service.Entries()
            Dim firstEnd = entries.First(Function(e) e.Item2 = "Beende Sync").Item1
            Dim secondStart = entries.Where(Function(e) e.Item2 = "Starte Sync").ElementAt(1).Item1
            ' With a 4000 ms interval, the gap from the first cycle's end to the second start must
            ' be between 3900 and 9000 ms.
            Assert.InRange((secondStart - firstEnd).TotalMilliseconds, 3900, 9000)
        End Using
    End Sub

    ' Error paths: a revoked token is logged, its employee is not synced and the others still sync; a
    ' calendar the token cannot open costs only that employee the Add and Delete steps.
    <Fact>
    Public Sub GoogleFailuresStayWithTheirEmployee()
        ResetDatabase()
        Dim other = Account("otto"), ok = Account("olga")
        ' Employee 4 has a token that was never issued. Employee 2 has account nina but the token
        ' of account otto. Employee 3 has a valid token for its own account.
        Sql("INSERT INTO Mitarb VALUES (4, @p0, 'refresh-nie-ausgegeben'), (2, @p1, @p2), (3, @p3, @p4)",
            Account("rita"), Account("nina"), SignIn(other), ok, SignIn(ok))
        Dim ninasRow = AddAppointment(2, Today.AddDays(1), 9, 10, "Nina")
        Dim olgasRow = AddAppointment(3, Today.AddDays(1), 9, 10, "Olga")
        Using service As New ServiceRun(3000)
            service.WaitForEntry("Beende Sync", 1, 120)
            service.Stop()
            Dim log = ErrorLog(service.ErrorFile)
            ' The revoked-token error must appear in the log in exactly this form.
            Assert.Contains("Error:""invalid_grant"", Description:""Token has been revoked."", Uri:""""", log)
            Assert.Contains("Not Found", log)
            ' No progress message names employee 4's account, so that employee was never synced.
            Assert.DoesNotContain(service.Messages(), Function(m) m.Contains(Account("rita")))
        End Using
        ' Nina's row got no UID, while Olga's row reached her calendar under the UID written back.
        Assert.Equal(DBNull.Value, Appointment(ninasRow)("GoogleUID"))
        Dim olgas = Appointment(olgasRow)
        Assert.Equal("PN", olgas("GoogleSyncMaster"))
        Assert.Contains(GoogleEvents(ok), Function(e) e("id").ToString() = olgas("GoogleUID").ToString())
    End Sub

    ' Without hw2000.ini the service stops at start and never syncs.
    <Fact>
    Public Sub WithoutIniTheServiceStops()
        Dim ini = Path.Combine(HandwerkDir, "hw2000.ini")
        ' Restored in Finally, so later tests find the file even when this test fails.
        File.Move(ini, ini & ".weg")
        Try
            Using service As New ServiceRun(3000)
                ' Waits up to 30 s for the service's own stop entry; Starte Sync must never have
                ' been logged.
                service.WaitForEntry("GoogleCalendar_Service wird beendet", 1, 30)
                service.Stop()
                Assert.DoesNotContain(service.Entries(), Function(e) e.Item2 = "Starte Sync")
            End Using
        Finally
            File.Move(ini & ".weg", ini)
        End Try
    End Sub
End Class
