' Runs as a Windows service that keeps appointments in a local database in step with each
' employee's Google Calendar. The database is Access through ACE OLE DB or MySQL, picked from an
' INI file in OnStart. A thread-pool worker loops DoNextExecution and sleeps for a registry-set
' interval until OnStop sets stopping. Each cycle walks every employee with a stored refresh
' token, builds the shared service object in GetGredentials, then calls GetEvents, AddEventFromPN,
' DeleteEventFromPN and DeleteLonleyPN for that backend. The current account lives in instance
' fields, so these calls run one after another.
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Globalization
Imports System.Data.OleDb
Imports System.IO
Imports System.Timers
Imports Microsoft.Win32
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Auth.OAuth2.Flows
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports System.IO.Pipes
Imports Google
Imports System.Reflection

''' <summary>
''' Holds both the service entry point and the whole sync engine. Everything about the account being
''' synced is kept in instance fields, so the sync methods rely on running one at a time on the
''' worker thread.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class GoogleCalendar_Service
    Inherits System.ServiceProcess.ServiceBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Base disposal sits in Finally so ServiceBase releases its own resources even when
            ' disposing the designer components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Hier ist die Hauptausführung Ihres Diensts.
    <System.MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' The process hosts a single service instance. ServiceBase.Run hands it to the Service
        ' Control Manager and returns only after the service has stopped.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New GoogleCalendar_Service()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Wird vom Komponenten-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Komponenten-Designer erforderlich.
    'Das Bearbeiten ist mit dem Komponenten-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog()
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GoogleCalendar_Service
        '
        Me.ServiceName = "GoogleCalendar_Service"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Gets its Source in the constructor. OnStart, OnStop and DoNextExecution write start, stop
    ''' and per-cycle markers here, while sync errors go to the file log of WriteErrorLog instead.
    ''' </summary>
    Friend WithEvents EventLog1 As EventLog

    ''' <summary>
    ''' Set by OnStop and read by the worker loop only between cycles, so a stop request takes
    ''' effect after the current sync and its pause.
    ''' </summary>
    Dim stopping As Boolean
    ''' <summary>
    ''' Created unsignaled in the constructor and set by ServiceWorkerThread when its loop ends;
    ''' OnStop waits on it.
    ''' </summary>
    Dim stoppedEvent As ManualResetEvent
    Public thisTimer As System.Timers.Timer
    ''' <summary>
    ''' Becomes True only once OnStart queues the worker. OnStop waits for stoppedEvent only in that
    ''' case, because otherwise nothing would ever set the event.
    ''' </summary>
    Public IsRunning As Boolean
    ''' <summary>
    ''' 15000 ms is 15 seconds, the same default ServiceWorkerThread writes to the registry and
    ''' falls back to.
    ''' </summary>
    Public TimerIntervall As Integer = 15000

    ''' <summary>
    ''' Rebuilt by GetGredentials for each successfully authorized account and used by AddEvents,
    ''' DeleteEvents and GetEvents_* for every Google request.
    ''' </summary>
    Dim service As CalendarService

    ''' <summary>
    ''' Reset to Nothing before each account. If it is still Nothing after GetGredentials, all sync
    ''' steps of that account are skipped.
    ''' </summary>
    Dim OAUth2Credential As UserCredential = Nothing

    ''' <summary>
    ''' Set in OnStart from the INI settings. Its If/Else sets at most one of the two flags, and
    ''' DoNextExecution runs the matching sync path.
    ''' </summary>
    Dim AccessDB As Boolean = False
    Dim MySqlDB As Boolean = False

    ''' <summary>
    ''' Holds the INI Datenpfad with "Adressen.mdb" appended by OnStart, so the INI value must end
    ''' in a path separator for the file to be found.
    ''' </summary>
    Dim AccessDatenpfad As String = String.Empty
    ''' <summary>
    ''' Read from the INI in OnStart and concatenated into the connection string of every MySQL
    ''' method; MySqlAdressen is the database name.
    ''' </summary>
    Dim MySqlServer As String = String.Empty
    Dim MySqlPort As String = String.Empty
    Dim MySqlUser As String = String.Empty
    Dim MySqlPW As String = String.Empty
    Dim MySqlAdressen As String = String.Empty

    ''' <summary>
    ''' Refresh token of the account being synced, copied from Mitarb.GoogleCalReToken and read by
    ''' GetGredentials.
    ''' </summary>
    Dim RefreshToken As String = String.Empty

    ''' <summary>
    ''' Collects the local ID and employee number of each row whose Google event came back
    ''' cancelled. Its columns come from CreateOutputTable, and DoNextExecution dumps it to XML and
    ''' copies each row to KalenderTermine_MobilSenden. Being a field, it spans every account of a
    ''' cycle.
    ''' </summary>
    Dim dtOutput As New DataTable("Calendar_DeletedItems")

    ''' <summary>
    ''' Passed as the scopes of the authorization flow in GetGredentials. OnStart and each account
    ''' loop add the Calendar scope to it.
    ''' </summary>
    Dim scopes As IList(Of String) = New List(Of String)
    ''' <summary>
    ''' Employee number and calendar ID of the account being synced. AddEvents reads Cal_ID from
    ''' here as its insert target, and the status texts of AddEvents and DeleteEvents use both
    ''' values.
    ''' </summary>
    Dim MitNr As Integer
    Dim Cal_ID As String = String.Empty
    ''' <summary>
    ''' Text for the next PipeClient_Send call, which sends whatever is stored here, so it must be
    ''' set before each call.
    ''' </summary>
    Dim Msg As String = String.Empty
    ''' <summary>
    ''' Upper end of the Google list window in months. GetEvents_* lower it by one whenever a
    ''' request returns a full page of 2500 events; being a field, the lowered value carries over to
    ''' later accounts and cycles.
    ''' </summary>
    Dim MonthsToSync As Integer = 12

    ''' <summary>
    ''' Set on Google or token errors. While True, GetRefreshToken_* skips the Add and Delete steps
    ''' of the current account; it is cleared before each account's steps.
    ''' </summary>
    Dim skipGoogleAccount As Boolean = False

    Private Property folder As Object

    ''' <summary>
    ''' Per-account tallies, zeroed before each account. The PN counters count rows written locally;
    ''' the Google counters count events inserted, updated or deleted in Google.
    ''' </summary>
    Dim countDeletedEventsPN, countCreatedEventsPN, countEditedEventsPN As Integer
    Dim countDeletedEventsGoogle, countCreatedEventsGoogle, countEditedEventsGoogle As Integer
    ''' <summary>
    ''' Writes a refresh token into Mitarb.GoogleCalReToken for one employee through an adapter and
    ''' a command builder. It returns True whenever the outer block completes, even when the inner
    ''' Update failed and was only logged. False comes only from errors such as a failed open or
    ''' fill.
    ''' </summary>
    Private Function SetRefreshToken_Access(MitNr As Integer, _RefreshToken As String) As Boolean
        Dim cn As OleDbConnection = Nothing
        Try
            Dim MitarbeiterDS As New DataSet
            Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
            cn = New OleDbConnection(cnString)
            Dim MitarbeiterCMD As New OleDbCommand
            Dim MitarbeiterDA As New OleDbDataAdapter
            cn.Open()
            MitarbeiterCMD.Connection = cn
            ' MitNr is an Integer, so concatenating it yields a plain numeric comparison in the
            ' SQL.
            MitarbeiterCMD.CommandText = "Select Nr, GoogleCalReToken From Mitarb where Nr = " & MitNr
            MitarbeiterDA.SelectCommand = MitarbeiterCMD
            ' AddWithKey loads the primary key of Mitarb, which OleDbCommandBuilder needs to
            ' generate the UPDATE used below.
            MitarbeiterDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            MitarbeiterDA.Fill(MitarbeiterDS)
            ' With no Mitarb row for MitNr nothing is written, yet the method still returns True.
            If MitarbeiterDS.Tables(0).Rows.Count > 0 Then
                Msg = "Speichere Token für Mitarbeiter: " & MitNr
                PipeClient_Send()
                For Each row As DataRow In MitarbeiterDS.Tables(0).Rows
                    row.BeginEdit()
                    row("GoogleCalReToken") = _RefreshToken
                    row.EndEdit()
                    ' The builder attaches itself to the adapter and supplies its UPDATE command
                    ' when Update runs.
                    Dim catcmd2 As OleDbCommandBuilder = New OleDbCommandBuilder(MitarbeiterDA)
                    Try
                        MitarbeiterDA.Update(MitarbeiterDS.Tables(0))
                        Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"
                        PipeClient_Send()
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                Next
            End If

            cn.Close()

            Return True
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes a refresh token for one employee with an explicit UPDATE, using the SELECT only to
    ''' check that the employee exists. True means the UPDATE ran. When no row matches, execution
    ''' reaches End Function and the default False is returned.
    ''' </summary>
    Private Function SetRefreshToken_MySQL(MitNr As Integer, _RefreshToken As String) As Boolean
        Dim cn As MySqlConnection = Nothing
        Try
            Dim MitarbeiterDS As New DataSet
            ' Same connection string as every MySQL method: credentials from the INI, 120-second
            ' connect and command timeouts, and compression.
            Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            cn = New MySqlConnection(cnString)
            Dim MitarbeiterCMD As New MySqlCommand
            Dim MitarbeiterDA As New MySqlDataAdapter
            cn.Open()
            MitarbeiterCMD.Connection = cn
            MitarbeiterCMD.CommandText = "Select Nr,GoogleCalReToken From Mitarb where Nr = @MitNr"
            MitarbeiterDA.SelectCommand = MitarbeiterCMD
            ' MySQL parameters bind by name, so @MitNr matches here by its name, unlike the
            ' positional OLE DB parameters of the Access methods.
            MitarbeiterDA.SelectCommand.Parameters.Add("@MitNr", MySqlDbType.Int32).Value = MitNr
            MitarbeiterDA.Fill(MitarbeiterDS)

            If MitarbeiterDS.Tables(0).Rows.Count > 0 Then
                Msg = "Speichere Token für Mitarbeiter: " & MitNr
                PipeClient_Send()
                Dim cmd As MySqlCommand = New MySqlCommand
                cmd.Connection = cn
                cmd.CommandText = "UPDATE Mitarb SET GoogleCalReToken = @GoogleCalReToken WHERE Nr = @MitNr"
                cmd.Parameters.AddWithValue("@GoogleCalReToken", _RefreshToken)
                cmd.Parameters.AddWithValue("@MitNr", MitNr)

                Try
                    cmd.ExecuteNonQuery()
                    ' The connection is closed on both outcomes before returning, since the outer
                    ' Catch does not close it.
                    cn.Close()
                    Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"
                    PipeClient_Send()
                    Return True
                Catch ex As Exception
                    cn.Close()
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    Return False
                End Try

            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Access entry point of a sync cycle. It loads every employee whose GoogleCalReToken is
    ''' neither Null nor empty and syncs their calendars one by one. An exception inside the loop is
    ''' caught outside it, so the remaining employees wait for the next cycle.
    ''' </summary>
    Private Sub GetRefreshToken_Access()
        Dim cn As OleDbConnection = Nothing
        Try
            Dim MitarbeiterDS As New DataSet
            Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
            cn = New OleDbConnection(cnString)
            Dim MitarbeiterCMD As New OleDbCommand
            Dim MitarbeiterDA As New OleDbDataAdapter
            cn.Open()
            MitarbeiterCMD.Connection = cn
            MitarbeiterCMD.CommandText = "Select * From Mitarb where not GoogleCalReToken is Null and GoogleCalReToken <> ''"
            MitarbeiterDA.SelectCommand = MitarbeiterCMD
            MitarbeiterDA.Fill(MitarbeiterDS)
            If MitarbeiterDS.Tables(0).Rows.Count > 0 Then

                For Each row As DataRow In MitarbeiterDS.Tables(0).Rows
                    ' Each row loads the shared account fields. GoogleCalEmail serves as the
                    ' calendar ID for every Google request of this account.
                    RefreshToken = row("GoogleCalReToken").ToString
                    Cal_ID = row("GoogleCalEmail").ToString
                    MitNr = row("Nr")
                    scopes.Add(CalendarService.Scope.Calendar)

                    OAUth2Credential = Nothing

                    ' Wait blocks the worker until the async refresh finishes. GetGredentials
                    ' catches its own errors, so success or failure is read from OAUth2Credential
                    ' rather than from an exception.
                    GetGredentials().Wait()                 'OAuth2-Anmeldung
                    If Not OAUth2Credential Is Nothing Then
                        countDeletedEventsPN = 0 : countCreatedEventsPN = 0 : countEditedEventsPN = 0
                        countDeletedEventsGoogle = 0 : countCreatedEventsGoogle = 0 : countEditedEventsGoogle = 0
                        ' StartTime is yesterday, which is later than the cutoff of 50 years ago
                        ' that GetEvents_Access checks. As a result, rows changed locally after
                        ' their Google event are written back to Google.
                        Dim SyncTime As DateTime = Now()
                        Dim StartTime As DateTime = Now.AddDays(-1)
                        Me.Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " wird synchronisiert"
                        PipeClient_Send()
                        ' Order matters here. GetEvents_Access stamps this run's SyncTime on every
                        ' row whose Google event it sees. DeleteLonleyPN_Calendar_Access runs last
                        ' and unlinks linked future rows that did not get that stamp. Once
                        ' skipGoogleAccount is set by a Google or token error, the account's
                        ' remaining steps are not run.
                        skipGoogleAccount = False
                        GetEvents_Access(MitNr, Cal_ID, SyncTime, StartTime)
                        If skipGoogleAccount = False Then AddEventFromPN_Calendar_Access(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteEventFromPN_Calendar_Access(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteLonleyPN_Calendar_Access(MitNr, Cal_ID, SyncTime)
                    End If
                Next


            End If
            cn.Close()
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of GetRefreshToken_Access with the same per-account order, followed by two
    ''' summary messages built from the counters.
    ''' </summary>
    Private Sub GetRefreshToken_MySQL()
        Dim cn As MySqlConnection = Nothing
        Try
            Dim MitarbeiterDS As New DataSet
            Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            cn = New MySqlConnection(cnString)
            Dim MitarbeiterCMD As New MySqlCommand
            Dim MitarbeiterDA As New MySqlDataAdapter
            cn.Open()
            MitarbeiterCMD.Connection = cn
            MitarbeiterCMD.CommandText = "Select * From Mitarb where not GoogleCalReToken is Null and GoogleCalReToken <> ''"
            MitarbeiterDA.SelectCommand = MitarbeiterCMD
            MitarbeiterDA.Fill(MitarbeiterDS)
            If MitarbeiterDS.Tables(0).Rows.Count > 0 Then

                For Each row As DataRow In MitarbeiterDS.Tables(0).Rows
                    RefreshToken = row("GoogleCalReToken").ToString
                    Cal_ID = row("GoogleCalEmail").ToString
                    MitNr = row("Nr")
                    scopes.Add(CalendarService.Scope.Calendar)

                    OAUth2Credential = Nothing

                    GetGredentials().Wait()
                    If Not OAUth2Credential Is Nothing Then
                        countDeletedEventsPN = 0 : countCreatedEventsPN = 0 : countEditedEventsPN = 0
                        countDeletedEventsGoogle = 0 : countCreatedEventsGoogle = 0 : countEditedEventsGoogle = 0
                        Dim SyncTime As DateTime = Now()
                        Dim StartTime As DateTime = Now.AddDays(-1)
                        Me.Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " wird synchronisiert"
                        PipeClient_Send()
                        skipGoogleAccount = False
                        GetEvents_MySql(MitNr, Cal_ID, SyncTime, StartTime)
                        If skipGoogleAccount = False Then AddEventFromPN_Calendar_MySql(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteEventFromPN_Calendar_MySql(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteLonleyPN_Calendar_MySQL(MitNr, Cal_ID, SyncTime)
                        Me.Msg = "Google: Es wurden " & countDeletedEventsGoogle & " Termin(e) entfernt, " & countEditedEventsGoogle & " Termin(e) editiert und " & countCreatedEventsGoogle & " Termin(e) addiert."
                        PipeClient_Send()
                        ' The two summaries go out 5000 ms apart, which also delays the next
                        ' account by five seconds.
                        Threading.Thread.Sleep(5000)
                        Me.Msg = "PN: Es wurden " & countDeletedEventsPN & " Termin(e) entfernt, " & countEditedEventsPN & " Termin(e) editiert und " & countCreatedEventsPN & " Termin(e) addiert."
                        PipeClient_Send()
                    End If
                Next

            End If
            cn.Close()
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub
    Private Sub WatcherOnCreated()

    End Sub
    ''' <summary>
    ''' Authorizes the current account without any interactive step. A UserCredential is built from
    ''' the client secrets and the stored refresh token alone and refreshed once to obtain an access
    ''' token. It is then wrapped in a new CalendarService for the shared service field; the flow is
    ''' given no DataStore.
    ''' </summary>
    Private Async Function GetGredentials() As Task
        Try
            Dim secrets As New ClientSecrets
            secrets.ClientId = "YOUR_CLIENT_ID"
            secrets.ClientSecret = "YOUR_CLIENT_SECRET"

            ' The TokenResponse carries only the refresh token, so the access token comes from the
            ' RefreshTokenAsync call that follows.
            OAUth2Credential = New UserCredential(New GoogleAuthorizationCodeFlow(New GoogleAuthorizationCodeFlow.Initializer() With {.ClientSecrets = secrets, .Scopes = scopes, .DataStore = Nothing}), "user", New Google.Apis.Auth.OAuth2.Responses.TokenResponse() With {.RefreshToken = RefreshToken})
            Dim success As Boolean = Await OAUth2Credential.RefreshTokenAsync(CancellationToken.None)

            ' Reached only if refreshing did not throw. On a throw, service keeps its previous
            ' object, but the Nothing credential makes the caller skip the account.
            service = New CalendarService(New BaseClientService.Initializer() With {.HttpClientInitializer = OAUth2Credential, .ApplicationName = "Google-Calendar PN_Service"})

        Catch ex As Exception
            ' Without a fresh token the account is not synced. Only a revoked token is written to
            ' the error log; any other failure here passes without a log entry.
            OAUth2Credential = Nothing
            If ex.Message = "Error:""invalid_grant"", Description:""Token has been revoked."", Uri:""""" Then
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            End If
        End Try
    End Function
    ''' <summary>
    ''' Creates one timed Google event in the calendar held in the Cal_ID field and returns its new
    ''' ID. Attendees come from the GoogleCalEmail column of Table, skipping Null and empty values.
    ''' Other failures return "". A TokenResponseException sets skipGoogleAccount and leaves with
    ''' Nothing, which VB string comparison treats as equal to "", so callers store nothing in
    ''' either case.
    ''' </summary>
    Private Function AddEvents(Summary As String, Location As String, Description As String, startTime As DateTime, endTime As DateTime, Optional Table As DataTable = Nothing) As String
        Dim _startTime As New EventDateTime()
        ' Only DateTime is set, never Date, so every event inserted from here is timed, not
        ' all-day.
        _startTime.DateTime = startTime

        Dim _endTime As New EventDateTime()
        _endTime.DateTime = endTime

        Dim event1 As New [Event]
        event1.Summary = Summary
        event1.Location = Location
        event1.Description = Description
        event1.Start = _startTime
        event1.End = _endTime

        If Not Table Is Nothing Then
            If Table.Rows.Count > 0 Then
                Dim AttendeeArray As New List(Of EventAttendee)
                For Each row As DataRow In Table.Rows
                    If Not IsDBNull(row("GoogleCalEmail")) Then
                        If row("GoogleCalEmail").ToString <> "" Then
                            AttendeeArray.Add(New EventAttendee With {
                                .Email = row("GoogleCalEmail").ToString
                            })
                            ' Attendees stays Nothing until the first usable address, so an event
                            ' without such rows is inserted with no attendee list.
                            event1.Attendees = AttendeeArray
                        End If
                    End If

                Next
            End If
        End If
        Try
            Dim insertRequest As Google.Apis.Calendar.v3.EventsResource.InsertRequest
            ' The target calendar is the Cal_ID field, not a parameter. Callers pass the same
            ' value as their own Cal_ID parameter, since both come from the same employee row.
            insertRequest = New EventsResource(service).Insert(event1, Cal_ID)
            Dim InsertedEvent As [Event] = insertRequest.Execute()
            countCreatedEventsGoogle += 1
            Me.Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin hinzugefügt"
            PipeClient_Send()
            Return InsertedEvent.Id
        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            skipGoogleAccount = True
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Exception

            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Deletes one event from the given calendar. It returns False on any failure, including an
    ''' event already gone from Google, so the caller keeps the row's link and the delete is tried
    ''' again on the next cycle.
    ''' </summary>
    Private Function DeleteEvents(GCalId As String, EventID As String) As Boolean
        Dim deleteRequest As New EventsResource.DeleteRequest(service, GCalId, EventID)

        Try
            deleteRequest.Execute()
            countDeletedEventsGoogle += 1
            Me.Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin gelöscht"
            PipeClient_Send()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Pushes local appointments to Google. Rows of this employee that are not tasks (KzAufgabe
    ''' False), start after yesterday and have no GoogleUID yet are inserted through AddEvents. Each
    ''' returned ID is written back with SyncTime and GoogleSyncMaster "PN".
    ''' </summary>
    Private Sub AddEventFromPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)
        Dim START_TIME As DateTime = Now.AddDays(-1)
        Dim StartTime As DateTime = DateAdd("yyyy", -100, Now.AddDays(-1))
        Dim cn As OleDbConnection = Nothing

        Try

            Dim VCalendarDS As New DataSet
            Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
            cn = New OleDbConnection(cnString)
            cn.Open()
            Dim VCalendarCMD As New OleDbCommand
            Dim VCalendarDA As New OleDbDataAdapter
            VCalendarCMD.Connection = cn
            VCalendarCMD.CommandText = "Select * From Kalendertermine where vonDatum > @vonDatum and KzAufgabe = @KzAufgabe and MitarbeiterNr = @MitNr"
            VCalendarDA.SelectCommand = VCalendarCMD
            ' OLE DB binds parameters by position, not by name, so the Add calls must follow the
            ' order of the placeholders in the SQL text.
            VCalendarDA.SelectCommand.Parameters.Add("@vonDatum", OleDbType.DBDate).Value = START_TIME
            VCalendarDA.SelectCommand.Parameters.AddWithValue("@KzAufgabe", False)
            VCalendarDA.SelectCommand.Parameters.AddWithValue("@MitNr", MitArbNr)
            VCalendarDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            VCalendarDA.Fill(VCalendarDS)
            ' The connection is closed right after the fill. The attendee fill below opens and
            ' closes it on its own, and the update reopens it explicitly.
            cn.Close()

            If VCalendarDS.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In VCalendarDS.Tables(0).Rows
                    ' Already linked rows fall into the empty Then branch and are left alone.
                    If Not IsDBNull(row("GoogleUID")) And row("GoogleUID").ToString <> "" Then

                    Else
                        ' A row missing any of its four date and time parts cannot form a start
                        ' and end, so it is skipped.
                        If IsDBNull(row("vonDatum")) Or IsDBNull(row("vonZeit")) Or IsDBNull(row("bisDatum")) Or IsDBNull(row("bisZeit")) Then
                            Continue For
                        End If
                        Dim vDatum As Date = row("vonDatum")
                        Dim vZeit As Date = row("vonZeit")
                        ' The day comes from vonDatum and the clock time from vonZeit. For
                        ' example, a vonDatum at midnight with a vonZeit of 14:30:00 yields that
                        ' day at 14:30:00.
                        Dim vonZeit As New DateTime(vDatum.Year, vDatum.Month, vDatum.Day, vZeit.Hour, vZeit.Minute, vZeit.Second)

                        Dim bDatum As Date = row("bisDatum")
                        Dim bZeit As Date = row("bisZeit")
                        Dim bisZeit As New DateTime(bDatum.Year, bDatum.Month, bDatum.Day, bZeit.Hour, bZeit.Minute, bZeit.Second)

                        Dim cmdCalMA As New OleDbCommand
                        Dim daCalMA As New OleDbDataAdapter
                        Dim dsCalMA As New DataSet
                        cmdCalMA.Connection = cn
                        ' Loads every employee assigned to this appointment with their Google
                        ' address; AddEvents turns the non-empty addresses into attendees.
                        cmdCalMA.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr where KalID = " & CLng(row("ID"))
                        daCalMA.SelectCommand = cmdCalMA
                        daCalMA.Fill(dsCalMA)

                        ' Location is sent empty; Suchbegriff becomes the summary and Beschreibung
                        ' the description.
                        Dim Result As String = AddEvents(row("Suchbegriff").ToString, "", row("Beschreibung").ToString, vonZeit, bisZeit, dsCalMA.Tables(0))
                        If Result <> "" Then 'Wenn Termin erfolgreich eingetragen.....dann GoogleEventID und SyrncTime eintragen....
                            Dim ID As Integer = row("ID")

                            Dim updateCmd As New OleDbCommand
                            updateCmd.Connection = cn
                            ' The three parameters bind by position: SyncTime, then the new event
                            ' ID, then the master marker "PN".
                            updateCmd.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = " & ID
                            updateCmd.Parameters.Add("@SyncTime", OleDbType.Date).Value = SyncTime
                            updateCmd.Parameters.AddWithValue("@p1", Result)
                            updateCmd.Parameters.AddWithValue("@p2", "PN")
                            Try
                                cn.Open()
                                updateCmd.ExecuteNonQuery()
                                cn.Close()
                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                If Not cn Is Nothing Then cn.Close()
                            End Try

                        End If

                    End If
                Next

            End If


        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of AddEventFromPN_Calendar_Access. Here the SQL already filters out linked rows,
    ''' the connection stays open for the whole loop, and the link is written through the data row
    ''' and a command builder.
    ''' </summary>
    Private Sub AddEventFromPN_Calendar_MySql(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)
        Dim START_TIME As DateTime = Now.AddDays(-1)
        Dim StartTime As DateTime = DateAdd("yyyy", -100, Now.AddDays(-1))
        Dim cn As MySqlConnection = Nothing

        Try

            Dim VCalendarDS As New DataSet
            Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            cn = New MySqlConnection(cnString)
            cn.Open()
            Dim VCalendarCMD As New MySqlCommand
            Dim VCalendarDA As New MySqlDataAdapter
            VCalendarCMD.Connection = cn
            VCalendarCMD.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and (GoogleUID Is Null or GoogleUID = '') and vonDatum > @vonDatum"
            VCalendarDA.SelectCommand = VCalendarCMD
            VCalendarDA.SelectCommand.Parameters.AddWithValue("@vonDatum", START_TIME)
            VCalendarDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            VCalendarDA.Fill(VCalendarDS)

            If VCalendarDS.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In VCalendarDS.Tables(0).Rows
                    If IsDBNull(row("vonDatum")) Or IsDBNull(row("vonZeit")) Or IsDBNull(row("bisDatum")) Or IsDBNull(row("bisZeit")) Then
                        Continue For
                    End If
                    Dim vDatum As Date = row("vonDatum")
                    Dim vZeit As Date = row("vonZeit")
                    Dim vonZeit As New DateTime(vDatum.Year, vDatum.Month, vDatum.Day, vZeit.Hour, vZeit.Minute, vZeit.Second)

                    Dim bDatum As Date = row("bisDatum")
                    Dim bZeit As Date = row("bisZeit")
                    Dim bisZeit As New DateTime(bDatum.Year, bDatum.Month, bDatum.Day, bZeit.Hour, bZeit.Minute, bZeit.Second)

                    Dim cmdCalMA As New MySqlCommand
                    Dim daCalMA As New MySqlDataAdapter
                    Dim dsCalMA As New DataSet
                    cmdCalMA.Connection = cn
                    cmdCalMA.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr where KalID = " & CLng(row("ID"))
                    daCalMA.SelectCommand = cmdCalMA
                    daCalMA.Fill(dsCalMA)

                    Dim Result As String = AddEvents(row("Suchbegriff").ToString, "", row("Beschreibung").ToString, vonZeit, bisZeit, dsCalMA.Tables(0))
                    If Result <> "" Then 'Wenn Termin erfolgreich eingetragen.....dann GoogleEventID und SyrncTime eintragen....
                        row.BeginEdit()
                        row("GoogleUID") = Result
                        row("GoogleSyncMaster") = "PN"
                        row("GoogleSyncTime") = SyncTime
                        row.EndEdit()
                        Try
                            Dim catcmd As New MySqlCommandBuilder(VCalendarDA)
                            ' Update pushes the whole table each time, but the adapter sends only
                            ' rows that changed and accepts them afterwards, so earlier rows are
                            ' not written twice.
                            VCalendarDA.Update(VCalendarDS.Tables(0))

                        Catch ex As Exception
                            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                        End Try

                    End If
                Next

            End If


        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes Google events whose local rows lie far in the past. The window starts 100 years
    ''' before yesterday and spans 10000 days, about 27.4 years. It therefore holds starts between
    ''' roughly 100 and 73 years ago, the range a 100-year shift back lands in. For each linked row
    ''' the Google event is deleted, and only on success is the row unlinked and stamped with
    ''' SyncTime.
    ''' </summary>
    Private Sub DeleteEventFromPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)
        Dim StartTime As DateTime = DateAdd("yyyy", -100, Now.AddDays(-1))

        Dim cn As OleDbConnection = Nothing

        Try

            Dim vCalendarDS As New DataSet
            Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
            cn = New OleDbConnection(cnString)
            cn.Open()
            Dim vCalendarCMD As New OleDbCommand
            Dim vCalendarDA As New OleDbDataAdapter
            vCalendarCMD.Connection = cn
            vCalendarCMD.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum1 and vonDatum < @vonDatum2"
            vCalendarDA.SelectCommand = vCalendarCMD
            vCalendarDA.SelectCommand.Parameters.Add("@vonDatum1", OleDbType.Date).Value = StartTime
            ' 10000 days after a start 100 years back ends about 73 years before now, so current
            ' and future appointments lie outside this window.
            vCalendarDA.SelectCommand.Parameters.Add("@vonDatum2", OleDbType.Date).Value = StartTime.AddDays(10000)
            vCalendarDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            vCalendarDA.Fill(vCalendarDS)

            If vCalendarDS.Tables(0).Rows.Count > 0 Then
                For Each vCalRow As DataRow In vCalendarDS.Tables(0).Rows

                    ' The GoogleUID value is converted implicitly to String for the EventID
                    ' parameter.
                    If DeleteEvents(Cal_ID, vCalRow("GoogleUID")) = True Then ' Wenn Termin erfolgreich entfernt dann GoogleEveentID und entfernen
                        vCalRow.BeginEdit()
                        vCalRow("GoogleUID") = DBNull.Value
                        vCalRow("GoogleSyncMaster") = DBNull.Value
                        vCalRow("GoogleSyncTime") = SyncTime
                        vCalRow.EndEdit()
                        ' A builder per deleted row regenerates the same commands; Update then
                        ' writes the unlinked row.
                        Dim catcmd2 As OleDbCommandBuilder = New OleDbCommandBuilder(vCalendarDA)
                        Try
                            vCalendarDA.Update(vCalendarDS.Tables(0))
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try

                    End If
                Next

            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of DeleteEventFromPN_Calendar_Access with the same window. Here an Update failure
    ''' shows a message box instead of reaching the file log.
    ''' </summary>
    Private Sub DeleteEventFromPN_Calendar_MySql(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)
        Dim StartTime As DateTime = DateAdd("yyyy", -100, Now.AddDays(-1))

        Dim cn As MySqlConnection = Nothing

        Try

            Dim vCalendarDS As New DataSet
            Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            cn = New MySqlConnection(cnString)
            cn.Open()
            Dim vCalendarCMD As New MySqlCommand
            Dim vCalendarDA As New MySqlDataAdapter
            vCalendarCMD.Connection = cn
            vCalendarCMD.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum1 and vonDatum < @vonDatum2"
            vCalendarDA.SelectCommand = vCalendarCMD
            vCalendarDA.SelectCommand.Parameters.Add("@vonDatum1", MySqlDbType.Date).Value = StartTime
            vCalendarDA.SelectCommand.Parameters.Add("@vonDatum2", MySqlDbType.Date).Value = StartTime.AddDays(10000)
            vCalendarDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            vCalendarDA.Fill(vCalendarDS)

            If vCalendarDS.Tables(0).Rows.Count > 0 Then
                For Each vCalRow As DataRow In vCalendarDS.Tables(0).Rows

                    If DeleteEvents(Cal_ID, vCalRow("GoogleUID")) = True Then ' Wenn Termin erfolgreich entfernt dann GoogleEveentID und entfernen
                        vCalRow.BeginEdit()
                        vCalRow("GoogleUID") = DBNull.Value
                        vCalRow("GoogleSyncMaster") = DBNull.Value
                        vCalRow("GoogleSyncTime") = SyncTime
                        vCalRow.EndEdit()
                        Try
                            Dim catcmd2 As MySqlCommandBuilder = New MySqlCommandBuilder(vCalendarDA)
                            vCalendarDA.Update(vCalendarDS.Tables(0))
                        Catch ex As Exception
                            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                        End Try

                    End If
                Next

            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The matched rows are kept locally. Their GoogleUID and GoogleEditurl are cleared and the
    ''' master becomes "PN", which puts them back into the set AddEventFromPN_Calendar_Access
    ''' inserts into Google on its next run.
    ''' </summary>
    Private Sub DeleteLonleyPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)
        Dim StartTime As DateTime = Now.AddDays(-1)

        Dim cn As OleDbConnection = Nothing

        Try

            Dim vCalendarDS As New DataSet
            Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
            cn = New OleDbConnection(cnString)
            cn.Open()
            Dim vCalendarCMD As New OleDbCommand
            Dim vCalendarDA As New OleDbDataAdapter
            vCalendarCMD.Connection = cn
            vCalendarCMD.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr =  @MitArbNr  and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum and GoogleSyncTime < @GoogleSyncTime"
            vCalendarDA.SelectCommand = vCalendarCMD
            ' Positional binding again: MitArbNr, vonDatum and GoogleSyncTime in the order of the
            ' SQL placeholders.
            vCalendarDA.SelectCommand.Parameters.Add("@MitArbNr", OleDbType.Integer).Value = MitArbNr
            vCalendarDA.SelectCommand.Parameters.Add("@vonDatum", OleDbType.Date).Value = StartTime
            vCalendarDA.SelectCommand.Parameters.Add("@GoogleSyncTime", OleDbType.Date).Value = SyncTime
            vCalendarDA.Fill(vCalendarDS)

            If vCalendarDS.Tables(0).Rows.Count > 0 Then
                For Each vCalRow As DataRow In vCalendarDS.Tables(0).Rows
                    vCalRow.BeginEdit()
                    vCalRow("GoogleUID") = DBNull.Value
                    vCalRow("GoogleEditurl") = DBNull.Value
                    vCalRow("GoogleSyncMaster") = "PN"
                    vCalRow("GoogleSyncTime") = SyncTime
                    vCalRow.EndEdit()
                    Dim catcmd2 As OleDbCommandBuilder = New OleDbCommandBuilder(vCalendarDA)
                    Try
                        vCalendarDA.Update(vCalendarDS.Tables(0))
                        ' Counted as a local deletion, although the row itself is kept and only
                        ' its link is removed.
                        countDeletedEventsPN += 1
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                Next
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of DeleteLonleyPN_Calendar_Access; the employee number is concatenated into the
    ''' SQL as a number rather than bound.
    ''' </summary>
    Private Sub DeleteLonleyPN_Calendar_MySQL(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)
        Dim StartTime As DateTime = Now.AddDays(-1)

        Dim cn As MySqlConnection = Nothing

        Try

            Dim vCalendarDS As New DataSet
            Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            cn = New MySqlConnection(cnString)
            cn.Open()
            Dim vCalendarCMD As New MySqlCommand
            Dim vCalendarDA As New MySqlDataAdapter
            vCalendarCMD.Connection = cn
            vCalendarCMD.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum and GoogleSyncTime < @GoogleSyncTime"
            vCalendarDA.SelectCommand = vCalendarCMD
            vCalendarDA.SelectCommand.Parameters.Add("@vonDatum", MySqlDbType.Date).Value = StartTime
            vCalendarDA.SelectCommand.Parameters.Add("@GoogleSyncTime", MySqlDbType.Date).Value = SyncTime
            vCalendarDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            vCalendarDA.Fill(vCalendarDS)

            If vCalendarDS.Tables(0).Rows.Count > 0 Then
                For Each vCalRow As DataRow In vCalendarDS.Tables(0).Rows
                    vCalRow.BeginEdit()
                    vCalRow("GoogleUID") = DBNull.Value
                    vCalRow("GoogleEditurl") = DBNull.Value
                    vCalRow("GoogleSyncMaster") = "PN"
                    vCalRow("GoogleSyncTime") = SyncTime
                    vCalRow.EndEdit()
                    Try
                        Dim catcmd2 As MySqlCommandBuilder = New MySqlCommandBuilder(vCalendarDA)
                        vCalendarDA.Update(vCalendarDS.Tables(0))
                        countDeletedEventsPN += 1
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                Next
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Pulls the account's Google events and merges each into the local table by GoogleUID. Unknown
    ''' events are inserted locally unless cancelled, and cancelled events unlink and push back
    ''' their local row. For the rest, Updated against LastUpdated picks the winner: if Google is
    ''' newer it overwrites the row, if equal the row is marked "Sync", and if older the local data
    ''' is sent to Google.
    ''' </summary>
    Private Sub GetEvents_Access(MitarbNr As Long, Cal_ID As String, SyncTime As DateTime, StartTime As DateTime)
        Try
            Dim mEvent As [Event]
            ' 2500 is both MaxResults and the full-page threshold tested after the request; only
            ' the first page of results is read.
            Const numEventsPerRequest As Integer = 2500
            Me.Msg = Cal_ID & ": Warten auf Antwort von Google ..."
            PipeClient_Send()
            Dim eventsListRequest As EventsResource.ListRequest = service.Events.List(Cal_ID)
            ' The window starts three days back. Google filters timeMin against an event's end, so
            ' events that ended before then are not listed.
            eventsListRequest.TimeMin = DateTime.Now.AddDays(-3)
            If MonthsToSync >= 1 Then
                eventsListRequest.TimeMax = DateTime.Now.AddMonths(MonthsToSync)
            Else
                eventsListRequest.TimeMax = DateTime.Now.AddMonths(1)
            End If

            ' ShowDeleted returns cancelled events with Status "cancelled", which drives the
            ' unlinking branch below.
            eventsListRequest.ShowDeleted = True

            eventsListRequest.MaxResults = numEventsPerRequest
            Dim i As Integer = 0
            Dim listEvents As Google.Apis.Calendar.v3.Data.Events = eventsListRequest.Execute()

            Dim eventslist As IList(Of [Event]) = listEvents.Items
            ' A full page means events may be missing, so the window shrinks by a month and the
            ' method starts over. For example, with MonthsToSync at 12 and 2500 events returned,
            ' the retry lists 11 months. Values below 1 fall back to a one-month window.
            If eventslist.Count >= numEventsPerRequest Then
                MonthsToSync = MonthsToSync - 1
                eventsListRequest = Nothing
                GetEvents_Access(MitarbNr, Cal_ID, SyncTime, StartTime)
            Else
                Me.Msg = Cal_ID & ": Verarbeite " & eventslist.Count & " Termine"
                PipeClient_Send()
                For Each mEvent In eventslist
                    Dim cn As OleDbConnection = Nothing
                    Dim cmd As New OleDbCommand
                    Dim da As New OleDbDataAdapter
                    Dim ds As New DataSet
                    Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
                    i += 1
                    ' The lookup connection is opened only for this fill and closed again before
                    ' the event is processed. Later commands reopen cn or let their adapter open
                    ' it.
                    Using cn
                        cn = New OleDbConnection(cnString)
                        cn.Open()
                        cmd.Connection = cn
                        cmd.CommandText = "Select * From Kalendertermine where GoogleUID = @GoogleUID"
                        da.SelectCommand = cmd
                        ' One Google ID per lookup. Usually one local row matches, but every match
                        ' is handled the same way.
                        da.SelectCommand.Parameters.Add("@GoogleUID", OleDbType.VarChar, 250).Value = mEvent.Id.ToString
                        da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                        da.Fill(ds)
                        If Not cn Is Nothing Then cn.Close()
                    End Using

                    ' The builder supplies the commands da.Update uses at the end, and
                    ' RefreshSchema makes it rebuild them from the current select. The key loaded
                    ' by AddWithKey lets it generate the UPDATE.
                    Dim catcmd As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    catcmd.RefreshSchema()
                    If ds.Tables(0).Rows.Count = 0 Then 'Wenn Google-Id nicht in PN vorhanden ist, dann...
                        ' A cancelled event that was never linked locally is ignored.
                        If mEvent.Status.ToString <> "cancelled" Then
                            Dim catcmdAddNewRow As New OleDbCommand
                            Try
                                catcmdAddNewRow.Connection = cn
                                ' One INSERT per new Google event. OLE DB binds the parameters by
                                ' position, so the AddWithValue calls follow the column order.
                                ' LastUpdated and GoogleSyncTime are rebuilt to whole seconds,
                                ' which drops milliseconds.
                                catcmdAddNewRow.CommandText = "INSERT INTO Kalendertermine ([LastUpdated], MitarbeiterNr, vonDatum, vonZeit, bisDatum, bisZeit, Suchbegriff, Beschreibung, GoogleUID, [GoogleSyncTime], GoogleSyncMaster, GoogleEditURL) " &
                                "VALUES (@LastUpdated, @MitarbeiterNr, @vonDatum, @vonZeit, @bisDatum, @bisZeit, @Suchbegriff, @Beschreibung, @GoogleUID, @GoogleSyncTime, @GoogleSyncMaster, @GoogleEditURL)"
                                'Create new record
                                catcmdAddNewRow.Parameters.AddWithValue("@LastUpdated", New DateTime(mEvent.Updated.Value.Year, mEvent.Updated.Value.Month, mEvent.Updated.Value.Day, mEvent.Updated.Value.Hour, mEvent.Updated.Value.Minute, mEvent.Updated.Value.Second))
                                catcmdAddNewRow.Parameters.AddWithValue("@MitarbeiterNr", MitarbNr)
                                ' Timed events carry Start.DateTime. All-day events carry only
                                ' Start.Date, a date string, and get a default start time of
                                ' 06:00.
                                If mEvent.Start.DateTime.HasValue = True Then
                                    catcmdAddNewRow.Parameters.AddWithValue("@vonDatum", New DateTime(mEvent.Start.DateTime.Value.Year, mEvent.Start.DateTime.Value.Month, mEvent.Start.DateTime.Value.Day))
                                    ' Times are stored on 1899-12-30, the zero day of OLE
                                    ' Automation dates, so the column holds the clock time alone.
                                    Dim vonZeit As New DateTime(1899, 12, 30, mEvent.Start.DateTime.Value.Hour, mEvent.Start.DateTime.Value.Minute, mEvent.Start.DateTime.Value.Second)
                                    ' The OleDbType value is passed here as the initial parameter
                                    ' value and then replaced through .Value, so the parameter
                                    ' type follows the DateTime.
                                    catcmdAddNewRow.Parameters.AddWithValue("@vonZeit", OleDbType.DBTime).Value = vonZeit
                                Else
                                    catcmdAddNewRow.Parameters.AddWithValue("@vonDatum", mEvent.Start.Date)
                                    Dim vonZeit As New DateTime(1899, 12, 30, 6, 0, 0)
                                    catcmdAddNewRow.Parameters.AddWithValue("@vonZeit", OleDbType.DBTime).Value = vonZeit
                                End If
                                If mEvent.End.DateTime.HasValue = True Then
                                    catcmdAddNewRow.Parameters.AddWithValue("@bisDatum", New DateTime(mEvent.End.DateTime.Value.Year, mEvent.End.DateTime.Value.Month, mEvent.End.DateTime.Value.Day))
                                    Dim bisZeit As New DateTime(1899, 12, 30, mEvent.End.DateTime.Value.Hour, mEvent.End.DateTime.Value.Minute, mEvent.End.DateTime.Value.Second)
                                    catcmdAddNewRow.Parameters.AddWithValue("@bisZeit", bisZeit)
                                Else
                                    ' Google's all-day end date is exclusive, so one day is
                                    ' subtracted. A one-day event whose End.Date is the following
                                    ' day gets a bisDatum equal to its start day, with a default
                                    ' end time of 22:00.
                                    Dim EndeDatum As Date = DateAdd(DateInterval.Day, -1, CDate(mEvent.End.Date))
                                    catcmdAddNewRow.Parameters.AddWithValue("@bisDatum", EndeDatum)

                                    Dim bisZeit As New DateTime(1899, 12, 30, 22, 0, 0)
                                    catcmdAddNewRow.Parameters.AddWithValue("@bisZeit", OleDbType.DBTime).Value = bisZeit
                                End If
                                If Not mEvent.Summary Is Nothing Then
                                    catcmdAddNewRow.Parameters.AddWithValue("@Suchbegriff", mEvent.Summary)
                                Else
                                    catcmdAddNewRow.Parameters.AddWithValue("@Suchbegriff", "")
                                End If
                                If Not mEvent.Description Is Nothing Then
                                    ' Descriptions longer than 50 characters are cut to their
                                    ' first 50. Shorter ones pass unchanged, and a missing one
                                    ' becomes "".
                                    If mEvent.Description.Length > 50 Then
                                        catcmdAddNewRow.Parameters.AddWithValue("@Beschreibung", Mid(mEvent.Description, 1, 50))
                                    Else
                                        catcmdAddNewRow.Parameters.AddWithValue("@Beschreibung", mEvent.Description)
                                    End If
                                Else
                                    catcmdAddNewRow.Parameters.AddWithValue("@Beschreibung", "")
                                End If
                                catcmdAddNewRow.Parameters.AddWithValue("@GoogleUID", mEvent.Id.ToString)
                                catcmdAddNewRow.Parameters.AddWithValue("@GoogleSyncTime", New DateTime(SyncTime.Year, SyncTime.Month, SyncTime.Day, SyncTime.Hour, SyncTime.Minute, SyncTime.Second))
                                catcmdAddNewRow.Parameters.AddWithValue("@GoogleSyncMaster", "Google")
                                ' HtmlLink, the event's web link, is what lands in GoogleEditURL.
                                catcmdAddNewRow.Parameters.AddWithValue("@GoogleEditURL", mEvent.HtmlLink.ToString)

                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                            End Try
                            Try
                                ' The insert reopens the lookup connection and closes it again. An
                                ' insert failure is logged, and the loop moves on to the next
                                ' event.
                                cn.Open()
                                catcmdAddNewRow.ExecuteNonQuery()
                                countCreatedEventsPN += 1
                                If Not cn Is Nothing Then cn.Close()
                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                            End Try
                        End If
                    Else
                        ' Each local row linked to this event is handled according to the event's
                        ' status and the comparison of its Updated value with LastUpdated.
                        For Each dsRow As DataRow In ds.Tables(0).Rows
                            If mEvent.Status.ToString = "cancelled" Then
                                dsRow.BeginEdit()
                                dsRow("Belegart") = DBNull.Value
                                dsRow("Meldedatum") = DBNull.Value
                                dsRow("Meldezeit") = DBNull.Value
                                ' Dates after 1950 move back 100 years, which lands them before
                                ' 1950, so a row cancelled twice is shifted only once. Together
                                ' with clearing Belegart, Meldedatum and Meldezeit, this takes the
                                ' row out of the current calendar without deleting it.
                                If CDate(dsRow("vonDatum")) > CDate("01.01.1950") Then dsRow("vonDatum") = DateAdd("yyyy", -100, CDate(dsRow("vonDatum")))
                                If CDate(dsRow("bisDatum")) > CDate("01.01.1950") Then dsRow("bisDatum") = DateAdd("yyyy", -100, CDate(dsRow("bisDatum")))

                                dsRow("GoogleUID") = DBNull.Value
                                dsRow("GoogleSyncTime") = SyncTime
                                dsRow("GoogleSyncMaster") = "Google"
                                dsRow("GoogleEditUrl") = DBNull.Value
                                dsRow.EndEdit()
                                ' Records the row for KalenderTermine_MobilSenden. A second entry
                                ' for the same ID violates the unique key of dtOutput and is only
                                ' logged by AddRow_OutputTable.
                                AddRow_OutputTable(dsRow("ID"), dsRow("MitarbeiterNr"))
                                countDeletedEventsPN += 1
                            Else
                                ' Google changed the event after the stored LastUpdated, so Google
                                ' wins. Every mapped field is copied into the row, using the same
                                ' all-day defaults and 50-character cut as the insert.
                                If CType(mEvent.Updated, DateTime) > CDate(dsRow("LastUpdated")) Then 'Termin aktualisieren
                                    dsRow.BeginEdit()
                                    dsRow("LastUpdated") = mEvent.Updated
                                    If mEvent.Start.DateTime.HasValue = True Then
                                        dsRow("vonDatum") = New DateTime(mEvent.Start.DateTime.Value.Year, mEvent.Start.DateTime.Value.Month, mEvent.Start.DateTime.Value.Day)
                                        Dim vonZeit As New DateTime(1899, 12, 30, mEvent.Start.DateTime.Value.Hour, mEvent.Start.DateTime.Value.Minute, mEvent.Start.DateTime.Value.Second)
                                        dsRow("vonZeit") = vonZeit
                                    Else
                                        dsRow("vonDatum") = mEvent.Start.Date
                                        Dim vonZeit As New DateTime(1899, 12, 30, 6, 0, 0)
                                        dsRow("vonZeit") = vonZeit
                                    End If
                                    If mEvent.End.DateTime.HasValue = True Then
                                        dsRow("bisDatum") = New DateTime(mEvent.End.DateTime.Value.Year, mEvent.End.DateTime.Value.Month, mEvent.End.DateTime.Value.Day)
                                        Dim bisZeit As New DateTime(1899, 12, 30, mEvent.End.DateTime.Value.Hour, mEvent.End.DateTime.Value.Minute, mEvent.End.DateTime.Value.Second)
                                        dsRow("bisZeit") = bisZeit
                                    Else
                                        Dim EndeDatum As Date = DateAdd(DateInterval.Day, -1, CDate(mEvent.End.Date))
                                        dsRow("bisDatum") = EndeDatum
                                        Dim bisZeit As New DateTime(1899, 12, 30, 22, 0, 0)
                                        dsRow("bisZeit") = bisZeit
                                    End If
                                    If Not mEvent.Summary Is Nothing Then
                                        dsRow("Suchbegriff") = mEvent.Summary
                                    Else
                                        dsRow("Suchbegriff") = ""
                                    End If
                                    If Not mEvent.Description Is Nothing Then
                                        If mEvent.Description.Length > 50 Then
                                            dsRow("Beschreibung") = Mid(mEvent.Description, 1, 50)

                                        Else
                                            dsRow("Beschreibung") = mEvent.Description
                                        End If
                                    Else
                                        dsRow("Beschreibung") = ""

                                    End If
                                    dsRow("GoogleSyncTime") = SyncTime
                                    dsRow("GoogleSyncMaster") = "Google"
                                    dsRow("GoogleUID") = mEvent.Id ' Neue UID
                                    dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                    dsRow.EndEdit()
                                    countEditedEventsPN += 1
                                ElseIf CType(mEvent.Updated, DateTime) = CDate(dsRow("LastUpdated")) Then
                                    dsRow.BeginEdit()
                                    dsRow("GoogleSyncTime") = SyncTime
                                    dsRow("GoogleSyncMaster") = "Sync"
                                    If IsDBNull(dsRow("GoogleEditUrl")) Then
                                        dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                    Else
                                        If CStr(dsRow("GoogleEditUrl")) <> mEvent.HtmlLink.ToString Then
                                            dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                        End If
                                    End If
                                    dsRow.EndEdit()
                                Else
                                    ' Google's Updated is older than LastUpdated, so the local row
                                    ' wins. Its date and time columns are joined into full start
                                    ' and end values to send to Google.
                                    Dim vonDatum As DateTime
                                    Dim vonZeit As DateTime
                                    Dim bisDatum As DateTime
                                    Dim bisZeit As DateTime

                                    vonDatum = dsRow("vonDatum")
                                    vonZeit = dsRow("vonZeit")
                                    vonDatum = New DateTime(vonDatum.Year, vonDatum.Month, vonDatum.Day, vonZeit.Hour, vonZeit.Minute, vonZeit.Second)
                                    bisDatum = dsRow("bisDatum")
                                    bisZeit = dsRow("bisZeit")
                                    bisDatum = New DateTime(bisDatum.Year, bisDatum.Month, bisDatum.Day, bisZeit.Hour, bisZeit.Minute, bisZeit.Second)

                                    dsRow.BeginEdit()
                                    dsRow("GoogleSyncTime") = SyncTime
                                    dsRow("GoogleSyncMaster") = "PN"
                                    If IsDBNull(dsRow("GoogleEditUrl")) Then
                                        dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                    Else
                                        If CStr(dsRow("GoogleEditUrl")) <> mEvent.HtmlLink.ToString Then
                                            dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                        End If
                                    End If
                                    dsRow.EndEdit()
                                    ' Both callers pass yesterday as StartTime, which is later
                                    ' than 50 years ago, so for them the local data is sent to
                                    ' Google here.
                                    If StartTime > DateAdd("YYYY", -50, Now) Then
                                        Dim Ort As String = ""
                                        'Termininformationen der Termin-Tabelle lesen und den Termin updaten..
                                        Dim cmdCalMA As New OleDbCommand
                                        Dim daCalMA As New OleDbDataAdapter
                                        Dim dsCalMA As New DataSet
                                        cmdCalMA.Connection = cn
                                        cmdCalMA.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr where KalID = " & CLng(dsRow("ID"))
                                        daCalMA.SelectCommand = cmdCalMA
                                        daCalMA.Fill(dsCalMA)

                                        mEvent.Summary = dsRow("Suchbegriff").ToString
                                        mEvent.Description = dsRow("Beschreibung").ToString
                                        ' Ort stays "", so the update clears the Google location.
                                        mEvent.Location = Ort
                                        Dim _startTime As New EventDateTime()
                                        _startTime.DateTime = vonDatum
                                        Dim _endTime As New EventDateTime()
                                        _endTime.DateTime = bisDatum
                                        mEvent.Start = _startTime
                                        mEvent.End = _endTime
                                        ' Fill always creates the table, so this check passes. The
                                        ' event's existing attendees are replaced only when at
                                        ' least one assigned employee has a non-empty address.
                                        If Not dsCalMA.Tables(0) Is Nothing Then
                                            Dim AttendeeArray As New List(Of EventAttendee)
                                            For Each CalMA_Row As DataRow In dsCalMA.Tables(0).Rows
                                                If Not IsDBNull(CalMA_Row("GoogleCalEmail")) Then
                                                    If CalMA_Row("GoogleCalEmail").ToString <> "" Then
                                                        AttendeeArray.Add(New EventAttendee With {
                                                            .Email = CalMA_Row("GoogleCalEmail").ToString
                                                        })
                                                        mEvent.Attendees = AttendeeArray
                                                    End If
                                                End If
                                            Next
                                        End If

                                        ' Update sends the full edited event object as the new
                                        ' version. A failure here leaves through the outer
                                        ' handlers, so the remaining events and this row's pending
                                        ' update are not processed in this run.
                                        service.Events.Update(mEvent, Cal_ID, mEvent.Id).Execute()
                                        countEditedEventsGoogle += 1
                                    End If
                                End If
                            End If
                        Next
                        Try
                            ' Writes every edited row of this event through the builder's
                            ' commands. A failure is logged, and the next event continues.
                            da.Update(ds.Tables(0))
                        Catch ex As Exception
                            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try
                    End If
                Next
                Me.Msg = Cal_ID & ": Bitte warten ..."
                PipeClient_Send()
            End If
        Catch ex As Google.GoogleApiException
            skipGoogleAccount = True
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            skipGoogleAccount = True
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Exception
            If ex.Message = "Google.Apis.Requests.RequestError  Not Found [404]  Errors [   Message[Not Found] Location[ - ] Reason[notFound] Domain[global]  ]  " Then
                Debug.Print("ex")

            End If
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a "street, postcode place" string for an appointment. It reads the document table
    ''' named by Belegart when a document number is given, preferring the object address columns.
    ''' Otherwise it reads the address table named by AdressArt. It returns "" when neither
    ''' reference is usable or no row matches.
    ''' </summary>
    Private Function Get_TerminOrt_Access(Belegart As String, BelegNr As Long, AdressArt As String, AdressNr As Long) As String
        Dim cmd As New OleDbCommand
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim cn As OleDbConnection = Nothing

        Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
        Using cn
            cn = New OleDbConnection(cnString)
            cn.Open()
            cmd.Connection = cn

            ' The document reference has priority. The address reference is used only when
            ' Belegart is empty or BelegNr is 0, and it also needs a name and a non-zero number.
            If Belegart.Length > 0 And BelegNr <> 0 Then
                ' Table names cannot be parameters, so the name is bracket-quoted with any ]
                ' doubled to keep it one identifier; the number is bound as a parameter.
                cmd.CommandText = "Select * From [" & Belegart.Replace("]", "]]") & "] where Nr = @Nr"
                da.SelectCommand = cmd
                da.SelectCommand.Parameters.Add("@Nr", OleDbType.BigInt).Value = BelegNr
                da.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    For Each bRow As DataRow In ds.Tables(0).Rows
                        If Not IsDBNull(bRow("ObjStraße")) Then
                            If bRow("ObjStrasse").ToString <> "" Then
                                ' The first row returns at once, so at most one row of the result
                                ' is read.
                                Return bRow("objStraße") & ", " & bRow("objS-PLZ") & " " & bRow("objS-Ort")
                            Else
                                Return bRow("Straße") & ", " & bRow("S-PLZ") & " " & bRow("S-Ort")
                            End If
                        Else
                            Return bRow("Straße") & ", " & bRow("S-PLZ") & " " & bRow("S-Ort")
                        End If

                    Next
                End If
            Else
                If AdressArt.Length > 0 And AdressNr <> 0 Then
                    cmd.CommandText = "Select * From [" & AdressArt.Replace("]", "]]") & "] where Nr = @Nr"
                    da.SelectCommand = cmd
                    da.SelectCommand.Parameters.Add("@Nr", OleDbType.BigInt).Value = AdressNr
                    da.Fill(ds)
                    If ds.Tables(0).Rows.Count > 0 Then
                        For Each bRow As DataRow In ds.Tables(0).Rows
                            Return bRow("Straße") & ", " & bRow("S-PLZ") & " " & bRow("S-Ort")
                        Next
                    End If

                End If
            End If
            If Not cn Is Nothing Then cn.Close()
            Return ""

        End Using
    End Function
    ''' <summary>
    ''' MySQL twin of Get_TerminOrt_Access. Table names are quoted with backticks, doubling any
    ''' backtick inside.
    ''' </summary>
    Private Function Get_TerminOrt_MySQL(Belegart As String, BelegNr As Long, AdressArt As String, AdressNr As Long) As String
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim cn As MySqlConnection = Nothing

        Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        Using cn
            cn = New MySqlConnection(cnString)
            cn.Open()
            cmd.Connection = cn
            If Belegart.Length > 0 And BelegNr <> 0 Then
                cmd.CommandText = "Select * From `" & Belegart.Replace("`", "``") & "` where Nr = @Nr"
                da.SelectCommand = cmd
                da.SelectCommand.Parameters.Add("@Nr", MySqlDbType.Int64).Value = BelegNr
                da.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    For Each bRow As DataRow In ds.Tables(0).Rows
                        If Not IsDBNull(bRow("ObjStraße")) Then
                            If bRow("ObjStrasse").ToString <> "" Then
                                Return bRow("objStraße") & ", " & bRow("objS-PLZ") & " " & bRow("objS-Ort")
                            Else
                                Return bRow("Straße") & ", " & bRow("S-PLZ") & " " & bRow("S-Ort")
                            End If
                        Else
                            Return bRow("Straße") & ", " & bRow("S-PLZ") & " " & bRow("S-Ort")
                        End If

                    Next
                End If
            Else
                If AdressArt.Length > 0 And AdressNr <> 0 Then
                    cmd.CommandText = "Select * From `" & AdressArt.Replace("`", "``") & "` where Nr = @Nr"
                    da.SelectCommand = cmd
                    da.SelectCommand.Parameters.Add("@Nr", MySqlDbType.Int64).Value = AdressNr
                    da.Fill(ds)
                    If ds.Tables(0).Rows.Count > 0 Then
                        For Each bRow As DataRow In ds.Tables(0).Rows
                            Return bRow("Straße") & ", " & bRow("S-PLZ") & " " & bRow("S-Ort")
                        Next
                    End If

                End If
            End If
            If Not cn Is Nothing Then cn.Close()
            Return ""

        End Using
    End Function
    ''' <summary>
    ''' MySQL twin of GetEvents_Access with the same window, full-page retry and merge rules. The
    ''' lookup fill runs without AddWithKey, and no closing status message is sent.
    ''' </summary>
    Private Sub GetEvents_MySql(MitarbNr As Long, Cal_ID As String, SyncTime As DateTime, StartTime As DateTime)
        Try
            Dim mEvent As [Event]
            Const numEventsPerRequest As Integer = 2500
            Me.Msg = Cal_ID & ": Warten auf Antwort von Google ..."
            PipeClient_Send()
            Dim eventsListRequest As EventsResource.ListRequest = service.Events.List(Cal_ID)
            eventsListRequest.TimeMin = DateTime.Now.AddDays(-3)

            eventsListRequest.ShowDeleted = True
            If MonthsToSync >= 1 Then
                eventsListRequest.TimeMax = DateTime.Now.AddMonths(MonthsToSync)
            Else
                eventsListRequest.TimeMax = DateTime.Now.AddMonths(1)
            End If
            eventsListRequest.MaxResults = numEventsPerRequest
            Dim i As Integer = 0
            Dim listEvents As Google.Apis.Calendar.v3.Data.Events = eventsListRequest.Execute()

            Dim eventslist As IList(Of [Event]) = listEvents.Items
            If eventslist.Count >= numEventsPerRequest Then
                ' Same full-page rule as the Access path: one month less, then start over.
                MonthsToSync = MonthsToSync - 1
                eventsListRequest = Nothing
                GetEvents_MySql(MitarbNr, Cal_ID, SyncTime, StartTime)
            Else
                Me.Msg = Cal_ID & ": Verarbeite " & eventslist.Count & " Termine"
                PipeClient_Send()
                For Each mEvent In eventslist
                    Dim cn As MySqlConnection = Nothing
                    Dim cmd As New MySqlCommand
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet
                    Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
                    i += 1
                    Using cn
                        cn = New MySqlConnection(cnString)
                        cn.Open()
                        cmd.Connection = cn
                        cmd.CommandText = "Select * From Kalendertermine where GoogleUID = @GoogleUID"
                        da.SelectCommand = cmd
                        da.SelectCommand.Parameters.Add("@GoogleUID", MySqlDbType.VarChar, 250).Value = mEvent.Id
                        da.Fill(ds)
                        cn.Close()
                    End Using
                    Dim catcmd As MySqlCommandBuilder = New MySqlCommandBuilder(da)
                    catcmd.RefreshSchema()
                    If ds.Tables(0).Rows.Count = 0 Then 'Wenn Google-Id nicht in PN vorhanden ist, dann...
                        ' Status is compared directly as a string here; a cancelled event unknown
                        ' locally is ignored.
                        If mEvent.Status <> "cancelled" Then
                            Dim catcmdAddNewRow As New MySqlCommand
                            catcmdAddNewRow.Connection = cn
                            catcmdAddNewRow.CommandText = "INSERT INTO Kalendertermine (LastUpdated, MitarbeiterNr, vonDatum, vonZeit, bisDatum, bisZeit, Suchbegriff, Beschreibung, GoogleUID, GoogleSyncTime, GoogleSyncMaster, GoogleEditURL) " &
                                "VALUES (@LastUpdated, @MitarbeiterNr, @vonDatum, @vonZeit, @bisDatum, @bisZeit, @Suchbegriff, @Beschreibung, @GoogleUID, @GoogleSyncTime, @GoogleSyncMaster, @GoogleEditURL)"
                            'Create new record
                            catcmdAddNewRow.Parameters.AddWithValue("@LastUpdated", New DateTime(mEvent.Updated.Value.Year, mEvent.Updated.Value.Month, mEvent.Updated.Value.Day, mEvent.Updated.Value.Hour, mEvent.Updated.Value.Minute, mEvent.Updated.Value.Second))
                            catcmdAddNewRow.Parameters.AddWithValue("@MitarbeiterNr", MitarbNr)
                            If mEvent.Start.DateTime.HasValue = True Then
                                catcmdAddNewRow.Parameters.AddWithValue("@vonDatum", New DateTime(mEvent.Start.DateTime.Value.Year, mEvent.Start.DateTime.Value.Month, mEvent.Start.DateTime.Value.Day))
                                Dim vonZeit As New DateTime(1899, 12, 30, mEvent.Start.DateTime.Value.Hour, mEvent.Start.DateTime.Value.Minute, mEvent.Start.DateTime.Value.Second)
                                catcmdAddNewRow.Parameters.AddWithValue("@vonZeit", vonZeit)
                            Else
                                catcmdAddNewRow.Parameters.AddWithValue("@vonDatum", mEvent.Start.Date)
                                Dim vonZeit As New DateTime(1899, 12, 30, 6, 0, 0)
                                catcmdAddNewRow.Parameters.AddWithValue("@vonZeit", vonZeit)
                            End If
                            If mEvent.End.DateTime.HasValue = True Then
                                catcmdAddNewRow.Parameters.AddWithValue("@bisDatum", New DateTime(mEvent.End.DateTime.Value.Year, mEvent.End.DateTime.Value.Month, mEvent.End.DateTime.Value.Day))
                                Dim bisZeit As New DateTime(1899, 12, 30, mEvent.End.DateTime.Value.Hour, mEvent.End.DateTime.Value.Minute, mEvent.End.DateTime.Value.Second)
                                catcmdAddNewRow.Parameters.AddWithValue("@bisZeit", bisZeit)
                            Else
                                Dim EndeDatum As Date = DateAdd(DateInterval.Day, -1, CDate(mEvent.End.Date))
                                catcmdAddNewRow.Parameters.AddWithValue("@bisDatum", EndeDatum)

                                Dim bisZeit As New DateTime(1899, 12, 30, 22, 0, 0)
                                catcmdAddNewRow.Parameters.AddWithValue("@bisZeit", bisZeit)
                            End If
                            If Not mEvent.Summary Is Nothing Then
                                catcmdAddNewRow.Parameters.AddWithValue("@Suchbegriff", mEvent.Summary)
                            Else
                                catcmdAddNewRow.Parameters.AddWithValue("@Suchbegriff", "")
                            End If
                            If Not mEvent.Description Is Nothing Then
                                If mEvent.Description.Length > 50 Then
                                    catcmdAddNewRow.Parameters.AddWithValue("@Beschreibung", Mid(mEvent.Description, 1, 50))
                                Else
                                    catcmdAddNewRow.Parameters.AddWithValue("@Beschreibung", mEvent.Description)
                                End If
                            Else
                                catcmdAddNewRow.Parameters.AddWithValue("@Beschreibung", "")
                            End If
                            catcmdAddNewRow.Parameters.AddWithValue("@GoogleUID", mEvent.Id.ToString)
                            catcmdAddNewRow.Parameters.AddWithValue("@GoogleSyncTime", New DateTime(SyncTime.Year, SyncTime.Month, SyncTime.Day, SyncTime.Hour, SyncTime.Minute, SyncTime.Second))
                            catcmdAddNewRow.Parameters.AddWithValue("@GoogleSyncMaster", "Google")
                            catcmdAddNewRow.Parameters.AddWithValue("@GoogleEditURL", mEvent.HtmlLink.ToString)

                            Try
                                cn.Open()
                                catcmdAddNewRow.ExecuteNonQuery()
                                cn.Close()
                                countCreatedEventsPN += 1
                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                            End Try
                        End If
                    Else
                        For Each dsRow As DataRow In ds.Tables(0).Rows
                            If mEvent.Status = "cancelled" Then
                                dsRow.BeginEdit()
                                dsRow("Belegart") = DBNull.Value
                                dsRow("Meldedatum") = DBNull.Value
                                dsRow("Meldezeit") = DBNull.Value
                                If CDate(dsRow("vonDatum")) > CDate("01.01.1950") Then dsRow("vonDatum") = DateAdd("yyyy", -100, CDate(dsRow("vonDatum")))
                                If CDate(dsRow("bisDatum")) > CDate("01.01.1950") Then dsRow("bisDatum") = DateAdd("yyyy", -100, CDate(dsRow("bisDatum")))

                                dsRow("GoogleUID") = DBNull.Value
                                dsRow("GoogleSyncTime") = SyncTime
                                dsRow("GoogleSyncMaster") = "Google"
                                dsRow("GoogleEditUrl") = DBNull.Value
                                dsRow.EndEdit()
                                AddRow_OutputTable(dsRow("ID"), dsRow("MitarbeiterNr"))
                                countDeletedEventsPN += 1
                            Else
                                ' Updated is a nullable DateTime. If Google sent none, both
                                ' comparisons yield Nothing, which If treats as False, so such an
                                ' event takes the Else branch and the local row wins.
                                If mEvent.Updated > CDate(dsRow("LastUpdated")) Then 'Termin aktualisieren
                                    dsRow.BeginEdit()
                                    dsRow("LastUpdated") = mEvent.Updated
                                    If mEvent.Start.DateTime.HasValue = True Then
                                        dsRow("vonDatum") = New DateTime(mEvent.Start.DateTime.Value.Year, mEvent.Start.DateTime.Value.Month, mEvent.Start.DateTime.Value.Day)
                                        Dim vonZeit As New DateTime(1899, 12, 30, mEvent.Start.DateTime.Value.Hour, mEvent.Start.DateTime.Value.Minute, mEvent.Start.DateTime.Value.Second)
                                        dsRow("vonZeit") = vonZeit
                                    Else
                                        dsRow("vonDatum") = mEvent.Start.Date
                                        Dim vonZeit As New DateTime(1899, 12, 30, 6, 0, 0)
                                        dsRow("vonZeit") = vonZeit
                                    End If
                                    If mEvent.End.DateTime.HasValue = True Then
                                        dsRow("bisDatum") = New DateTime(mEvent.End.DateTime.Value.Year, mEvent.End.DateTime.Value.Month, mEvent.End.DateTime.Value.Day)
                                        Dim bisZeit As New DateTime(1899, 12, 30, mEvent.End.DateTime.Value.Hour, mEvent.End.DateTime.Value.Minute, mEvent.End.DateTime.Value.Second)
                                        dsRow("bisZeit") = bisZeit
                                    Else
                                        Dim EndeDatum As Date = DateAdd(DateInterval.Day, -1, CDate(mEvent.End.Date))
                                        dsRow("bisDatum") = EndeDatum
                                        Dim bisZeit As New DateTime(1899, 12, 30, 22, 0, 0)
                                        dsRow("bisZeit") = bisZeit
                                    End If
                                    If Not mEvent.Summary Is Nothing Then
                                        dsRow("Suchbegriff") = mEvent.Summary
                                    Else
                                        dsRow("Suchbegriff") = ""
                                    End If
                                    If Not mEvent.Description Is Nothing Then
                                        If mEvent.Description.Length > 50 Then
                                            dsRow("Beschreibung") = Mid(mEvent.Description, 1, 50)

                                        Else
                                            dsRow("Beschreibung") = mEvent.Description
                                        End If
                                    Else
                                        dsRow("Beschreibung") = ""

                                    End If
                                    dsRow("GoogleSyncTime") = SyncTime
                                    dsRow("GoogleSyncMaster") = "Google"
                                    dsRow("GoogleUID") = mEvent.Id ' Neue UID
                                    dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                    dsRow.EndEdit()
                                    countEditedEventsPN += 1
                                ElseIf mEvent.Updated = CDate(dsRow("LastUpdated")) Then
                                    dsRow.BeginEdit()
                                    dsRow("GoogleSyncTime") = SyncTime
                                    dsRow("GoogleSyncMaster") = "Sync"
                                    If IsDBNull(dsRow("GoogleEditUrl")) Then
                                        dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                    Else
                                        If CStr(dsRow("GoogleEditUrl")) <> mEvent.HtmlLink.ToString Then
                                            dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                        End If
                                    End If

                                    dsRow.EndEdit()
                                Else
                                    Dim vonDatum As DateTime
                                    Dim vonZeit As DateTime
                                    Dim bisDatum As DateTime
                                    Dim bisZeit As DateTime

                                    vonDatum = dsRow("vonDatum")
                                    vonZeit = dsRow("vonZeit")
                                    vonDatum = New DateTime(vonDatum.Year, vonDatum.Month, vonDatum.Day, vonZeit.Hour, vonZeit.Minute, vonZeit.Second)
                                    bisDatum = dsRow("bisDatum")
                                    bisZeit = dsRow("bisZeit")
                                    bisDatum = New DateTime(bisDatum.Year, bisDatum.Month, bisDatum.Day, bisZeit.Hour, bisZeit.Minute, bisZeit.Second)

                                    dsRow.BeginEdit()
                                    dsRow("GoogleSyncTime") = SyncTime
                                    dsRow("GoogleSyncMaster") = "PN"
                                    If IsDBNull(dsRow("GoogleEditUrl")) Then
                                        dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                    Else
                                        If dsRow("GoogleEditUrl").ToString <> mEvent.HtmlLink.ToString Then
                                            dsRow("GoogleEditUrl") = mEvent.HtmlLink.ToString
                                        End If
                                    End If
                                    dsRow.EndEdit()
                                    ' Same cutoff as in GetEvents_Access; callers pass yesterday,
                                    ' so the local data goes to Google.
                                    If StartTime > DateAdd("YYYY", -50, Now) Then
                                        Dim Ort As String = ""
                                        Dim cmdCalMA As New MySqlCommand
                                        Dim daCalMA As New MySqlDataAdapter
                                        Dim dsCalMA As New DataSet
                                        cmdCalMA.Connection = cn
                                        cmdCalMA.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail  FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr where KalID = " & CLng(dsRow("ID"))
                                        daCalMA.SelectCommand = cmdCalMA
                                        daCalMA.Fill(dsCalMA)

                                        mEvent.Summary = dsRow("Suchbegriff").ToString
                                        mEvent.Description = dsRow("Beschreibung").ToString
                                        mEvent.Location = Ort
                                        Dim _startTime As New EventDateTime()
                                        _startTime.DateTime = vonDatum
                                        Dim _endTime As New EventDateTime()
                                        _endTime.DateTime = bisDatum
                                        mEvent.Start = _startTime
                                        mEvent.End = _endTime
                                        If Not dsCalMA.Tables(0) Is Nothing Then
                                            Dim AttendeeArray As New List(Of EventAttendee)
                                            For Each CalMA_Row As DataRow In dsCalMA.Tables(0).Rows
                                                If Not IsDBNull(CalMA_Row("GoogleCalEmail")) Then
                                                    If CalMA_Row("GoogleCalEmail").ToString <> "" Then
                                                        AttendeeArray.Add(New EventAttendee With {
                                                            .Email = CalMA_Row("GoogleCalEmail").ToString
                                                        })
                                                        mEvent.Attendees = AttendeeArray
                                                    End If
                                                End If
                                            Next
                                        End If
                                        ' Sends the edited event as the new version; failures
                                        ' leave through the outer handlers.
                                        service.Events.Update(mEvent, Cal_ID, mEvent.Id).Execute()
                                        countEditedEventsGoogle += 1
                                    End If
                                End If
                            End If
                        Next
                        Try
                            da.Update(ds.Tables(0))
                        Catch ex As Exception
                            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try
                    End If

                Next
            End If
        Catch ex As Google.GoogleApiException
            ' As in GetEvents_Access, only Google API and token errors set skipGoogleAccount; all
            ' other exceptions are just logged.
            skipGoogleAccount = True
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            skipGoogleAccount = True
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the INI file found one directory above the program, picks the MySQL or Access backend
    ''' and checks that its driver is installed. It then starts the pipe server and the worker.
    ''' Every path that cannot start calls Me.Stop and returns before IsRunning becomes True.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            EventLog1.WriteEntry("GoogleCalendar_Service wird gestartet")
            IsRunning = False
            Dim _LTIUniversal As String

            ' getHandwerkDirectory is the parent of the program directory; without the INI file
            ' there, the service stops at once.
            If File.Exists(getHandwerkDirectory() & "\hw2000.ini") = True Then
                Dim HandwerkIniFile As New ConfigFile(getHandwerkDirectory() & "\hw2000.ini")

                AccessDatenpfad = HandwerkIniFile.ReadValue("System", "Datenpfad", "", 1024)
                _LTIUniversal = HandwerkIniFile.ReadValue("SQLServer", "Aktiviert", "", 1024)
                MySqlServer = HandwerkIniFile.ReadValue("SQLServer", "Server", "", 1024)
                MySqlPort = HandwerkIniFile.ReadValue("SQLServer", "Port", "", 1024)
                MySqlUser = HandwerkIniFile.ReadValue("SQLServer", "User", "", 1024)
                MySqlPW = HandwerkIniFile.ReadValue("SQLServer", "PASSWORD", "", 1024)
                MySqlAdressen = HandwerkIniFile.ReadValue("SQLServerKataloge", "adressen", "", 1024)

                HandwerkIniFile = Nothing

                ' MySQL is chosen only when the INI flag is exactly "-1" and a database name is
                ' set. Otherwise a non-empty Datenpfad selects Access, and with neither the
                ' service stops.
                If _LTIUniversal = "-1" And Me.MySqlAdressen <> "" Then
                    MySqlDB = True
                    ' IsInstalled matches a case-insensitive substring of uninstall display names.
                    ' When the driver is missing, its installer is launched from the program
                    ' directory and the service stops, so the service must be started again
                    ' afterwards.
                    If IsInstalled("MySQL Connector Net 6.8.3") = False Then 'MySql.Data driver installieren
                        Dim InstallationsDateipfad_MySQl_Connector_Net As New DirectoryInfo(ApplicationPath)
                        Process.Start(InstallationsDateipfad_MySQl_Connector_Net.FullName & "\mysql-connector-net-6.8.3.msi")
                        Me.Stop()
                        Exit Sub
                    End If
                Else
                    If AccessDatenpfad <> "" Then
                        AccessDB = True
                        ' Appended without a separator, so Datenpfad has to end in one.
                        AccessDatenpfad &= "Adressen.mdb"
                        If IsInstalled("Access Database Engine") = False Then
                            Dim InstallationsDateipfad_Accesstreiber As New DirectoryInfo(ApplicationPath)
                            Process.Start(InstallationsDateipfad_Accesstreiber.FullName & "\AccessDatabaseEngine.exe")
                            Me.Stop()
                            Exit Sub
                        End If
                    Else
                        Me.Stop()
                        Exit Sub
                    End If

                End If
                ' Must run before any sync, since AddRow_OutputTable needs the columns created
                ' here.
                Me.CreateOutputTable()
                ' PipeServer takes the interval labels; under Mono its message mode fails inside it.
                PipeServer.owner = Me
                ' The inbound pipe name differs from the one PipeClient_Send writes to, so status
                ' output and incoming messages travel over separate pipes.
                PipeServer.pipeName = "Pipe_PN_CalendarService_Intervall"
                ' The pipe server runs on its own pool task, independent of the sync worker.
                Task.Run(AddressOf PipeServer.createPipeServer)
                scopes.Add(CalendarService.Scope.Calendar)
                OAUth2Credential = Nothing
                ' Set before the worker is queued, so once the worker exists, OnStop waits for it.
                IsRunning = True
                ' The worker runs on the thread pool so OnStart can return to the Service Control
                ' Manager without waiting for a sync.
                ThreadPool.QueueUserWorkItem(AddressOf ServiceWorkerThread)
            Else
                Me.Stop()
            End If
        Catch ex As Exception
            ' Any startup error is written to the file log and stops the service.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Me.Stop()
        End Try
    End Sub
    ''' <summary>
    ''' Blocks until the worker has finished its current sync and its pause, so stopping can take a
    ''' full cycle plus the interval. When OnStart stopped before starting the worker, nothing waits.
    ''' </summary>
    Protected Overrides Sub OnStop()
        EventLog1.WriteEntry("GoogleCalendar_Service wird beendet")
        stopping = True
        If IsRunning Then stoppedEvent.WaitOne()
    End Sub

    ''' <summary>
    ''' Worker loop: one full sync, then a pause read from ServiceIntervall under
    ''' HKEY_USERS\.DEFAULT, repeated until stopping is set. Only after the loop ends is
    ''' stoppedEvent set, which releases OnStop.
    ''' </summary>
    Private Sub ServiceWorkerThread(ByVal state As Object)

        While (Not stopping)
            DoNextExecution()
            Dim refInterval As String = ""
            Try
                ' If the key is missing, OpenSubKey returns Nothing and GetValue throws, and the
                ' Catch then uses 15000 without writing anything. The value 15000 is written only
                ' when the key exists but its value is empty or absent.
                Dim regKey As RegistryKey = Registry.Users.OpenSubKey(".DEFAULT\Software\JalviTra\PN_Google_Service", False)
                refInterval = regKey.GetValue("ServiceIntervall", String.Empty)
                regKey.Close()
                If refInterval = "" Then
                    Dim registryNew As RegistryKey = My.Computer.Registry.Users.CreateSubKey(".DEFAULT\Software\JalviTra\PN_Google_Service")
                    registryNew.SetValue("ServiceIntervall", 15000)
                    registryNew.Close()
                    refInterval = "15000"
                End If
            Catch ex As Exception
                refInterval = "15000"
            End Try

            ' The string is converted to an Integer count of milliseconds; 15000 means 15 seconds
            ' between cycles.
            Thread.Sleep(refInterval)
        End While
        stoppedEvent.Set()
    End Sub
    ''' <summary>
    ''' One cycle: runs the account loop of the active backend. If any Google cancellations were
    ''' recorded, it then writes dtOutput as XML and copies each row to KalenderTermine_MobilSenden.
    ''' Errors escaping these steps go to the event log, not the file log.
    ''' </summary>
    Public Sub DoNextExecution()
        Try
            Me.EventLog1.WriteEntry("Starte Sync")
            If AccessDB = True Then GetRefreshToken_Access()
            If MySqlDB = True Then GetRefreshToken_MySQL()

            EventLog1.WriteEntry("Beende Sync")
            If Me.dtOutput.Rows.Count > 0 Then
                ' The XML file lives in the Temp directory two levels above the program. It is
                ' overwritten each time and holds every row dtOutput currently contains.
                Me.dtOutput.WriteXml(Me.getTempDirectory & "\GoogleSync_Output.xml")
                For Each Row As DataRow In Me.dtOutput.Rows
                    If AccessDB = True Then Write_dtOutputToDB_Access(Row("ID"), Row("MitarbeiterNr"))
                    If MySqlDB = True Then Write_dtOutputToDB_MySQL(Row("ID"), Row("MitarbeiterNr"))

                Next
            End If
        Catch ex As Exception
            EventLog1.WriteEntry(ex.Message & vbNewLine & ex.StackTrace)
        End Try


    End Sub
    Private Sub thisTimer_Tick(sender As Object, e As EventArgs)
        Me.DoNextExecution()

    End Sub
    Protected Overrides Sub OnContinue()
        MyBase.OnContinue()

    End Sub
    ''' <summary>
    ''' Registers the event source on first run, which needs administrative rights. It then binds
    ''' EventLog1 to that source and prepares the stop flag and the unsignaled stop event before the
    ''' service starts.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        If Not System.Diagnostics.EventLog.SourceExists("GoogleCalendar_Service") Then
            System.Diagnostics.EventLog.CreateEventSource(
                "GoogleCalendar_Service", "GoogleCalendar_Service_NewLog")
        End If
        EventLog1.Source = "GoogleCalendar_Service"
        ' With Log empty, the log is taken from the source's registration, here
        ' GoogleCalendar_Service_NewLog.
        EventLog1.Log = ""
        stopping = False
        stoppedEvent = New ManualResetEvent(False)
    End Sub
    ''' <summary>
    ''' Sends Msg as one line to the local pipe Pipe_PN_CalendarService, opening a new connection
    ''' per message. When no listener connects within 2000 ms, the message is dropped silently.
    ''' Without a listener, each status message therefore costs up to two seconds of sync time.
    ''' </summary>
    Private Sub PipeClient_Send()
        Using pipeClient As New NamedPipeClientStream(".", "Pipe_PN_CalendarService", PipeDirection.Out, PipeOptions.Asynchronous)
            Try
                pipeClient.Connect(2000)
            Catch ex As Exception
                Exit Sub
            End Try

            ' Disposing the writer flushes the line and closes the pipe, ending this message's
            ' stream for the reader.
            Using sw As StreamWriter = New StreamWriter(pipeClient)
                sw.WriteLine(Me.Msg)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Defines dtOutput: ID is an Int32 with AutoIncrement and becomes the primary key through
    ''' constraint "Key1", and MitarbeiterNr is an Int32. Because of that key, a local row can
    ''' appear only once.
    ''' </summary>
    Private Sub CreateOutputTable()
        'Column ID
        Dim columnLFDNR As New DataColumn("ID")
        columnLFDNR.DataType = GetType(System.Int32)
        columnLFDNR.AutoIncrement = True
        'Column MitarbbeiterNr
        Dim columnMitNr As New DataColumn("MitarbeiterNr")
        columnMitNr.DataType = GetType(System.Int32)
        'Add the Column
        Me.dtOutput.Columns.Add(columnLFDNR)
        Me.dtOutput.Columns.Add(columnMitNr)
        Me.dtOutput.Constraints.Add("Key1", columnLFDNR, True)
    End Sub
    ''' <summary>
    ''' The explicit ID replaces the auto-increment value. A duplicate ID or a failed conversion
    ''' raises an exception that is logged and not passed on.
    ''' </summary>
    Private Sub AddRow_OutputTable(ID As Integer, MitNr As Integer)
        Try
            Dim newrow As DataRow = Me.dtOutput.NewRow()
            newrow("ID") = ID
            newrow("MitarbeiterNr") = MitNr
            Me.dtOutput.Rows.Add(newrow)
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a KalenderTermine_MobilSenden row holding KalID and MitNr, but only when its select
    ''' returns no row. The insert comes from a command builder, which needs the key loaded by
    ''' AddWithKey. Errors go to the file log.
    ''' </summary>
    Private Sub Write_dtOutputToDB_MySQL(ID As Integer, MitNr As Integer)
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim cn As MySqlConnection = Nothing
        Dim ds As New DataSet
        Try
            Dim cnString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            cn = New MySqlConnection(cnString)
            Using cn
                cn = New MySqlConnection(cnString)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "Select * From KalenderTermine_MobilSenden Where KalID = " & ID & " and  MitNr = MitNr"
                da.SelectCommand = cmd
                da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                da.Fill(ds)
                If ds.Tables(0).Rows.Count = 0 Then
                    Dim newrow As DataRow = ds.Tables(0).NewRow()
                    newrow("KalID") = ID
                    newrow("MitNr") = MitNr
                    ds.Tables(0).Rows.Add(newrow)
                    Dim catcmd As MySqlCommandBuilder = New MySqlCommandBuilder(da)
                    da.Update(ds.Tables(0))
                Else
                End If
                If Not cn Is Nothing Then cn.Close()
            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Access twin of Write_dtOutputToDB_MySQL without its own error handling. An exception reaches
    ''' DoNextExecution, which logs it to the event log and skips the remaining rows.
    ''' </summary>
    Private Sub Write_dtOutputToDB_Access(ID As Integer, MitNr As Integer)
        Dim cmd As New OleDbCommand
        Dim da As New OleDbDataAdapter
        Dim cn As OleDbConnection = Nothing
        Dim ds As New DataSet
        Dim cnString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
        Using cn
            cn = New OleDbConnection(cnString)
            cn.Open()
            cmd.Connection = cn
            cmd.CommandText = "Select * From KalenderTermine_MobilSenden Where KalID = " & ID & " and  MitNr = MitNr"
            da.SelectCommand = cmd
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.Fill(ds)
            If ds.Tables(0).Rows.Count = 0 Then
                Dim newrow As DataRow = ds.Tables(0).NewRow()
                newrow("KalID") = ID
                newrow("MitNr") = MitNr
                ds.Tables(0).Rows.Add(newrow)
                Dim catcmd As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                da.Update(ds.Tables(0))
            Else
            End If
            If Not cn Is Nothing Then cn.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Searches the uninstall entries under HKEY_LOCAL_MACHINE for a DisplayName containing
    ''' ProgramName, ignoring case; an empty name returns False.
    ''' </summary>
    Private Function IsInstalled(ProgramName As String) As Boolean
        If ProgramName <> "" Then
            Dim uninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
            Dim reg1 As RegistryKey = Registry.LocalMachine
            Dim reg2 As RegistryKey = Registry.LocalMachine
            For Each subkeyName As String In reg1.OpenSubKey(uninstallKey).GetSubKeyNames()
                Dim programNameValue As Object = reg2.OpenSubKey(uninstallKey & "\" & subkeyName).GetValue("DisplayName")
                If programNameValue Is Nothing = False Then
                    If programNameValue.ToString.ToLower.Contains(ProgramName.ToLower) = True Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Appends a time-stamped entry to C:\Error.txt. Above 2 MiB (2097152 = 2 × 1024 × 1024 bytes)
    ''' the file is first renamed with today's short date appended, unless that name is taken; then
    ''' it grows on. Any failure while logging is swallowed.
    ''' </summary>
    Public Sub WriteErrorLog(ErrorMessage As String)
        Try
            Dim LogPFad As String = "C:\Error.txt"
            If LogPFad <> "" Then
                Dim f As New FileInfo(LogPFad)
                If f.Exists Then
                    If f.Length > 2097152 And Not File.Exists(LogPFad & "_" & Now.ToShortDateString) Then
                        Dim newPath As String
                        newPath = LogPFad & "_" & Now.ToShortDateString
                        f.MoveTo(newPath)
                    End If
                End If
                ' OpenOrCreate does not append, so the stream is moved to the end first and new
                ' text goes after earlier entries.
                Dim stream As New FileStream(LogPFad, FileMode.OpenOrCreate, FileAccess.Write)
                Dim sw As New StreamWriter(stream)
                sw.BaseStream.Seek(0, SeekOrigin.End)
                sw.WriteLine()
                sw.Write(Now())
                sw.Write(" " & ErrorMessage & vbNewLine & "---------------------------------------------------------------------------------------------------------------------------------")
                sw.Close()
                stream.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Two directories above the program directory plus "\Temp"; returns "" if either parent level
    ''' is missing.
    ''' </summary>
    Private Function getTempDirectory() As String
        Dim path As String
        Try
            Dim di As New DirectoryInfo(ApplicationPath)
            Dim di2 As New DirectoryInfo(di.Parent.FullName)
            Dim di3 As New DirectoryInfo(di2.Parent.FullName)
            path = di3.ToString & "\Temp"
        Catch ex As Exception
            path = ""
        End Try
        Return path
    End Function
    ''' <summary>
    ''' Parent of the program directory; returns "" if it has none.
    ''' </summary>
    Private Function getHandwerkDirectory() As String
        Dim path As String
        Try
            Dim di As New DirectoryInfo(ApplicationPath)
            Dim di2 As New DirectoryInfo(di.Parent.FullName)
            path = di2.ToString
        Catch ex As Exception
            path = ""
        End Try
        Return path
    End Function
    ''' <summary>
    ''' Directory of the entry assembly. Each call also writes that path to the file log through
    ''' WriteErrorLog.
    ''' </summary>
    Private Function ApplicationPath() As String
        WriteErrorLog(IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly.Location))
        Return IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly.Location)
    End Function
End Class
