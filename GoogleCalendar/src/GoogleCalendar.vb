' Synchronises each employee's appointments in a local Access or MySQL database with that
' employee's Google Calendar. When started with an employee number and an account as arguments, it
' instead runs only the Google sign-in and stores the resulting refresh token for that employee.
' Form1_Load reads the database settings and starts a background worker. The worker either loops
' over employees with stored tokens or runs the sign-in. For each employee the steps run in a
' fixed order: merge the Google listing, push new local rows, delete back-dated rows, then unlink
' rows the listing no longer returned. The methods share state through fields such as service,
' Cal_ID, MitNr, Msg and skipGoogleAccount.
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Services
Imports Google.Apis.Auth.OAuth2
Imports System.IO
Imports System.Threading
Imports Google.Apis.Util.Store
Imports System.Data.OleDb

''' <summary>
''' The class works as a form. It handles its own Load event, drives ProgressBar1, Timer1,
''' BackgroundWorker1 and FileSystemWatcher1, and closes itself when the work ends. Almost every
''' database step exists as an Access twin and a MySQL twin with the same sequence of steps. Only
''' one set runs, chosen by AccessDB or MySqlDB.
''' </summary>
Public Class GoogleCalendar

#Region "Properties"
    ''' <summary>
    ''' Google Calendar client that GetGredentials builds around the current account's credential.
    ''' AddEvents, DeleteEvents and both GetEvents methods send through it, so it must be rebuilt
    ''' before each employee's steps, which GetGredentials does on every call.
    ''' </summary>
    Private service As CalendarService
    ''' <summary>
    ''' The employee loops reset this to Nothing before each sign-in, so the Nothing check after
    ''' GetGredentials cannot pass on the previous employee's credential.
    ''' </summary>
    Private OAUth2Credential As UserCredential = Nothing
    ''' <summary>
    ''' This is True in token mode, that is, when command-line argument 1 or 2 is given. It makes
    ''' the worker run only the sign-in, points FileSystemWatcher1 at the token folder and keeps
    ''' RunWorkerCompleted from closing the form.
    ''' </summary>
    Private justSaveRefreshToken As Boolean = False

    ''' <summary>
    ''' Exactly one of AccessDB and MySqlDB is True once Form1_Load gets past its checks, because
    ''' they are set in exclusive branches. MySQL wins when both databases are configured. Every
    ''' database step tests these flags to pick its Access or MySQL twin.
    ''' </summary>
    Private AccessDB As Boolean = False
    Private MySqlDB As Boolean = False

    ''' <summary>
    ''' Connection settings read from hw2000.ini in Form1_Load. AccessDatenpfad gets Adressen.mdb
    ''' appended there. The MySQL values are placed into the connection string that each MySQL
    ''' method builds for itself, with MySqlAdressen as the database name.
    ''' </summary>
    Private AccessDatenpfad As String = String.Empty
    Private MySqlServer As String = String.Empty
    Private MySqlPort As String = String.Empty
    Private MySqlUser As String = String.Empty
    Private MySqlPW As String = String.Empty
    Private MySqlAdressen As String = String.Empty


    Private RefreshToken As String = String.Empty

    ''' <summary>
    ''' Collects ID and MitarbeiterNr of local appointments whose Google event came back cancelled.
    ''' RunWorkerCompleted writes it as GoogleSync_Output.xml in the Temp folder, but only if it has
    ''' rows.
    ''' </summary>
    Private dtOutput As New DataTable("Calendar_DeletedItems")

    ''' <summary>
    ''' Scope list handed to AuthorizeAsync. Only the calendar scope is ever added to it: once in
    ''' Form1_Load and again before each employee's sign-in.
    ''' </summary>
    Private scopes As IList(Of String) = New List(Of String)
    ''' <summary>
    ''' MitNr and Cal_ID name the employee and Google account being worked on. The employee loop or
    ''' the command line sets them. AddEvents, DeleteEvents, GetGredentials and WatcherOnCreated
    ''' read them from here rather than from parameters.
    ''' </summary>
    Private MitNr As Integer
    Private Cal_ID As String = String.Empty
    ''' <summary>
    ''' Status text written by the worker thread and copied to lblProgressBar by Timer1 on the UI
    ''' thread, so the worker never touches a control itself.
    ''' </summary>
    Private Msg As String = String.Empty


    ''' <summary>
    ''' Number of months ahead that the GetEvents methods list. It only ever shrinks, by one per
    ''' retry when a listing fills the 2500-item page, and it never drops below one.
    ''' </summary>
    Private MonthsToSync As Integer = 12
    ''' <summary>
    ''' This is set when Google rejects the login or an API error ends the event listing. The
    ''' employee loops set it back to False before each employee's steps, so only that employee
    ''' loses the add and delete steps.
    ''' </summary>
    Private skipGoogleAccount As Boolean = False

    Private Property folder As Object
#End Region

#Region "Refresh-Token speichern"
    ''' <summary>
    ''' Writes a refresh token into Mitarb.GoogleCalReToken for one employee. The row is read with
    ''' its key so the OleDbCommandBuilder can derive an UPDATE, and Update then sends the edited
    ''' row. With no matching row nothing is written and the result is still True. False comes only
    ''' when opening, reading or the row edit throws. Msg reports progress for Timer1.
    ''' </summary>
    Private Function SetRefreshToken_Access(ByVal MitNr As Integer, ByVal _RefreshToken As String) As Boolean
        Dim MyAccessCon As OleDb.OleDbConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            MyAccessCon = New OleDb.OleDbConnection(ConString)
            MyAccessCon.Open()

            Dim MyCommand As OleDb.OleDbCommand
            Dim MyAdapter As OleDb.OleDbDataAdapter
            MyCommand = New OleDb.OleDbCommand
            MyAdapter = New OleDb.OleDbDataAdapter
            MyCommand.Connection = MyAccessCon
            MyCommand.CommandText = "Select Nr, GoogleCalReToken " & _
                                    "From Mitarb " & _
                                    "where Nr = @MitNr"
            ' OLE DB binds parameters by position, not by name, so the order of the Add calls must
            ' follow the order of the placeholders in the SQL text. Every Access query in this
            ' class relies on this rule.
            MyCommand.Parameters.Add("@MitNr", OleDbType.Integer).Value = MitNr

            MyAdapter.SelectCommand = MyCommand


            ' AddWithKey loads the Nr primary key into the table schema. The command builder needs
            ' a key to generate the UPDATE statement.
            MyAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey

            MyAdapter.Fill(DataSet1)

            If DataSet1.Tables(0).Rows.Count > 0 Then
                Msg = "Speichere Token für Mitarbeiter: " & MitNr
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    row.BeginEdit()
                    row("GoogleCalReToken") = _RefreshToken
                    row.EndEdit()

                    ' Creating the builder attaches it to the adapter, which then generates the
                    ' UPDATE when Update runs. The variable itself is not used again.
                    Dim MyAccesscb As New OleDbCommandBuilder(MyAdapter)


                    Try
                        ' Update errors are shown and logged here and never reach the outer
                        ' handler, so they do not change the return value.
                        MyAdapter.Update(DataSet1.Tables(0))
                        Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"

                    Catch ex As Exception
                        MsgBox(ex.Message & vbCrLf & ex.StackTrace)
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                Next

            End If
            MyAccessCon.Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' MySQL twin of SetRefreshToken_Access. It first selects the employee row only to learn that
    ''' it exists, then writes the token with a direct parameterized UPDATE on the same connection.
    ''' The result is True after a successful UPDATE and False when anything throws. With no
    ''' matching row no Return statement runs, so VB returns the Boolean default, False.
    ''' </summary>
    Private Function SetRefreshToken_MySQL(ByVal MitNr As Integer, ByVal _RefreshToken As String) As Boolean
        Dim MySQLCon As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ' Every MySQL method builds this same string from the ini values. The 120-second
            ' Connect Timeout and Default Command Timeout apply to the connection and to each
            ' command run on it.
            ConString = "server=" & MySqlServer & ";" & _
                        "uid=" & MySqlUser & ";" & _
                        "pwd=" & MySqlPW & ";" & _
                        "database=" & MySqlAdressen & ";" & _
                        "Persist Security Info=True;" & _
                        "Connect Timeout=120;" & _
                        "Default Command Timeout=120;" & _
                        "Use Compression = True;"
            MySQLCon = New MySql.Data.MySqlClient.MySqlConnection(ConString)
            MySQLCon.Open()
            Dim MySqlCommand As New MySql.Data.MySqlClient.MySqlCommand
            Dim MySqlAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter

            MySqlCommand.Connection = MySQLCon
            MySqlCommand.CommandText = "Select Nr,GoogleCalReToken From Mitarb where Nr = @MitNr"

            MySqlAdapter.SelectCommand = MySqlCommand
            ' Unlike OLE DB, the MySQL connector binds parameters by name, so the order of the Add
            ' calls does not matter for these queries.
            MySqlAdapter.SelectCommand.Parameters.Add("@MitNr", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = MitNr
            MySqlAdapter.Fill(DataSet1)

            If DataSet1.Tables(0).Rows.Count > 0 Then
                Msg = "Speichere Token für Mitarbeiter: " & MitNr

                Dim updateCmd As New MySql.Data.MySqlClient.MySqlCommand()

                updateCmd.Connection = MySQLCon
                updateCmd.CommandText = "UPDATE Mitarb SET GoogleCalReToken = @GoogleCalReToken WHERE Nr = @MitNr"
                updateCmd.Parameters.AddWithValue("@GoogleCalReToken", _RefreshToken)
                updateCmd.Parameters.AddWithValue("@MitNr", MitNr)

                Try
                    updateCmd.ExecuteNonQuery()
                    ' The connection is closed in both the success and the failure branch here,
                    ' because this method has no Finally block.
                    MySQLCon.Close()
                    Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"
                    Return True
                Catch ex As Exception
                    MySQLCon.Close()
                    MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    Return False
                End Try
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function
#End Region

#Region "Refresh-Token einlesen und Kalender synchronisieren"
    ''' <summary>
    ''' Hole die Refresh-Token aller Mitarbeiter, die mehr als ein Google-Kalender konto haben und starte die Synchronsisation
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetRefreshToken_Access()
        ' The query takes every employee with a non-empty GoogleCalReToken, so clearing the token
        ' takes an employee out of the sync. For each row the shared fields are set, a fresh
        ' credential is obtained by blocking on GetGredentials, and the four steps run in order.
        ' Each step opens its own connection. The connection opened here only serves this employee
        ' query.
        Dim MyAccessCon As OleDb.OleDbConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            MyAccessCon = New OleDb.OleDbConnection(ConString)
            MyAccessCon.Open()

            Dim MyCommand As OleDb.OleDbCommand
            Dim MyAdapter As OleDb.OleDbDataAdapter
            MyCommand = New OleDb.OleDbCommand
            MyAdapter = New OleDb.OleDbDataAdapter
            MyCommand.Connection = MyAccessCon
            MyCommand.CommandText = "Select * " & _
                                    "From Mitarb " & _
                                    "where not GoogleCalReToken is Null and GoogleCalReToken <> ''"
            MyAdapter.SelectCommand = MyCommand
            MyAdapter.Fill(DataSet1)
            If DataSet1.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    RefreshToken = row("GoogleCalReToken").ToString
                    Cal_ID = row("GoogleCalEmail").ToString
                    ' Nr is converted implicitly to Integer for the shared MitNr field. The steps
                    ' receive the same number as a Long parameter.
                    MitNr = row("Nr")

                    scopes.Add(CalendarService.Scope.Calendar)
                    OAUth2Credential = Nothing
                    ' Wait blocks the worker thread until the sign-in ends. If AuthorizeAsync
                    ' throws, Wait throws an AggregateException. The outer Catch handles it, so
                    ' the remaining employees of this run are not processed.
                    GetGredentials.Wait()


                    '######################################################################
                    '####Hole Termin Gruppen für den Mitarbeiter
                    '####Termine prüfen und hinzufügen/ ändern
                    '#####################################################################
                    If Not OAUth2Credential Is Nothing Then
                        ' SyncTime is a single timestamp for the whole employee run. Every step
                        ' stamps it into GoogleSyncTime, and DeleteLonleyPN uses it as the cutoff.
                        ' StartTime, one day back, only gates the push-back branch in GetEvents.
                        ' There, now minus one day is always later than fifty years ago, so that
                        ' branch is never blocked from these loops.
                        Dim SyncTime As Date = Now
                        Dim StartTime As Date = Now.AddDays(-1)

                        Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " wird synchronisiert"
                        ' The order of these steps matters. GetEvents_Access must run first,
                        ' because it stamps SyncTime on every local row still linked to a listed
                        ' Google event. DeleteLonleyPN_Calendar_Access must run last, because it
                        ' unlinks every linked future row that lacks that stamp. If it ran first,
                        ' it would unlink every linked row. The three later steps are left out
                        ' once skipGoogleAccount is set for this employee.
                        skipGoogleAccount = False
                        GetEvents_Access(MitNr, Cal_ID, SyncTime, StartTime)
                        If skipGoogleAccount = False Then AddEventFromPN_Calendar_Access(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteEventFromPN_Calendar_Access(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteLonleyPN_Calendar_Access(MitNr, Cal_ID, SyncTime)
                    End If

                Next
            End If

            ' The connection is closed only after every employee is done. The step methods open
            ' and close their own connections meanwhile.
            MyAccessCon.Close()
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of GetRefreshToken_Access, with the same employee query, the same per-employee
    ''' order of the four steps and the same skip rule.
    ''' </summary>
    Private Sub GetRefreshToken_MySQL()
        Dim MySQLCon As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "server=" & MySqlServer & ";" & _
                        "uid=" & MySqlUser & ";" & _
                        "pwd=" & MySqlPW & ";" & _
                        "database=" & MySqlAdressen & ";" & _
                        "Persist Security Info=True;" & _
                        "Connect Timeout=120;" & _
                        "Default Command Timeout=120;" & _
                        "Use Compression = True;"
            MySQLCon = New MySql.Data.MySqlClient.MySqlConnection(ConString)
            MySQLCon.Open()
            Dim MySQLCommand As MySql.Data.MySqlClient.MySqlCommand
            Dim MySQLAdapter As MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand = New MySql.Data.MySqlClient.MySqlCommand
            MySQLAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand.Connection = MySQLCon
            MySQLCommand.CommandText = "Select * " & _
                                    "From Mitarb " & _
                                    "where not GoogleCalReToken is Null and GoogleCalReToken <> ''"
            MySQLAdapter.SelectCommand = MySQLCommand
            MySQLAdapter.Fill(DataSet1)
            If DataSet1.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    RefreshToken = row("GoogleCalReToken").ToString
                    Cal_ID = row("GoogleCalEmail").ToString
                    MitNr = row("Nr")

                    scopes.Add(CalendarService.Scope.Calendar)
                    OAUth2Credential = Nothing
                    GetGredentials.Wait()


                    '######################################################################
                    '####Hole Termin Gruppen für den Mitarbeiter
                    '####Termine prüfen und hinzufügen/ ändern
                    '#####################################################################
                    If Not OAUth2Credential Is Nothing Then
                        Dim SyncTime As Date = Now
                        Dim StartTime As Date = Now.AddDays(-1)

                        Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " wird synchronisiert"
                        skipGoogleAccount = False
                        GetEvents_MySql(MitNr, Cal_ID, SyncTime, StartTime)
                        If skipGoogleAccount = False Then AddEventFromPN_Calendar_MySql(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteEventFromPN_Calendar_MySql(MitNr, Cal_ID, SyncTime)
                        If skipGoogleAccount = False Then DeleteLonleyPN_Calendar_MySQL(MitNr, Cal_ID, SyncTime)
                    End If

                Next
            End If

            MySQLCon.Close()
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        End Try
    End Sub


#End Region


    Private Sub CloseMe()
        ' Close must run on the UI thread that owns the form. When called from another thread,
        ' InvokeRequired is True and Invoke queues CloseMe onto the UI thread. That call re-enters
        ' this method, now takes the Else branch and closes the form.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf CloseMe))
        Else
            Me.Close()

        End If
    End Sub

#Region "RefreshToken herunterladen und speichern"
    ''' <summary>
    ''' Runs when FileSystemWatcher1 reports a new file, which in token mode follows the sign-in
    ''' started by the worker. It stores the token's refresh part for the employee from the command
    ''' line, deletes the token file, reports the outcome in a message box and ends the process.
    ''' check starts False, so any path that stores nothing reports failure.
    ''' </summary>
    Private Sub WatcherOnCreated() Handles FileSystemWatcher1.Created
        Dim check As Boolean
        If justSaveRefreshToken = True Then
            ' This reads the token file named after the account in Cal_ID, which FileDataStore
            ' writes into getHandwerkDirectory. Only its refresh_token is kept, stored with the
            ' employee in Mitarb.
            Dim tokenFile As New IO.FileInfo(getHandwerkDirectory() & "\Google.Apis.Auth.OAuth2.Responses.TokenResponse-" & Cal_ID)
            ' Without the token file nothing is stored and check stays False, so the failure
            ' message follows.
            If tokenFile.Exists Then
                Dim Dateireader As New IO.StreamReader(tokenFile.FullName)
                ' The file holds the token response as JSON. It is deserialized into Token, and
                ' only its refresh_token value is passed on.
                Dim Daten As Token = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Token)(Dateireader.ReadToEnd)
                ' Each branch assigns check, so the result from the configured database decides
                ' which message is shown.
                If AccessDB = True Then check = SetRefreshToken_Access(MitNr, Daten.refresh_token)
                If MySqlDB = True Then check = SetRefreshToken_MySQL(MitNr, Daten.refresh_token)

                ' The reader is closed before Delete, because the open file could not be deleted
                ' while the reader still holds it.
                Dateireader.Close()
                tokenFile.Delete()
            End If
        End If

        If check = True Then
            MsgBox("Ihr Google-Token wurde erfolgreich auf ihrem PC heruntergeladen und abgespeichert", MsgBoxStyle.Information, "PN Google Sync")
        Else
            MsgBox("Ihr Google-Token konnte nicht erfolgreich auf ihrem PC heruntergeladen und abgespeichert werden", MsgBoxStyle.Information, "PN Google Sync")
        End If
        ' Environment.Exit ends the process with code 0 in both outcomes, so the form's normal
        ' close path and RunWorkerCompleted's close do not run.
        Environment.Exit(0)

    End Sub
#End Region

#Region "Google-Kalendereinträge auslesen, neue Termine hinzufügen, alte Termine aus der Datenbank übernehmen bzw. löschen"
    ''' <summary>
    ''' Hole Authentifizieungs-Token von Google
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Async Function GetGredentials() As Task
        ' Reads client_id.json from the program folder and authorizes the account named by Cal_ID
        ' for the scopes in scopes. It then builds service around the resulting credential.
        ' FileDataStore keys its stored token by Cal_ID, so each account has its own token file.
        ' When no usable token is stored, AuthorizeAsync runs the interactive browser sign-in.
        ' Callers block on this task with Wait from the worker thread.
        Using stream = New FileStream(AppDomain.CurrentDomain.BaseDirectory & "client_id.json", FileMode.Open, FileAccess.Read)
            OAUth2Credential = Await GoogleWebAuthorizationBroker.AuthorizeAsync(GoogleClientSecrets.Load(stream).Secrets, scopes, Cal_ID, CancellationToken.None, New FileDataStore(getHandwerkDirectory))
        End Using
        ' The sync steps call Google through service, which works with this account's credential.
        service = New CalendarService(New BaseClientService.Initializer() With {.HttpClientInitializer = OAUth2Credential, .ApplicationName = "Google-Calendar PN"})

    End Function
#End Region

    ''' <summary>
    ''' Reads the database settings from hw2000.ini one level above the program folder and picks
    ''' MySQL or Access. It makes sure the chosen data provider is installed and reads optional
    ''' command-line arguments for token mode. It then starts Timer1 and the background worker. Any
    ''' case that cannot go on closes the form: no ini, no database configured, or a missing
    ''' provider, for which the installer is started first.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            '----------------------------------------------------------------------
            '----- Hole die Pfade zur Datenbankdatei
            '----------------------------------------------------------------------
            If IO.File.Exists(getHandwerkDirectory() & "\hw2000.ini") = True Then
                Dim ConfigDatei As New ConfigFile(getHandwerkDirectory() & "\hw2000.ini")
                AccessDatenpfad = ConfigDatei.ReadValue("System", "Datenpfad", "", 1024)

                Dim MysqlAktivVal = ConfigDatei.ReadValue("SQLServer", "Aktiviert", "", 1024)
                MySqlServer = ConfigDatei.ReadValue("SQLServer", "Server", "", 1024)
                MySqlPort = ConfigDatei.ReadValue("SQLServer", "Port", "", 1024)
                MySqlUser = ConfigDatei.ReadValue("SQLServer", "User", "", 1024)
                MySqlPW = ConfigDatei.ReadValue("SQLServer", "PASSWORD", "", 1024)
                MySqlAdressen = ConfigDatei.ReadValue("SQLServerKataloge", "adressen", "", 1024)

                ConfigDatei = Nothing
                ' MySQL is chosen only when Aktiviert reads exactly -1 and the adressen catalog
                ' name is not empty; otherwise Access is tried. So when both are configured, MySQL
                ' wins and AccessDB stays False.
                If (MysqlAktivVal = "-1" And Not MySqlAdressen = "") Then
                    MySqlDB = True
                    ' IsInstalled matches part of a display name in the uninstall registry. A
                    ' missing provider starts the bundled installer from the program folder and
                    ' ends this run, so the user has to start the program again after installing.
                    If IsInstalled("MySQL Connector Net") = False Then
                        MessageBox.Show("Es wird zuerst der Daten-Provider für MySQL installiert. Nach der Installation führen Sie die Aktion erneut durch.")
                        Dim MyDir As New DirectoryInfo(Application.StartupPath)
                        Process.Start(MyDir.FullName & "\mysql-connector-net-6.8.3.msi")
                        Me.Close()
                        Exit Sub
                    End If
                Else
                    If Not AccessDatenpfad = "" Then
                        AccessDB = True
                        'Eventuell Daten-File anhängen. (Abhängig wie der Datenpfad in der Ini-datei angegeben wurde)
                        AccessDatenpfad &= "Adressen.mdb"
                        'Prüfe ob Access 2007 Datenbankengin installiert ist
                        If IsInstalled("Access Database Engine") = False Then
                            MessageBox.Show("Es wird zuerst der Daten-Provider für Access installiert. Nach der Installation führen Sie die Aktion erneut durch.")
                            Dim MyDir As New DirectoryInfo(Application.StartupPath)
                            Process.Start(MyDir.FullName & "\AccessDatabaseEngine.exe")
                            Me.Close()
                            Exit Sub
                        End If
                    Else
                        ' With neither database configured, the form closes without syncing
                        ' anything.
                        Me.Close()
                        Exit Sub
                    End If

                End If

                Try
                    ' This must run before the worker starts, because the sync adds rows to
                    ' dtOutput during the run.
                    CreateOutputTable()

                    ' Marquee style shows activity without a percentage, since the number of
                    ' employees and events is not known in advance.
                    ProgressBar1.Visible = True
                    ProgressBar1.Style = ProgressBarStyle.Marquee
                    ProgressBar1.MarqueeAnimationSpeed = 30

                    ' The scope is added here so the token-mode sign-in has it. The employee loops
                    ' add the same scope again before each of their sign-ins.
                    scopes.Add(CalendarService.Scope.Calendar)
                    OAUth2Credential = Nothing
                    lblProgressBar.Text = ""
                    ' Argument 0 is the program path, so RunnerParam counts positions: position 1
                    ' is the employee number and position 2 the Google account, and either one
                    ' switches to token mode. For example, the arguments 17 and an account name
                    ' give MitNr 17 and Cal_ID set to that account. Non-numeric text at position 1
                    ' throws in the conversion to Integer. The Catch below logs it, and the worker
                    ' is never started.
                    If Environment.GetCommandLineArgs.Length > 0 Then
                        Dim RunnerParam As Integer
                        For Each myargs In Environment.GetCommandLineArgs
                            Select Case RunnerParam
                                Case 1
                                    'Zweiter Übergabeparameter ist die Vorstand-Mitarbeiternummer
                                    justSaveRefreshToken = True
                                    MitNr = myargs
                                Case 2
                                    Cal_ID = myargs
                                    justSaveRefreshToken = True
                            End Select

                            RunnerParam += 1
                        Next
                    End If
                    ' In token mode the watcher waits for the token file that FileDataStore writes.
                    If justSaveRefreshToken Then FileSystemWatcher1.Path = getHandwerkDirectory()

                    ' A 10 ms interval keeps lblProgressBar close behind Msg while the worker
                    ' runs.
                    Timer1.Enabled = True
                    Timer1.Interval = 10
                    Timer1.Start()

                    ' The worker runs the employee loop or the token sign-in off the UI thread, so
                    ' the form keeps painting. Its completion handler closes the form in sync
                    ' mode.
                    BackgroundWorker1.RunWorkerAsync()
                Catch ex As Exception
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                End Try
            Else
                ' Without hw2000.ini the form closes straight away.
                Me.Close()
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

#Region "Google Termin anlegen/ Löschen"
    ''' <summary>
    ''' Creates one Google event in the calendar named by the Cal_ID field and returns the new event
    ''' id. Start and end are sent as timed DateTime values, so pushed events are never all-day
    ''' events. Attendees come from the rows of Table that carry a non-empty GoogleCalEmail; with no
    ''' Table or no such row, the event has none. General errors return empty text. A token failure
    ''' sets skipGoogleAccount and returns Nothing, which the callers' comparison with empty text
    ''' treats the same way.
    ''' </summary>
    Private Function AddEvents(ByVal Summary As String, ByVal Location As String, ByVal Description As String, ByVal startTime As DateTime, ByVal endTime As DateTime, Optional ByVal Table As DataTable = Nothing) As String
        Dim calendarEvent As New Data.Event()
        calendarEvent.Summary = Summary
        calendarEvent.Location = Location
        calendarEvent.Description = Description
        Dim enddateTime = New EventDateTime()
        Dim startdateTime = New EventDateTime()
        startdateTime.DateTime = startTime
        enddateTime.DateTime = endTime

        calendarEvent.Start = startdateTime
        calendarEvent.End = enddateTime

        '------------------------------------------------------------------
        '------------ Hole Emailadresse von Teilnehmer --------------------
        '------------------------------------------------------------------
        If Not Table Is Nothing Then
            If Table.Rows.Count > 0 Then
                Dim Participants As New List(Of Data.EventAttendee)
                For Each row As DataRow In Table.Rows
                    If Not IsDBNull(row("GoogleCalEmail")) Then
                        If Not row("GoogleCalEmail").ToString = "" Then
                            Participants.Add(New Data.EventAttendee With {.Email = row("GoogleCalEmail").ToString})
                            ' The same list object is assigned on every hit, so after the loop
                            ' Attendees holds every collected address.
                            calendarEvent.Attendees = Participants
                        End If
                    End If
                Next
            End If
        End If


        Try
            ' A 100 ms pause before each insert means a run of inserts sends at most ten requests
            ' per second.
            Thread.Sleep(100)

            ' The insert goes to the account in the Cal_ID field, not to a parameter. The callers
            ' pass the same value as their own Cal_ID, so both agree.
            Dim newEvent As [Event] = New EventsResource(service).Insert(calendarEvent, Cal_ID).Execute()
            Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin hinzugefügt"
            Return newEvent.Id
        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Deletes one event by id from calendar GCalId and returns True on success. A
    ''' GoogleApiException, such as one raised for an id Google does not have, is only logged and
    ''' returns False. The caller then keeps the row linked, so the next run selects it again. Other
    ''' errors are shown as well as logged.
    ''' </summary>
    Private Function DeleteEvents(ByVal GCalId As String, ByVal EventID As String) As Boolean
        Dim request As New EventsResource.DeleteRequest(service, GCalId, EventID)
        Try
            Thread.Sleep(100)
            request.Execute()
            Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin gelöscht"
            Return True
        Catch ex As Google.GoogleApiException
            WriteErrorLog("Termin ist nicht im GoogleCalendar hinterlegt" & vbCrLf & ex.Message & "_" & ex.StackTrace & vbCrLf & "GCal_ID :" & GCalId & "    " & "EventID: " & EventID)
            Return False
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace & vbCrLf & "GCal_ID :" & GCalId & "    " & "EventID: " & EventID)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "GCal_ID :" & GCalId & "    " & "EventID: " & EventID)
            Return False
        End Try
    End Function
#End Region

#Region "Umsetzung Einträge von PN-Kalender ===> Google"
    ''' <summary>
    ''' Pushes local appointments that have no Google link yet. It reads the employee's rows with
    ''' KzAufgabe False dated after yesterday and skips rows that already carry a GoogleUID or lack
    ''' any of the four date and time fields. For each remaining row it fetches the attendees,
    ''' inserts the event through AddEvents and writes back the new id with master PN and SyncTime.
    ''' A row whose insert fails stays unlinked and is offered again next run.
    ''' </summary>
    Private Sub AddEventFromPN_Calendar_Access(ByVal MitArbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date)
        Dim ZeitstempelLetzterSync As Date = Now.AddDays(-1) 'Hole alle Termine seit dem letzten Sync und alle in der Zukunft
        Dim StartDate As Date = DateAdd("yyyy", -100, Now.AddDays(-1)) 'Mit dieser Einstellung werden alle Termine in der Zukunft synchronisiert (nicht die in der Vergangenheit)


        Dim MyAccessCon As OleDb.OleDbConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            MyAccessCon = New OleDb.OleDbConnection(ConString)
            MyAccessCon.Open()

            Dim MyCommand As OleDb.OleDbCommand
            Dim MyAdapter As OleDb.OleDbDataAdapter
            MyCommand = New OleDb.OleDbCommand
            MyAdapter = New OleDb.OleDbDataAdapter
            MyCommand.Connection = MyAccessCon
            MyCommand.CommandText = "Select * " & _
                                    "From Kalendertermine where vonDatum > @vonDatum and KzAufgabe = @KzAufgabe and MitarbeiterNr = @MitNr"

            MyAdapter.SelectCommand = MyCommand
            ' vonDatum holds a date at midnight, and yesterday's midnight lies before now minus
            ' one day, so the earliest date selected is today. Past rows and rows moved back 100
            ' years after a Google cancellation are therefore never pushed.
            MyAdapter.SelectCommand.Parameters.Add("@vonDatum", OleDb.OleDbType.DBDate).Value = ZeitstempelLetzterSync
            MyAdapter.SelectCommand.Parameters.AddWithValue("@KzAufgabe", False)
            MyAdapter.SelectCommand.Parameters.AddWithValue("@MitNr", MitArbNr)
            MyAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            MyAdapter.Fill(DataSet1)
            ' Closed after reading. The attendee Fill below opens and closes the connection on its
            ' own, and the UPDATE opens it explicitly.
            MyAccessCon.Close()
            If DataSet1.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    ' VB's And and Or evaluate both sides. ToString on DBNull yields empty text,
                    ' so the second test does not throw for a null GoogleUID.
                    If (Not IsDBNull(row("GoogleUID")) And Not row("GoogleUID").ToString = "") Then
                        'Eintrag wurde bereits in Google synchronisiert, nur selektieren und an das Subprogramm Übergeben
                    Else
                        '----------------------------------------------------------------------
                        ' Prüfen auf gültige Datumfelder
                        '----------------------------------------------------------------------
                        If (IsDBNull(row("vonDatum")) Or _
                            IsDBNull(row("vonZeit")) Or _
                            IsDBNull(row("bisDatum")) Or _
                            IsDBNull(row("bisZeit"))) Then
                            'Nicht alle benötigten Felder sind gesetzt. ==> End Function
                        Else
                            '1)   Termin ist neu hinzugekommen und noch nicht in lokaler Datei vorhanden
                            '1.1) Neuen Termin hinzufügen und 
                            Dim timevonDatum As Date = row("vonDatum")
                            Dim timevonZeit As Date = row("vonZeit")
                            ' The date comes from vonDatum and the clock time from vonZeit, which
                            ' stores the time on a placeholder date. For example, vonDatum on day
                            ' D and vonZeit 1899-12-30 09:30 give D at 09:30.
                            Dim vonDateTime As New DateTime(timevonDatum.Year, timevonDatum.Month, timevonDatum.Day, timevonZeit.Hour, timevonZeit.Minute, timevonZeit.Second)

                            Dim timebisDatum As Date = row("bisDatum")
                            Dim timebisZeit As Date = row("bisZeit")
                            Dim bisDateTime As New DateTime(timebisDatum.Year, timebisDatum.Month, timebisDatum.Day, timebisZeit.Hour, timebisZeit.Minute, timebisZeit.Second)

                            '--------------------------------------------------------------------------------
                            '--- Hole Mitabeiter-ID und Emailadresse der Teilnehmer des Termins
                            '--------------------------------------------------------------------------------
                            Dim MyAccessCommandTeilnehmer As New OleDb.OleDbCommand
                            Dim MyAdapterAccessConTeilnehmer As New OleDb.OleDbDataAdapter
                            Dim DataSetAccessConTeilnehmer As New DataSet
                            MyAccessCommandTeilnehmer.Connection = MyAccessCon
                            MyAccessCommandTeilnehmer.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail " & _
                                                                 "FROM KalenderTermineMitarbeiter " & _
                                                                 "INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr " & _
                                                                 "where KalID = @KalID"
                            ' The attendees are every employee linked to this appointment in
                            ' KalenderTermineMitarbeiter, joined to Mitarb for their Google
                            ' address. The appointment's own employee appears only if it is linked
                            ' there as well.
                            MyAccessCommandTeilnehmer.Parameters.Add("@KalID", OleDbType.Integer).Value = CLng(row("ID"))
                            MyAdapterAccessConTeilnehmer.SelectCommand = MyAccessCommandTeilnehmer
                            MyAdapterAccessConTeilnehmer.Fill(DataSetAccessConTeilnehmer)

                            ' The Google title is Suchbegriff, the description is Beschreibung,
                            ' and the location is always sent empty.
                            Dim newId = AddEvents(row("Suchbegriff").ToString, "", row("Beschreibung").ToString, vonDateTime, bisDateTime, DataSetAccessConTeilnehmer.Tables(0))

                            ' Only a returned id links the row. The UPDATE sets SyncTime, the id
                            ' and master PN by ID, with its parameters in placeholder order.
                            If Not newId = "" Then
                                Dim _ID As Integer = row("ID")
                                Dim MyUpdateAccessCCmd As New OleDbCommand
                                MyUpdateAccessCCmd.Connection = MyAccessCon
                                MyUpdateAccessCCmd.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = @ID"
                                MyUpdateAccessCCmd.Parameters.Add("@SyncTime", OleDbType.Date).Value = SyncTime
                                MyUpdateAccessCCmd.Parameters.AddWithValue("@p1", newId)
                                MyUpdateAccessCCmd.Parameters.AddWithValue("@p2", "PN")
                                MyUpdateAccessCCmd.Parameters.Add("@ID", OleDbType.Integer).Value = _ID
                                Try
                                    MyAccessCon.Open()
                                    MyUpdateAccessCCmd.ExecuteNonQuery()
                                    MyAccessCon.Close()

                                Catch ex As Exception
                                    MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                    If Not MyAccessCon Is Nothing Then MyAccessCon.Close()

                                End Try
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            ' Finally closes the connection whether the loop ended normally or through an error.
            ' Close on a connection that is already closed does nothing.
            If Not MyAccessCon Is Nothing Then MyAccessCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of AddEventFromPN_Calendar_Access. The filter for unlinked rows runs in SQL here
    ''' rather than in the loop. The new id is written by editing the DataRow and letting a command
    ''' builder generate the UPDATE, which depends on the key loaded by AddWithKey. The connection
    ''' stays open through the whole loop and is closed in Finally.
    ''' </summary>
    Private Sub AddEventFromPN_Calendar_MySql(ByVal MitArbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date)
        Dim ZeitstempelLetzterSync As Date = Now.AddDays(-1) 'Hole alle Termine seit dem letzten Sync und alle in der Zukunft
        Dim StartDate As Date = DateAdd("yyyy", -100, Now.AddDays(-1)) 'Mit dieser Einstellung werden alle Termine in der Zukunft synchronisiert (nicht die in der Vergangenheit)

        Dim MySQLCon As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "server=" & MySqlServer & ";" & _
                        "uid=" & MySqlUser & ";" & _
                        "pwd=" & MySqlPW & ";" & _
                        "database=" & MySqlAdressen & ";" & _
                        "Persist Security Info=True;" & _
                        "Connect Timeout=120;" & _
                        "Default Command Timeout=120;" & _
                        "Use Compression = True;"
            MySQLCon = New MySql.Data.MySqlClient.MySqlConnection(ConString)
            MySQLCon.Open()
            Dim MySQLCommand As MySql.Data.MySqlClient.MySqlCommand
            Dim MySQLAdapter As MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand = New MySql.Data.MySqlClient.MySqlCommand
            MySQLAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand.Connection = MySQLCon
            ' KzAufgabe is compared with the literal False, and rows with a GoogleUID are excluded
            ' by the query, so every row returned is a candidate.
            MySQLCommand.CommandText = "Select * From Kalendertermine where " &
                                       "KzAufgabe = False and MitarbeiterNr = @MitArbNr" & _
                                       " and (GoogleUID Is Null or GoogleUID = '')" & _
                                       " and vonDatum > @vonDatum"

            MySQLAdapter.SelectCommand = MySQLCommand
            MySQLAdapter.SelectCommand.Parameters.AddWithValue("@MitArbNr", MitArbNr)
            MySQLAdapter.SelectCommand.Parameters.AddWithValue("@vonDatum", ZeitstempelLetzterSync)

            MySQLAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            MySQLAdapter.Fill(DataSet1)
            If DataSet1.Tables(0).Rows.Count > 0 Then

                For Each row As DataRow In DataSet1.Tables(0).Rows
                    '----------------------------------------------------------------------
                    ' Prüfen auf gültige Datumfelder
                    '----------------------------------------------------------------------
                    If (IsDBNull(row("vonDatum")) Or
                        IsDBNull(row("vonZeit")) Or
                        IsDBNull(row("bisDatum")) Or
                        IsDBNull(row("bisZeit"))) Then
                        'Nicht alle benötigten Felder sind gesetzt. ==> End Function
                    Else

                        '1)   Termin ist neu hinzugekommen und noch nicht in lokaler Datei vorhanden
                        '1.1) Neuen Termin hinzufügen und 
                        Dim timevonDatum As Date = row("vonDatum")
                        Dim timevonZeit As Date = row("vonZeit")
                        ' The same date and time merge as in the Access twin: the day from
                        ' vonDatum and the clock time from vonZeit.
                        Dim vonDateTime As New DateTime(timevonDatum.Year, timevonDatum.Month, timevonDatum.Day, timevonZeit.Hour, timevonZeit.Minute, timevonZeit.Second)

                        Dim timebisDatum As Date = row("bisDatum")
                        Dim timebisZeit As Date = row("bisZeit")
                        Dim bisDateTime As New DateTime(timebisDatum.Year, timebisDatum.Month, timebisDatum.Day, timebisZeit.Hour, timebisZeit.Minute, timebisZeit.Second)

                        '--------------------------------------------------------------------------------
                        '--- Hole Mitabeiter-ID und Emailadresse der Teilnehmer des Termins
                        '--------------------------------------------------------------------------------
                        Dim MySQLCommandTeilnehmer As New MySql.Data.MySqlClient.MySqlCommand
                        Dim MySQLAdapterTeilnehmer As New MySql.Data.MySqlClient.MySqlDataAdapter
                        Dim DataSettTeilnehmer As New DataSet
                        MySQLCommandTeilnehmer.Connection = MySQLCon
                        MySQLCommandTeilnehmer.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail " & _
                                                             "FROM KalenderTermineMitarbeiter " & _
                                                             "INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr " & _
                                                             "where KalID = @KalID"
                        MySQLCommandTeilnehmer.Parameters.AddWithValue("@KalID", CLng(row("ID")))
                        MySQLAdapterTeilnehmer.SelectCommand = MySQLCommandTeilnehmer
                        MySQLAdapterTeilnehmer.Fill(DataSettTeilnehmer)


                        Dim newId = AddEvents(row("Suchbegriff").ToString, "", row("Beschreibung").ToString, vonDateTime, bisDateTime, DataSettTeilnehmer.Tables(0))

                        If Not newId = "" Then
                            row.BeginEdit()
                            row("GoogleUID") = newId
                            row("GoogleSyncMaster") = "PN"
                            row("GoogleSyncTime") = SyncTime
                            row.EndEdit()

                            'Neue Einstellung in der MySql-Datenbank übertragen
                            Try
                                Dim MySQLCommandBuilder As New MySql.Data.MySqlClient.MySqlCommandBuilder(MySQLAdapter)
                                ' Update sends every changed row of the table. Rows written on
                                ' earlier passes were already accepted, so only this row goes out.
                                MySQLAdapter.Update(DataSet1.Tables(0))

                            Catch ex As Exception
                                ' An update error is only shown, not logged. The row stays
                                ' modified in the table and is sent again by the next row's
                                ' Update.
                                MsgBox(ex.Message & vbCrLf & ex.StackTrace)
                            End Try
                        End If

                    End If

                Next row

            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not MySQLCon Is Nothing Then MySQLCon.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Removes from Google the events of linked appointments whose dates lie about 100 years back.
    ''' StartDate is now minus one day minus 100 years, and the window runs 10000 days from there,
    ''' so a still-linked row shifted back by 100 years falls inside it and current rows do not. For
    ''' example, a row dated next week and moved back 100 years lands just after StartDate. Each
    ''' successful delete unlinks the row and clears its master, while a failed delete leaves it
    ''' linked.
    ''' </summary>
    Private Sub DeleteEventFromPN_Calendar_Access(ByVal MitArbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date)
        Dim StartDate As Date = DateAdd("yyyy", -100, Now.AddDays(-1)) 'Mit dieser Einstellung werden alle Termine in der Zukunft synchronisiert (nicht die in der Vergangenheit)

        Dim MyAccessCon As OleDb.OleDbConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            MyAccessCon = New OleDb.OleDbConnection(ConString)
            MyAccessCon.Open()

            Dim MyCommand As OleDb.OleDbCommand
            Dim MyAdapter As OleDb.OleDbDataAdapter
            MyCommand = New OleDb.OleDbCommand
            MyAdapter = New OleDb.OleDbDataAdapter
            MyCommand.Connection = MyAccessCon
            MyCommand.CommandText = "Select * " & _
                                    "From Kalendertermine where " & _
                                    "KzAufgabe = False and " & _
                                    "MitarbeiterNr = @MitArbNr and " & _
                                    "Not GoogleUID Is Null and " & _
                                    "GoogleUID <> ''" & _
                                    " and vonDatum > @vonDatum1 and vonDatum < @vonDatum2"

            MyAdapter.SelectCommand = MyCommand
            MyAdapter.SelectCommand.Parameters.Add("@MitArbNr", OleDb.OleDbType.Integer).Value = MitArbNr
            MyAdapter.SelectCommand.Parameters.Add("@vonDatum1", OleDb.OleDbType.Date).Value = StartDate
            ' 10000 days is about 27.4 years, so the window ends roughly 73 years before today and
            ' cannot reach present-day rows.
            MyAdapter.SelectCommand.Parameters.Add("@vonDatum2", OleDb.OleDbType.Date).Value = StartDate.AddDays(10000)

            MyAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            MyAdapter.Fill(DataSet1)
            If DataSet1.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    ' GoogleUID arrives as Object and is converted to String for the id parameter
                    ' of DeleteEvents.
                    If DeleteEvents(Cal_ID, row("GoogleUID")) Then
                        row.BeginEdit()
                        row("GoogleUID") = DBNull.Value
                        row("GoogleSyncMaster") = DBNull.Value
                        ' SyncTime is stamped but GoogleUID is cleared, so neither this step nor
                        ' DeleteLonleyPN selects the row again.
                        row("GoogleSyncTime") = SyncTime
                        row.EndEdit()

                        ' A builder is created for each deleted row, but it attaches to the same
                        ' adapter. The UPDATE comes from the SELECT and the key loaded by
                        ' AddWithKey.
                        Dim MyAccesscb As New OleDb.OleDbCommandBuilder(MyAdapter)

                        Try
                            MyAdapter.Update(DataSet1.Tables(0))

                        Catch ex As Exception
                            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not MyAccessCon Is Nothing Then MyAccessCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of DeleteEventFromPN_Calendar_Access, with the same 100-year window and the same
    ''' unlinking of rows whose Google delete succeeded.
    ''' </summary>
    Private Sub DeleteEventFromPN_Calendar_MySql(ByVal MitArbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date)
        Dim StartDate As Date = DateAdd("yyyy", -100, Now.AddDays(-1)) 'Mit dieser Einstellung werden alle Termine in der Zukunft synchronisiert (nicht die in der Vergangenheit)

        Dim MySQLCon As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "server=" & MySqlServer & ";" & _
                        "uid=" & MySqlUser & ";" & _
                        "pwd=" & MySqlPW & ";" & _
                        "database=" & MySqlAdressen & ";" & _
                        "Persist Security Info=True;" & _
                        "Connect Timeout=120;" & _
                        "Default Command Timeout=120;" & _
                        "Use Compression = True;"
            MySQLCon = New MySql.Data.MySqlClient.MySqlConnection(ConString)
            MySQLCon.Open()
            Dim MySQLCommand As MySql.Data.MySqlClient.MySqlCommand
            Dim MySQLAdapter As MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand = New MySql.Data.MySqlClient.MySqlCommand
            MySQLAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand.Connection = MySQLCon
            MySQLCommand.CommandText = "Select * From Kalendertermine where " & _
                                       "KzAufgabe = False and " & _
                                       "MitarbeiterNr = @MitArbNr and " & _
                                       "Not GoogleUID Is Null and " & _
                                       "GoogleUID <> ''" & _
                                       " and vonDatum > @vonDatum1 and vonDatum < @vonDatum2"


            MySQLAdapter.SelectCommand = MySQLCommand
            MySQLAdapter.SelectCommand.Parameters.AddWithValue("@MitArbNr", MitArbNr)
            MySQLAdapter.SelectCommand.Parameters.Add("@vonDatum1", MySql.Data.MySqlClient.MySqlDbType.Date).Value = StartDate
            MySQLAdapter.SelectCommand.Parameters.Add("@vonDatum2", MySql.Data.MySqlClient.MySqlDbType.Date).Value = StartDate.AddDays(10000)

            MySQLAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            MySQLAdapter.Fill(DataSet1)
            If DataSet1.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    If DeleteEvents(Cal_ID, row("GoogleUID")) Then
                        row.BeginEdit()
                        row("GoogleUID") = DBNull.Value
                        row("GoogleSyncMaster") = DBNull.Value
                        row("GoogleSyncTime") = SyncTime
                        row.EndEdit()

                        'Neue Einstellung in der MySql-Datenbank übertragen
                        Try
                            Dim MySQLCommandBuilder As New MySql.Data.MySqlClient.MySqlCommandBuilder(MySQLAdapter)
                            MySQLAdapter.Update(DataSet1.Tables(0))

                        Catch ex As Exception
                            ' An update error is only shown here. The row stays modified and goes
                            ' out again with the next successful Update.
                            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not MySQLCon Is Nothing Then MySQLCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Unlinks linked appointments dated after yesterday that this run's GetEvents did not stamp,
    ''' that is, rows whose GoogleSyncTime is older than SyncTime. Such rows had no matching event
    ''' in the Google listing. The link and edit URL are cleared and the master is set to PN, so the
    ''' next run's add step creates a new Google event for them. The local rows themselves are kept.
    ''' </summary>
    Private Sub DeleteLonleyPN_Calendar_Access(ByVal MitArbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date)
        Dim StartDate As Date = Now.AddDays(-1)
        Dim MyAccessCon As OleDb.OleDbConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            MyAccessCon = New OleDb.OleDbConnection(ConString)
            MyAccessCon.Open()

            Dim MyCommand As OleDb.OleDbCommand
            Dim MyAdapter As OleDb.OleDbDataAdapter
            MyCommand = New OleDb.OleDbCommand
            MyAdapter = New OleDb.OleDbDataAdapter
            MyCommand.Connection = MyAccessCon
            MyCommand.CommandText = "Select * " & _
                                    "From Kalendertermine " & _
                                    "where KzAufgabe = False and MitarbeiterNr =  @MitArbNr " & _
                                    " and Not GoogleUID Is Null and GoogleUID <> ''" & _
                                    " and vonDatum > @vonDatum and GoogleSyncTime < @GoogleSyncTime"

            MyAdapter.SelectCommand = MyCommand
            MyAdapter.SelectCommand.Parameters.Add("@MitArbNr", OleDb.OleDbType.Integer).Value = MitArbNr
            MyAdapter.SelectCommand.Parameters.Add("@vonDatum", OleDb.OleDbType.Date).Value = StartDate
            ' Rows matched by GetEvents carry GoogleSyncTime equal to SyncTime and fail the strict
            ' less-than. A row last stamped in an earlier run passes.
            MyAdapter.SelectCommand.Parameters.Add("@GoogleSyncTime", OleDb.OleDbType.Date).Value = SyncTime

            MyAdapter.Fill(DataSet1)

            If DataSet1.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    row.BeginEdit()
                    row("GoogleUID") = DBNull.Value
                    row("GoogleEditurl") = DBNull.Value
                    ' Master PN with no GoogleUID is the same state as a local row that was never
                    ' pushed, which is what the add step looks for.
                    row("GoogleSyncMaster") = "PN"
                    row("GoogleSyncTime") = SyncTime
                    row.EndEdit()
                    Dim MyAccesscb As New OleDb.OleDbCommandBuilder(MyAdapter)
                    Try
                        MyAdapter.Update(DataSet1.Tables(0))
                    Catch ex As Exception
                        MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
                    End Try
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not MyAccessCon Is Nothing Then MyAccessCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' MySQL twin of DeleteLonleyPN_Calendar_Access. Here errors are only logged, never shown in a
    ''' message box.
    ''' </summary>
    Private Sub DeleteLonleyPN_Calendar_MySQL(ByVal MitArbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date)
        Dim StartDate As Date = Now.AddDays(-1)
        Dim MySQLCon As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            Dim DataSet1 As New DataSet
            Dim ConString As String
            ConString = "server=" & MySqlServer & ";" & _
                        "uid=" & MySqlUser & ";" & _
                        "pwd=" & MySqlPW & ";" & _
                        "database=" & MySqlAdressen & ";" & _
                        "Persist Security Info=True;" & _
                        "Connect Timeout=120;" & _
                        "Default Command Timeout=120;" & _
                        "Use Compression = True;"
            MySQLCon = New MySql.Data.MySqlClient.MySqlConnection(ConString)
            MySQLCon.Open()
            Dim MySQLCommand As MySql.Data.MySqlClient.MySqlCommand
            Dim MySQLAdapter As MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand = New MySql.Data.MySqlClient.MySqlCommand
            MySQLAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter
            MySQLCommand.Connection = MySQLCon
            MySQLCommand.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr = @MitArbNr" & _
                                       " and Not GoogleUID Is Null and GoogleUID <> ''" & _
                                       " and vonDatum > @vonDatum and GoogleSyncTime < @GoogleSyncTime"

            MySQLAdapter.SelectCommand = MySQLCommand
            MySQLAdapter.SelectCommand.Parameters.AddWithValue("@MitArbNr", MitArbNr)
            MySQLAdapter.SelectCommand.Parameters.Add("@vonDatum", MySql.Data.MySqlClient.MySqlDbType.Date).Value = StartDate
            MySQLAdapter.SelectCommand.Parameters.Add("@GoogleSyncTime", MySql.Data.MySqlClient.MySqlDbType.Date).Value = SyncTime

            MySQLAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            MySQLAdapter.Fill(DataSet1)
            If DataSet1.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In DataSet1.Tables(0).Rows
                    row.BeginEdit()
                    row("GoogleUID") = DBNull.Value
                    row("GoogleEditurl") = DBNull.Value
                    row("GoogleSyncMaster") = "PN"
                    row("GoogleSyncTime") = SyncTime
                    row.EndEdit()

                    Try
                        Dim MySQLCommandBuilder = New MySql.Data.MySqlClient.MySqlCommandBuilder(MySQLAdapter)
                        MySQLAdapter.Update(DataSet1.Tables(0))
                    Catch ex As Exception
                        ' An update error is only logged. The row stays modified and is sent again
                        ' with the next Update call.
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                Next
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not MySQLCon Is Nothing Then MySQLCon.Close()
        End Try
    End Sub


#End Region

#Region "Google-Kalendereinträge abrufen und mit PN-Kalenndernträgen abgleichen/ bzw. einkopieren"
    ''' <summary>
    ''' Lists the account's events from three days ago to MonthsToSync months ahead, cancelled ones
    ''' included, and merges each one into Kalendertermine by matching GoogleUID. An unknown live
    ''' event becomes a new local row. A known cancelled event unlinks and back-dates its row.
    ''' Otherwise, Google's Updated and the row's LastUpdated decide which side wins. Every matched
    ''' row is stamped with SyncTime, which DeleteLonleyPN relies on.
    ''' </summary>
    Private Sub GetEvents_Access(ByVal MitarbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date, ByVal StartTime As Date)
        Try
            Msg = Cal_ID & ": Warten auf die Rückmeldung von Google ..."

            Dim request As EventsResource.ListRequest = service.Events.List(Cal_ID)
            ' TimeMin is three days back, which is wider than the one-day cutoff used by the local
            ' steps.
            request.TimeMin = DateTime.Now.AddDays(-3)
            ' A MonthsToSync below 1 would fall back to one month. The field starts at 12 and is
            ' only decremented while above 1, so the Else branch does not run from this code.
            If MonthsToSync >= 1 Then
                request.TimeMax = DateTime.Now.AddMonths(MonthsToSync)
            Else
                request.TimeMax = DateTime.Now.AddMonths(1)
            End If

            ' ShowDeleted returns cancelled events too. Without it, an event deleted in Google
            ' would never reach the cancelled branch below.
            request.ShowDeleted = True
            ' 2500 is the largest page size the events list accepts. Only this first page is read,
            ' and no page token is followed.
            request.MaxResults = 2500
            Dim z As Integer = 0
            Dim ListEvents As Events = request.Execute()
            ' A full page of 2500 items means more events may lie in the window. So the span
            ' shrinks by one month and the whole list is fetched again. Because MonthsToSync is a
            ' field, the shorter span holds for every later employee in this run. For example, 12
            ' months returning 2500 items retries with 11. At one month the window shrinks no further,
            ' and the full page is taken as it is.
            If ListEvents.Items.Count >= 2500 And MonthsToSync > 1 Then
                'Zu viele Termine. Zeitspanne reduzieren
                MonthsToSync = MonthsToSync - 1
                request = Nothing
                GetEvents_Access(MitarbNr, Cal_ID, SyncTime, StartTime)
                Exit Sub
            End If
            For Each ev In ListEvents.Items
                '#################################################################
                '### Prüfe ob Termin bereits im lokalen Kalender vorhanden ist ###
                '#################################################################
                Dim cb As OleDbCommandBuilder
                ' A Using block disposes the value its variable held at entry, which is Nothing
                ' here. The connection created inside is only closed, and it is opened again later
                ' in this pass for the insert or the attendee query.
                Dim MyAccessConnection As OleDbConnection = Nothing
                Dim MyAccessCommand As New OleDbCommand
                Dim MyAccessAdapter As New OleDbDataAdapter
                Dim MyAccessDataSet As New DataSet

                Dim AccessConString As String
                AccessConString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
                ' The progress text shows the count before the increment, so it runs from 0 to
                ' Count minus 1.
                Msg = Cal_ID & ": Prüfe Termin in Google-Kalender " & z & " / " & ListEvents.Items.Count
                z = z + 1


                Using MyAccessConnection
                    MyAccessConnection = New OleDbConnection(AccessConString)
                    MyAccessConnection.Open()
                    MyAccessCommand.Connection = MyAccessConnection
                    MyAccessCommand.CommandText = "Select * From Kalendertermine where GoogleUID = @GoogleUID"
                    MyAccessAdapter.SelectCommand = MyAccessCommand
                    MyAccessAdapter.SelectCommand.Parameters.Add("@GoogleUID", OleDbType.VarChar, 250).Value = ev.Id.ToString

                    ' AddWithKey loads the ID key so the builder below can generate the UPDATE
                    ' used at the end of this pass.
                    MyAccessAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    MyAccessAdapter.Fill(MyAccessDataSet)
                    If Not MyAccessConnection Is Nothing Then MyAccessConnection.Close()
                End Using


                cb = New OleDbCommandBuilder(MyAccessAdapter)
                ' With OverwriteChanges the generated UPDATE finds rows by key alone, so the write
                ' goes through even if other columns changed since the read.
                cb.ConflictOption = ConflictOption.OverwriteChanges
                ' RefreshSchema drops any cached commands so they are generated again from this
                ' adapter's current SELECT.
                cb.RefreshSchema()
                '#################################################################################
                '### Neue Einträge verarbeiten und in Kalendertermine-Tabelle übertragen #########
                '#################################################################################
                '############### EV.Status ist cancelled (gelöscht) wird der Eintrag nicht verarbeitet ##############
                '############### Bei Fehlermeldungen wird normal weiter gemacht #########################################
                If MyAccessDataSet.Tables(0).Rows.Count = 0 Then
                    ' An unknown event that is cancelled has nothing local to remove, so it is
                    ' ignored.
                    If Not ev.Status.ToString = "cancelled" Then
                        Dim MyAccessInsertCommand As New OleDbCommand
                        Try
                            MyAccessInsertCommand.Connection = MyAccessConnection
                            MyAccessInsertCommand.CommandText = "INSERT INTO Kalendertermine (" & _
                                                                "[LastUpdated], " & _
                                                                "MitarbeiterNr, " & _
                                                                "vonDatum, " & _
                                                                "vonZeit, " & _
                                                                "bisDatum, " & _
                                                                "bisZeit, " & _
                                                                "Suchbegriff, " & _
                                                                "Beschreibung, " & _
                                                                "GoogleUID, " & _
                                                                "[GoogleSyncTime], " & _
                                                                "GoogleSyncMaster, " & _
                                                                "GoogleEditURL" & _
                                                                ") " & _
                                                                "VALUES (" & _
                                                                "@LastUpdated, " & _
                                                                "@MitarbeiterNr, " & _
                                                                "@vonDatum, " & _
                                                                "@vonZeit, " & _
                                                                "@bisDatum, " & _
                                                                "@bisZeit, " & _
                                                                "@Suchbegriff, " & _
                                                                "@Beschreibung, " & _
                                                                "@GoogleUID, " & _
                                                                "@GoogleSyncTime, " & _
                                                                "@GoogleSyncMaster, " & _
                                                                "@GoogleEditURL" & _
                                                                ")"
                            ' LastUpdated keeps Google's Updated value to the second. Later runs
                            ' compare the two to decide which side wins.
                            MyAccessInsertCommand.Parameters.AddWithValue("@LastUpdated", New Date(ev.Updated.Value.Year, ev.Updated.Value.Month, ev.Updated.Value.Day, ev.Updated.Value.Hour, ev.Updated.Value.Minute, ev.Updated.Value.Second))
                            MyAccessInsertCommand.Parameters.AddWithValue("@MitarbeiterNr", MitarbNr)

                            ' Timed events carry Start.DateTime. All-day events carry only
                            ' Start.Date, so they get a fixed 06:00 start.
                            If Not ev.Start.DateTime Is Nothing Then
                                MyAccessInsertCommand.Parameters.AddWithValue("@vonDatum", New Date(ev.Start.DateTime.Value.Year, ev.Start.DateTime.Value.Month, ev.Start.DateTime.Value.Day))
                                ' Times are stored on 1899-12-30, the zero day of OLE Automation
                                ' dates, so the column holds only a clock time.
                                Dim MyDateStartZeitstempel As DateTime = New DateTime(1899, 12, 30, ev.Start.DateTime.Value.Hour, ev.Start.DateTime.Value.Minute, ev.Start.DateTime.Value.Second)
                                ' AddWithValue first receives the enum OleDbType.DBTime as its
                                ' value. The assignment to Value then replaces it with the
                                ' timestamp.
                                MyAccessInsertCommand.Parameters.AddWithValue("@vonZeit", OleDbType.DBTime).Value = MyDateStartZeitstempel
                            Else
                                MyAccessInsertCommand.Parameters.AddWithValue("@vonDatum", ev.Start.Date)
                                Dim MyDate As New DateTime(1899, 12, 30, 6, 0, 0)
                                MyAccessInsertCommand.Parameters.AddWithValue("@vonZeit", OleDbType.DBTime).Value = MyDate
                            End If
                            If Not ev.End.DateTime Is Nothing Then
                                MyAccessInsertCommand.Parameters.AddWithValue("@bisDatum", New Date(ev.End.DateTime.Value.Year, ev.End.DateTime.Value.Month, ev.End.DateTime.Value.Day))
                                '####################################################################################################
                                '### Google übergibt immer ein Datum am Ende des Termin. Dieses Datum wird korrigiert     #########
                                '####################################################################################################
                                Dim MyDateEnde As DateTime = New DateTime(1899, 12, 30, ev.End.DateTime.Value.Hour, ev.End.DateTime.Value.Minute, ev.End.DateTime.Value.Second)
                                MyAccessInsertCommand.Parameters.AddWithValue("@bisZeit", MyDateEnde)
                            Else
                                ' Google's all-day end date is exclusive, so one day is
                                ' subtracted. An all-day event on day D arrives with End.Date D+1
                                ' and is stored as ending on D at 22:00.
                                Dim MyDate As Date = DateAdd(DateInterval.Day, -1, CDate(ev.End.Date))
                                MyAccessInsertCommand.Parameters.AddWithValue("@bisDatum", MyDate)
                                Dim MyDateEnde As DateTime = New DateTime(1899, 12, 30, 22, 0, 0)
                                MyAccessInsertCommand.Parameters.AddWithValue("@bisZeit", OleDbType.DBTime).Value = MyDateEnde

                            End If
                            If Not ev.Summary Is Nothing Then
                                ' Suchbegriff keeps at most 50 characters; Mid from position 1
                                ' takes the first 50.
                                If ev.Summary.Length > 50 Then
                                    MyAccessInsertCommand.Parameters.AddWithValue("@Suchbegriff", Mid(ev.Summary, 1, 50))
                                Else
                                    MyAccessInsertCommand.Parameters.AddWithValue("@Suchbegriff", ev.Summary)
                                End If
                            Else
                                MyAccessInsertCommand.Parameters.AddWithValue("@Suchbegriff", "")
                            End If

                            If Not ev.Description Is Nothing Then
                                MyAccessInsertCommand.Parameters.AddWithValue("@Beschreibung", ev.Description)
                            Else
                                MyAccessInsertCommand.Parameters.AddWithValue("@Beschreibung", "")
                            End If
                            MyAccessInsertCommand.Parameters.AddWithValue("@GoogleUID", ev.Id.ToString)
                            MyAccessInsertCommand.Parameters.AddWithValue("@GoogleSyncTime", New DateTime(SyncTime.Year, SyncTime.Month, SyncTime.Day, SyncTime.Hour, SyncTime.Minute, SyncTime.Second))
                            ' Master Google marks a row created from Google. The add step skips
                            ' such rows because their GoogleUID is set.
                            MyAccessInsertCommand.Parameters.AddWithValue("@GoogleSyncMaster", "Google")
                            MyAccessInsertCommand.Parameters.AddWithValue("@GoogleEditURL", ev.HtmlLink.ToString)


                        Catch ex As Exception
                            ' Errors while building the parameters are shown and logged, and
                            ' execution still goes on to the insert attempt below.
                            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "Google_UID : " & ev.Id.ToString & vbCrLf & "Suchbegriff: " & ev.Summary.ToString)
                        End Try

                        Try
                            ' The connection closed after the lookup is reopened for the insert.
                            ' Insert errors are only logged, so one bad event does not stop the
                            ' loop.
                            MyAccessConnection.Open()
                            MyAccessInsertCommand.ExecuteNonQuery()
                            If Not MyAccessConnection Is Nothing Then MyAccessConnection.Close()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "Google_UID : " & ev.Id.ToString & vbCrLf & "Suchbegriff: " & ev.Summary.ToString)
                        End Try

                    End If

                Else
                    '########################################################################################################################
                    '############################### Prüfen ob Google-Termin verändert wurde ################################################
                    '########################################################################################################################
                    For Each EvRow As DataRow In MyAccessDataSet.Tables(0).Rows
                        ' A cancelled Google event unlinks its local row instead of deleting it.
                        ' The Belegart and Melde fields are cleared, both dates move back 100
                        ' years, GoogleUID and the edit URL are removed, and the row's ID goes
                        ' into dtOutput. The 1950 test keeps a row that was already moved back
                        ' from moving again. A date one year ahead moves to 99 years ago, which
                        ' lies before 1950 and is left alone on later passes.
                        If ev.Status.ToString = "cancelled" Then
                            'Termin aus Google Kalender wurde gelöscht. Lokalen Termin als gelöscht aufzeichnen
                            EvRow.BeginEdit()
                            EvRow("Belegart") = DBNull.Value
                            EvRow("Meldedatum") = DBNull.Value
                            EvRow("Meldezeit") = DBNull.Value

                            If CDate(EvRow("vonDatum")) > CDate("01.01.1950") Then EvRow("vonDatum") = DateAdd("yyyy", -100, CDate(EvRow("vonDatum")))
                            If CDate(EvRow("bisDatum")) > CDate("01.01.1950") Then EvRow("bisDatum") = DateAdd("yyyy", -100, CDate(EvRow("bisDatum")))

                            EvRow("GoogleUID") = DBNull.Value
                            EvRow("GoogleSyncTime") = SyncTime
                            EvRow("GoogleSyncMaster") = "Google"
                            EvRow("GoogleEditUrl") = DBNull.Value
                            EvRow.EndEdit()

                            'Hinzugefügte Einträge in Output-Tabelle übertragen
                            AddRow_OutputTable(EvRow("ID"), EvRow("MitarbeiterNr"))
                        Else
                            ' A strictly newer Google time copies Google's fields into the row
                            ' with master Google. Equal times only stamp SyncTime with master
                            ' Sync. An older Google time means the local row is newer, so it is
                            ' pushed back to Google with master PN.
                            If CDate(ev.Updated) > CDate(EvRow("LastUpdated")) Then
                                'Termin wurde in Google-Kalender neu editiert
                                EvRow.BeginEdit()
                                EvRow("LastUpdated") = New Date(ev.Updated.Value.Year, ev.Updated.Value.Month, ev.Updated.Value.Day, ev.Updated.Value.Hour, ev.Updated.Value.Minute, ev.Updated.Value.Second)
                                If Not ev.Start.DateTime Is Nothing Then
                                    EvRow("vonDatum") = New Date(ev.Start.DateTime.Value.Year, ev.Start.DateTime.Value.Month, ev.Start.DateTime.Value.Day)
                                    EvRow("vonZeit") = New DateTime(1899, 12, 30, ev.Start.DateTime.Value.Hour, ev.Start.DateTime.Value.Minute, ev.Start.DateTime.Value.Second)
                                Else
                                    ' An all-day start is assigned from the date text of
                                    ' Start.Date, which the DataRow converts to the column's date
                                    ' type, with a fixed 06:00 start time.
                                    EvRow("vonDatum") = ev.Start.Date
                                    EvRow("vonZeit") = New DateTime(1899, 12, 30, 6, 0, 0)
                                End If
                                If Not ev.End.DateTime Is Nothing Then
                                    EvRow("bisDatum") = New Date(ev.End.DateTime.Value.Year, ev.End.DateTime.Value.Month, ev.End.DateTime.Value.Day)
                                    '####################################################################################################
                                    '### Google übergibt immer ein Datum am Ende des Termin. Dieses Datum wird korrigiert     #########
                                    '####################################################################################################
                                    EvRow("bisZeit") = New DateTime(1899, 12, 30, ev.End.DateTime.Value.Hour, ev.End.DateTime.Value.Minute, ev.End.DateTime.Value.Second)

                                Else
                                    '####################################################################################################
                                    '### Google übergibt immer ein Datum am Ende des Termin. Dieses Datum wird korrigiert     #########
                                    '####################################################################################################
                                    Dim MyDate As Date = DateAdd(DateInterval.Day, -1, CDate(ev.End.Date))
                                    EvRow("bisDatum") = MyDate
                                    EvRow("bisZeit") = New DateTime(1899, 12, 30, 22, 0, 0)
                                End If

                                If Not ev.Summary Is Nothing Then
                                    If ev.Summary.Length > 50 Then
                                        EvRow("Suchbegriff") = Mid(ev.Summary, 1, 50)
                                    Else
                                        EvRow("Suchbegriff") = ev.Summary
                                    End If
                                Else
                                    EvRow("Suchbegriff") = ""
                                End If

                                If Not ev.Description Is Nothing Then
                                    EvRow("Beschreibung") = ev.Description
                                Else
                                    EvRow("Beschreibung") = ""
                                End If

                                EvRow("GoogleSyncTime") = SyncTime
                                EvRow("GoogleSyncMaster") = "Google"
                                EvRow("GoogleUID") = ev.Id.ToString
                                EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                EvRow.EndEdit()

                            ElseIf CDate(ev.Updated) = CDate(EvRow("LastUpdated")) Then
                                'Termin wurde in Google-Kalender nicht geändert. 
                                EvRow.BeginEdit()
                                EvRow("GoogleSyncTime") = SyncTime
                                ' Master Sync records that both sides already agreed at SyncTime.
                                EvRow("GoogleSyncMaster") = "Sync"
                                If IsDBNull(EvRow("GoogleEditUrl")) Then
                                    EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                Else
                                    ' The edit URL is refreshed when it is empty or different, so
                                    ' both branches end with ev.HtmlLink stored.
                                    If Not CStr(EvRow("GoogleEditUrl")) = ev.HtmlLink.ToString Then
                                        EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                    End If
                                End If
                                EvRow.EndEdit()
                            Else
                                '1.2.1) Beim Kunden wurde der Termin geändert 
                                '1.2.2) In Google Kalender wurde der Termin geändert
                                Dim myDateVon As Date = CDate(EvRow("vonDatum"))
                                Dim myTimeVon As DateTime = CDate(EvRow("vonZeit"))
                                Dim beginDateTime As New DateTime(myDateVon.Year, myDateVon.Month, myDateVon.Day, myTimeVon.Hour, myTimeVon.Minute, myTimeVon.Second)

                                Dim myDateBis As Date = CDate(EvRow("bisDatum"))
                                Dim myTimeBis As DateTime = CDate(EvRow("bisZeit"))
                                Dim endDateTime As New DateTime(myDateBis.Year, myDateBis.Month, myDateBis.Day, myTimeBis.Hour, myTimeBis.Minute, myTimeBis.Second)


                                '1.2.1.1) Prüfe ob Start- und Zielzeiten verändert wurden.
                                '         Stelle in diesem Falle am Google-Kalender die Termindaten wieder her
                                EvRow.BeginEdit()

                                ' The row is stamped before the Google update, so DeleteLonleyPN
                                ' skips it even if the update below fails.
                                EvRow("GoogleSyncTime") = SyncTime
                                EvRow("GoogleSyncMaster") = "PN"
                                If IsDBNull(EvRow("GoogleEditUrl")) Then
                                    EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                Else
                                    If Not CStr(EvRow("GoogleEditUrl")) = ev.HtmlLink.ToString Then
                                        EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                    End If
                                End If
                                EvRow.EndEdit()

                                ' The sync loops pass StartTime as now minus one day, which is
                                ' always later than 50 years ago, so this branch runs on every
                                ' call from them.
                                If StartTime > DateAdd("YYYY", -50, Now) Then
                                    Dim Beleg As String = ""

                                    '---Hole Teilnehmer
                                    Dim MyAccessCommandTeilnehmer As New OleDbCommand
                                    Dim MyAccessAdapterAccessConTeilnehmer As New OleDbDataAdapter
                                    Dim MyDataSetAccessConTeilnehmer As New DataSet
                                    MyAccessCommandTeilnehmer.Connection = MyAccessConnection
                                    MyAccessCommandTeilnehmer.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, " & _
                                                                        "KalenderTermineMitarbeiter.MitarbeiterNr, " & _
                                                                        "Mitarb.GoogleCalEmail " & _
                                                                        "FROM KalenderTermineMitarbeiter " & _
                                                                        "INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr" & _
                                                                        " where KalID = @KalID"
                                    MyAccessCommandTeilnehmer.Parameters.Add("@KalID", OleDbType.Integer).Value = CLng(EvRow("ID"))
                                    MyAccessAdapterAccessConTeilnehmer.SelectCommand = MyAccessCommandTeilnehmer
                                    MyAccessAdapterAccessConTeilnehmer.Fill(MyDataSetAccessConTeilnehmer)

                                    ' The local row wins: Google's title and description are
                                    ' replaced by Suchbegriff and Beschreibung. Beleg stays empty,
                                    ' so the location is cleared.
                                    ev.Summary = EvRow("Suchbegriff").ToString
                                    ev.Description = EvRow("Beschreibung").ToString
                                    ev.Location = Beleg

                                    Dim newStartTime As New EventDateTime()
                                    newStartTime.DateTime = beginDateTime
                                    Dim newEndTime As New EventDateTime()
                                    newEndTime.DateTime = endDateTime
                                    ev.Start = newStartTime
                                    ev.End = newEndTime

                                    ' Fill always creates Tables(0), so this test passes. An
                                    ' appointment with no attendee email leaves ev.Attendees as
                                    ' Google sent it, because the assignment happens only inside
                                    ' the loop.
                                    If Not MyDataSetAccessConTeilnehmer.Tables(0) Is Nothing Then
                                        Dim Participants As New List(Of Data.EventAttendee)
                                        For Each Row As DataRow In MyDataSetAccessConTeilnehmer.Tables(0).Rows
                                            If Not IsDBNull(Row("GoogleCalEmail")) Then
                                                If Not Row("GoogleCalEmail").ToString = "" Then
                                                    Participants.Add(New Data.EventAttendee With {.Email = Row("GoogleCalEmail").ToString})
                                                    ev.Attendees = Participants

                                                End If
                                            End If
                                        Next
                                    End If

                                    Try
                                        'Inhalt im Google-Kalender updaten
                                        Thread.Sleep(500)
                                        ' Update replaces the whole event, keyed by its id, with
                                        ' ev as modified above. Failures are only logged, and the
                                        ' local stamp stays.
                                        service.Events.Update(ev, Cal_ID, ev.Id).Execute()

                                    Catch ex As Exception
                                        WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "Google_UID : " & ev.Id.ToString & vbCrLf & "Suchbegriff: " & ev.Summary.ToString)
                                    End Try
                                End If
                            End If
                        End If

                    Next
                    Try
                        ' One Update per Google event writes every row changed above through the
                        ' builder's UPDATE. A failure is logged with the event id and the loop
                        ' moves on.
                        MyAccessAdapter.Update(MyAccessDataSet.Tables(0))

                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "Google_UID : " & ev.Id.ToString & vbCrLf & "Suchbegriff: " & ev.Summary.ToString)
                    End Try
                End If
            Next

            ' This is reached only when the whole listing has been merged without an uncaught
            ' error.
            Msg = Cal_ID & ": Bitte warten ..."

        Catch ex As Google.GoogleApiException
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben oder ob der Email-Account korrekt ist.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Exception
            If ex.Message = "Google.Apis.Requests.RequestError  Not Found [404]  Errors [   Message[Not Found] Location[ - ] Reason[notFound] Domain[global]  ]  " Then
                Debug.Print("ex")

            End If
            ' Other errors end the merge for this account without setting skipGoogleAccount, so
            ' the add and delete steps still run for it.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a one-line address for an appointment's location: street, then postal code and town.
    ''' A document table and number, Belegart and BelegNr, take precedence. The address table and
    ''' number are used only when Belegart is empty or BelegNr is zero. Table names cannot be
    ''' parameters, so the name goes into the SQL text as given and must name a table with an Nr
    ''' column. The result is empty text when nothing matches.
    ''' </summary>
    Private Function Get_TerminOrt_Access(ByVal Belegart As String, ByVal BelegNr As Long, ByVal AdressArt As String, ByVal AdressNr As Long) As String
        Dim cmd As New OleDbCommand
        Dim daAccess As New OleDbDataAdapter
        Dim DsAccess As New DataSet
        Dim MyAccessConnection As OleDbConnection = Nothing

        Dim myAccessConnectionString As String
        myAccessConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

        Using MyAccessConnection
            MyAccessConnection = New OleDbConnection(myAccessConnectionString)

            MyAccessConnection.Open()

            cmd.Connection = MyAccessConnection
            ' Belegart.Length throws when Belegart is Nothing, so callers must pass empty text
            ' rather than Nothing.
            If Belegart.Length > 0 And Not BelegNr = 0 Then
                cmd.CommandText = "Select * From " & Belegart & " where Nr = @Nr"
                daAccess.SelectCommand = cmd
                daAccess.SelectCommand.Parameters.Add("@Nr", OleDbType.BigInt).Value = BelegNr
                daAccess.Fill(DsAccess)
                If DsAccess.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In DsAccess.Tables(0).Rows
                        'Prüfen ob evtl. ein Objekt hinterlegt ist
                        If Not IsDBNull(row("ObjStraße")) Then
                            If Not row("ObjStrasse").ToString = "" Then
                                Return row("objStraße") & ", " & row("objS-PLZ") & " " & row("objS-Ort")
                            Else
                                Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                            End If
                        Else
                            Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                        End If


                    Next
                End If
            Else
                If AdressArt.Length > 0 And Not AdressNr = 0 Then
                    cmd.CommandText = "Select * From " & AdressArt & " where Nr = @Nr"
                    daAccess.SelectCommand = cmd
                    daAccess.SelectCommand.Parameters.Add("@Nr", OleDbType.BigInt).Value = AdressNr
                    daAccess.Fill(DsAccess)
                    If DsAccess.Tables(0).Rows.Count > 0 Then
                        For Each row As DataRow In DsAccess.Tables(0).Rows
                            Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                        Next
                    End If
                End If
            End If
            If Not MyAccessConnection Is Nothing Then MyAccessConnection.Close()
            ' Empty text covers every case with no matching row, including both numbers being
            ' zero.
            Return ""
        End Using


    End Function
    ''' <summary>
    ''' MySQL twin of Get_TerminOrt_Access, with the same precedence of document over address table
    ''' and the same table name placed into the SQL text.
    ''' </summary>
    Private Function Get_TerminOrt_MySQL(ByVal Belegart As String, ByVal BelegNr As Long, ByVal AdressArt As String, ByVal AdressNr As Long) As String
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter
        Dim Ds As New DataSet

        Dim MySQLCon As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Dim ConString As String
        ConString = "server=" & MySqlServer & ";" & _
                    "uid=" & MySqlUser & ";" & _
                    "pwd=" & MySqlPW & ";" & _
                    "database=" & MySqlAdressen & ";" & _
                    "Persist Security Info=True;" & _
                    "Connect Timeout=120;" & _
                    "Default Command Timeout=120;" & _
                    "Use Compression = True;"

        Using MySQLCon
            MySQLCon = New MySql.Data.MySqlClient.MySqlConnection(ConString)
            MySQLCon.Open()


            cmd.Connection = MySQLCon
            If Belegart.Length > 0 And Not BelegNr = 0 Then
                cmd.CommandText = "Select * From " & Belegart & " where Nr = @Nr"
                da.SelectCommand = cmd
                da.SelectCommand.Parameters.Add("@Nr", MySql.Data.MySqlClient.MySqlDbType.Int64).Value = BelegNr
                da.Fill(Ds)
                If Ds.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In Ds.Tables(0).Rows
                        'Prüfen ob evtl. ein Objekt hinterlegt ist
                        If Not IsDBNull(row("ObjStraße")) Then
                            If Not row("ObjStrasse").ToString = "" Then
                                Return row("objStraße") & ", " & row("objS-PLZ") & " " & row("objS-Ort")
                            Else
                                Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                            End If
                        Else
                            Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                        End If


                    Next
                End If
            Else
                If AdressArt.Length > 0 And Not AdressNr = 0 Then
                    cmd.CommandText = "Select * From " & AdressArt & " where Nr = @Nr"
                    da.SelectCommand = cmd
                    da.SelectCommand.Parameters.Add("@Nr", MySql.Data.MySqlClient.MySqlDbType.Int64).Value = AdressNr
                    da.Fill(Ds)
                    If Ds.Tables(0).Rows.Count > 0 Then
                        For Each row As DataRow In Ds.Tables(0).Rows
                            Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                        Next
                    End If
                End If
            End If
            If Not MySQLCon Is Nothing Then MySQLCon.Close()
            Return ""
        End Using

    End Function
    ''' <summary>
    ''' MySQL twin of GetEvents_Access, with the same listing window, the same shrink-and-retry rule
    ''' and the same three-way merge by update time. The insert parameters are built outside any
    ''' inner Try, so an error there is caught by the outer general handler. That handler only logs
    ''' and ends the merge for this account.
    ''' </summary>
    Private Sub GetEvents_MySql(ByVal MitarbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date, ByVal StartTime As Date)
        Try
            Msg = Cal_ID & ": Warten auf die Rückmeldung von Google ..."

            Dim request As EventsResource.ListRequest = service.Events.List(Cal_ID)
            request.TimeMin = DateTime.Now.AddDays(-3)
            request.ShowDeleted = True
            If MonthsToSync >= 1 Then
                request.TimeMax = DateTime.Now.AddMonths(MonthsToSync)
            Else
                request.TimeMax = DateTime.Now.AddMonths(1)
            End If
            request.MaxResults = 2500
            Dim z As Integer = 0
            Dim ListEvents As Events = request.Execute()
            If ListEvents.Items.Count >= 2500 And MonthsToSync > 1 Then
                'Zu viele Termine. Zeitspanne reduzieren
                MonthsToSync = MonthsToSync - 1
                request = Nothing
                GetEvents_MySql(MitarbNr, Cal_ID, SyncTime, StartTime)
                Exit Sub
            End If
            For Each ev In ListEvents.Items
                '#################################################################
                '### Prüfe ob Termin bereits im lokalen Kalender vorhanden ist ###
                '#################################################################
                Dim cb As MySql.Data.MySqlClient.MySqlCommandBuilder
                Dim MySqlConnection As MySql.Data.MySqlClient.MySqlConnection = Nothing
                Dim MySqlCommand As New MySql.Data.MySqlClient.MySqlCommand
                Dim MySqlAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                Dim MySqlDataSet As New DataSet

                Dim MySqlConString As String
                MySqlConString = "server=" & MySqlServer & ";" & _
                            "uid=" & MySqlUser & ";" & _
                            "pwd=" & MySqlPW & ";" & _
                            "database=" & MySqlAdressen & ";" & _
                            "Persist Security Info=True;" & _
                            "Connect Timeout=120;" & _
                            "Default Command Timeout=120;" & _
                            "Use Compression = True;"

                Msg = Cal_ID & ": Prüfe Termin in Google-Kalender " & z & " / " & ListEvents.Items.Count
                z = z + 1


                Using MySqlConnection
                    MySqlConnection = New MySql.Data.MySqlClient.MySqlConnection(MySqlConString)
                    MySqlConnection.Open()
                    MySqlCommand.Connection = MySqlConnection
                    MySqlCommand.CommandText = "Select * From Kalendertermine where GoogleUID = @GoogleUID"
                    MySqlAdapter.SelectCommand = MySqlCommand
                    ' The id is bound by name as VarChar of up to 250 characters.
                    MySqlAdapter.SelectCommand.Parameters.Add("@GoogleUID", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250).Value = ev.Id

                    MySqlAdapter.Fill(MySqlDataSet)
                    MySqlConnection.Close()
                End Using

                cb = New MySql.Data.MySqlClient.MySqlCommandBuilder(MySqlAdapter)
                cb.ConflictOption = ConflictOption.OverwriteChanges
                cb.RefreshSchema()
                '#################################################################################
                '### Neue Einträge verarbeiten und in Kalendertermine-Tabelle übertragen #########
                '#################################################################################
                '############### EV.Status ist cancelled (gelöscht) wird der Eintrag nicht verarbeitet ##############
                '############### Bei Fehlermeldungen wird normal weiter gemacht #########################################
                If MySqlDataSet.Tables(0).Rows.Count = 0 Then
                    If Not ev.Status = "cancelled" Then
                        Dim MySqlInsertCommand As New MySql.Data.MySqlClient.MySqlCommand
                        ' The insert uses the connection closed after the lookup, which is opened
                        ' again just for the insert below.
                        MySqlInsertCommand.Connection = MySqlConnection
                        MySqlInsertCommand.CommandText = "INSERT INTO Kalendertermine (" & _
                                                            "LastUpdated, " & _
                                                            "MitarbeiterNr, " & _
                                                            "vonDatum, " & _
                                                            "vonZeit, " & _
                                                            "bisDatum, " & _
                                                            "bisZeit, " & _
                                                            "Suchbegriff, " & _
                                                            "Beschreibung, " & _
                                                            "GoogleUID, " & _
                                                            "GoogleSyncTime, " & _
                                                            "GoogleSyncMaster, " & _
                                                            "GoogleEditURL" & _
                                                            ") " & _
                                                            "VALUES (" & _
                                                            "@LastUpdated, " & _
                                                            "@MitarbeiterNr, " & _
                                                            "@vonDatum, " & _
                                                            "@vonZeit, " & _
                                                            "@bisDatum, " & _
                                                            "@bisZeit, " & _
                                                            "@Suchbegriff, " & _
                                                            "@Beschreibung, " & _
                                                            "@GoogleUID, " & _
                                                            "@GoogleSyncTime, " & _
                                                            "@GoogleSyncMaster, " & _
                                                            "@GoogleEditURL" & _
                                                            ")"
                        MySqlInsertCommand.Parameters.AddWithValue("@LastUpdated", New Date(ev.Updated.Value.Year, ev.Updated.Value.Month, ev.Updated.Value.Day, ev.Updated.Value.Hour, ev.Updated.Value.Minute, ev.Updated.Value.Second))
                        MySqlInsertCommand.Parameters.AddWithValue("@MitarbeiterNr", MitarbNr)

                        If Not ev.Start.DateTime Is Nothing Then
                            MySqlInsertCommand.Parameters.AddWithValue("@vonDatum", New Date(ev.Start.DateTime.Value.Year, ev.Start.DateTime.Value.Month, ev.Start.DateTime.Value.Day))
                            Dim MyDateStartZeitstempel As DateTime = New DateTime(1899, 12, 30, ev.Start.DateTime.Value.Hour, ev.Start.DateTime.Value.Minute, ev.Start.DateTime.Value.Second)
                            MySqlInsertCommand.Parameters.AddWithValue("@vonZeit", MyDateStartZeitstempel)
                        Else
                            MySqlInsertCommand.Parameters.AddWithValue("@vonDatum", ev.Start.Date)
                            Dim MyDate As New DateTime(1899, 12, 30, 6, 0, 0)
                            MySqlInsertCommand.Parameters.AddWithValue("@vonZeit", MyDate)
                        End If
                        If Not ev.End.DateTime Is Nothing Then
                            MySqlInsertCommand.Parameters.AddWithValue("@bisDatum", New Date(ev.End.DateTime.Value.Year, ev.End.DateTime.Value.Month, ev.End.DateTime.Value.Day))
                            '####################################################################################################
                            '### Google übergibt immer ein Datum am Ende des Termin. Dieses Datum wird korrigiert     #########
                            '####################################################################################################
                            Dim MyDateEnde As DateTime = New DateTime(1899, 12, 30, ev.End.DateTime.Value.Hour, ev.End.DateTime.Value.Minute, ev.End.DateTime.Value.Second)
                            MySqlInsertCommand.Parameters.AddWithValue("@bisZeit", MyDateEnde)
                        Else
                            Dim MyDate As Date = DateAdd(DateInterval.Day, -1, CDate(ev.End.Date))
                            MySqlInsertCommand.Parameters.AddWithValue("@bisDatum", MyDate)
                            Dim MyDateEnde As DateTime = New DateTime(1899, 12, 30, 22, 0, 0)
                            MySqlInsertCommand.Parameters.AddWithValue("@bisZeit", MyDateEnde)
                        End If
                        If Not ev.Summary Is Nothing Then
                            If ev.Summary.Length > 50 Then
                                MySqlInsertCommand.Parameters.AddWithValue("@Suchbegriff", Mid(ev.Summary, 1, 50))
                            Else
                                MySqlInsertCommand.Parameters.AddWithValue("@Suchbegriff", ev.Summary)
                            End If

                        Else
                            MySqlInsertCommand.Parameters.AddWithValue("@Suchbegriff", "")
                        End If
                        If Not ev.Description Is Nothing Then
                            MySqlInsertCommand.Parameters.AddWithValue("@Beschreibung", ev.Description)
                        Else
                            MySqlInsertCommand.Parameters.AddWithValue("@Beschreibung", "")
                        End If
                        MySqlInsertCommand.Parameters.AddWithValue("@GoogleUID", ev.Id.ToString)
                        MySqlInsertCommand.Parameters.AddWithValue("@GoogleSyncTime", New DateTime(SyncTime.Year, SyncTime.Month, SyncTime.Day, SyncTime.Hour, SyncTime.Minute, SyncTime.Second))
                        MySqlInsertCommand.Parameters.AddWithValue("@GoogleSyncMaster", "Google")
                        MySqlInsertCommand.Parameters.AddWithValue("@GoogleEditURL", ev.HtmlLink.ToString)

                        ' Only the insert itself is guarded. Its failure is logged with the event
                        ' id, and the loop goes on.
                        Try
                            MySqlConnection.Open()
                            MySqlInsertCommand.ExecuteNonQuery()
                            MySqlConnection.Close()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Event " & ev.Id.ToString)
                        End Try

                    End If

                Else
                    '########################################################################################################################
                    '############################### Prüfen ob Google-Termin verändert wurde ################################################
                    '########################################################################################################################
                    For Each EvRow As DataRow In MySqlDataSet.Tables(0).Rows
                        If ev.Status = "cancelled" Then
                            'Termin aus Google Kalender wurde gelöscht. Lokalen Termin als gelöscht aufzeichnen
                            EvRow.BeginEdit()
                            EvRow("Belegart") = DBNull.Value
                            EvRow("Meldedatum") = DBNull.Value
                            EvRow("Meldezeit") = DBNull.Value

                            ' Same 100-year shift and 1950 guard as in the Access twin, so a row
                            ' that was already moved back keeps its date.
                            If CDate(EvRow("vonDatum")) > CDate("01.01.1950") Then EvRow("vonDatum") = DateAdd("yyyy", -100, CDate(EvRow("vonDatum")))
                            If CDate(EvRow("bisDatum")) > CDate("01.01.1950") Then EvRow("bisDatum") = DateAdd("yyyy", -100, CDate(EvRow("bisDatum")))
                            EvRow("GoogleUID") = DBNull.Value
                            EvRow("GoogleSyncTime") = SyncTime
                            EvRow("GoogleSyncMaster") = "Google"
                            EvRow("GoogleEditUrl") = DBNull.Value
                            EvRow.EndEdit()

                            'Hinzugefügte Einträge in Output-Tabelle übertragen
                            AddRow_OutputTable(EvRow("ID"), EvRow("MitarbeiterNr"))
                        Else
                            ' Updated is nullable. If it were Nothing, both this comparison and
                            ' the equality test below would yield Nothing, which If treats as
                            ' False, so the row would be pushed back to Google.
                            If ev.Updated > CDate(EvRow("LastUpdated")) Then
                                'Termin wurde in Google-Kalender neu editiert
                                EvRow.BeginEdit()
                                EvRow("LastUpdated") = New Date(ev.Updated.Value.Year, ev.Updated.Value.Month, ev.Updated.Value.Day, ev.Updated.Value.Hour, ev.Updated.Value.Minute, ev.Updated.Value.Second)
                                If Not ev.Start.DateTime Is Nothing Then
                                    EvRow("vonDatum") = New Date(ev.Start.DateTime.Value.Year, ev.Start.DateTime.Value.Month, ev.Start.DateTime.Value.Day)
                                    EvRow("vonZeit") = New DateTime(1899, 12, 30, ev.Start.DateTime.Value.Hour, ev.Start.DateTime.Value.Minute, ev.Start.DateTime.Value.Second)
                                Else
                                    EvRow("vonDatum") = ev.Start.Date
                                    EvRow("vonZeit") = New DateTime(1899, 12, 30, 6, 0, 0)
                                End If
                                If Not ev.End.DateTime Is Nothing Then
                                    EvRow("bisDatum") = New Date(ev.End.DateTime.Value.Year, ev.End.DateTime.Value.Month, ev.End.DateTime.Value.Day)
                                    '####################################################################################################
                                    '### Google übergibt immer ein Datum am Ende des Termin. Dieses Datum wird korrigiert     #########
                                    '####################################################################################################
                                    EvRow("bisZeit") = New DateTime(1899, 12, 30, ev.End.DateTime.Value.Hour, ev.End.DateTime.Value.Minute, ev.End.DateTime.Value.Second)
                                Else
                                    '####################################################################################################
                                    '### Google übergibt immer ein Datum am Ende des Termin. Dieses Datum wird korrigiert     #########
                                    '####################################################################################################
                                    Dim MyDate As Date = DateAdd(DateInterval.Day, -1, CDate(ev.End.Date))
                                    EvRow("bisDatum") = MyDate
                                    EvRow("bisZeit") = New DateTime(1899, 12, 30, 22, 0, 0)
                                End If
                                If Not ev.Summary Is Nothing Then
                                    If ev.Summary.Length > 50 Then
                                        EvRow("Suchbegriff") = Mid(ev.Summary, 1, 50)
                                    Else
                                        EvRow("Suchbegriff") = ev.Summary
                                    End If
                                Else
                                    EvRow("Suchbegriff") = ""
                                End If
                                If Not ev.Description Is Nothing Then
                                    EvRow("Beschreibung") = ev.Description
                                Else
                                    EvRow("Beschreibung") = ""
                                End If

                                EvRow("GoogleSyncTime") = SyncTime
                                EvRow("GoogleSyncMaster") = "Google"
                                EvRow("GoogleUID") = ev.Id
                                EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                EvRow.EndEdit()

                            ElseIf ev.Updated = CDate(EvRow("LastUpdated")) Then
                                'Termin wurde in Google-Kalender nicht geändert. 
                                EvRow.BeginEdit()
                                EvRow("GoogleSyncTime") = SyncTime
                                EvRow("GoogleSyncMaster") = "Sync"
                                If IsDBNull(EvRow("GoogleEditUrl")) Then
                                    EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                Else
                                    If Not CStr(EvRow("GoogleEditUrl")) = ev.HtmlLink.ToString Then
                                        EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                    End If
                                End If
                                EvRow.EndEdit()
                            Else
                                '1.2.1) Beim Kunden wurde der Termin geändert 
                                '1.2.2) In Google Kalender wurde der Termin geändert
                                Dim myDateVon As Date = CDate(EvRow("vonDatum"))
                                Dim myTimeVon As DateTime = CDate(EvRow("vonZeit"))
                                Dim beginDateTime As New DateTime(myDateVon.Year, myDateVon.Month, myDateVon.Day, myTimeVon.Hour, myTimeVon.Minute, myTimeVon.Second)

                                Dim myDateBis As Date = CDate(EvRow("bisDatum"))
                                Dim myTimeBis As DateTime = CDate(EvRow("bisZeit"))
                                Dim endDateTime As New DateTime(myDateBis.Year, myDateBis.Month, myDateBis.Day, myTimeBis.Hour, myTimeBis.Minute, myTimeBis.Second)


                                '1.2.1.1) Prüfe ob Start- und Zielzeiten verändert wurden.
                                '         Stelle in diesem Falle am Google-Kalender die Termindaten wieder her
                                EvRow.BeginEdit()

                                EvRow("GoogleSyncTime") = SyncTime
                                EvRow("GoogleSyncMaster") = "PN"
                                If IsDBNull(EvRow("GoogleEditUrl")) Then
                                    EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                Else
                                    If Not EvRow("GoogleEditUrl").ToString = ev.HtmlLink.ToString Then
                                        EvRow("GoogleEditUrl") = ev.HtmlLink.ToString
                                    End If
                                End If
                                EvRow.EndEdit()

                                If StartTime > DateAdd("YYYY", -50, Now) Then
                                    Dim Beleg As String = ""

                                    'Hole Teilnehmer
                                    Dim MySqlCommandTeilnehmer As New MySql.Data.MySqlClient.MySqlCommand
                                    Dim MySqlAdapterConTeilnehmer As New MySql.Data.MySqlClient.MySqlDataAdapter
                                    Dim MySqlDataSetConTeilnehmer As New DataSet
                                    MySqlCommandTeilnehmer.Connection = MySqlConnection
                                    MySqlCommandTeilnehmer.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail  " & _
                                                                        "FROM KalenderTermineMitarbeiter " & _
                                                                        "INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr " & _
                                                                        "where KalID = @KalID"
                                    MySqlCommandTeilnehmer.Parameters.AddWithValue("@KalID", CLng(EvRow("ID")))

                                    MySqlAdapterConTeilnehmer.SelectCommand = MySqlCommandTeilnehmer
                                    MySqlAdapterConTeilnehmer.Fill(MySqlDataSetConTeilnehmer)

                                    ev.Summary = EvRow("Suchbegriff").ToString
                                    ev.Description = EvRow("Beschreibung").ToString
                                    ev.Location = Beleg

                                    Dim newStartTime As New EventDateTime()
                                    newStartTime.DateTime = beginDateTime
                                    Dim newEndTime As New EventDateTime()
                                    newEndTime.DateTime = endDateTime
                                    ev.Start = newStartTime
                                    ev.End = newEndTime

                                    If Not MySqlDataSetConTeilnehmer.Tables(0) Is Nothing Then
                                        Dim Participants As New List(Of Data.EventAttendee)
                                        For Each Row As DataRow In MySqlDataSetConTeilnehmer.Tables(0).Rows
                                            If Not IsDBNull(Row("GoogleCalEmail")) Then
                                                If Not Row("GoogleCalEmail").ToString = "" Then
                                                    Participants.Add(New Data.EventAttendee With {.Email = Row("GoogleCalEmail").ToString})
                                                    ev.Attendees = Participants

                                                End If
                                            End If
                                        Next
                                    End If

                                    Try
                                        'Inhalt im Google-Kalender updaten
                                        Thread.Sleep(500)
                                        service.Events.Update(ev, Cal_ID, ev.Id).Execute()

                                    Catch ex As Exception
                                        WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "EventID:" & ev.Id & vbCrLf & "CalID:" & Cal_ID)
                                    End Try


                                End If
                            End If
                        End If
                    Next
                    Dim ex1 As String = String.Empty
                    Try
                        ' The adapter's builder supplies the UPDATE from the SELECT. Every changed
                        ' row of this event is written in one call.
                        MySqlAdapter.Update(MySqlDataSet.Tables(0))
                        Try
                            ex1 = MySqlAdapter.UpdateCommand.CommandText
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace & "Update " & ev.Id.ToString & vbCrLf & ex1)
                    End Try
                End If
            Next

        Catch ex As Google.GoogleApiException
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben oder ob der Email-Account korrekt ist.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Exception
            ' Non-Google errors are only logged. skipGoogleAccount stays False, so the later steps
            ' run for this account.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "Synchronistationen starten"
    ''' <summary>
    ''' Runs on the worker thread. In sync mode, the database flags pick which employee loop runs.
    ''' In token mode only the sign-in runs, and it makes FileDataStore write the token file that
    ''' WatcherOnCreated picks up.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        If justSaveRefreshToken = False Then
            If AccessDB = True Then GetRefreshToken_Access()
            If MySqlDB = True Then GetRefreshToken_MySQL()
        Else
            'Google-Prüfung durchführen ...
            Msg = "Bitte melden Sie sich bei Google an und akzeptieren Sie bitte anschließend den Zugriff des Programms auf ihr Google-Konto"
            ' Wait blocks until the sign-in ends. The token file it leaves behind triggers
            ' FileSystemWatcher1.
            GetGredentials.Wait()
        End If
    End Sub

    ''' <summary>
    ''' In token mode the form stays open after the sign-in, because the watcher handler ends the
    ''' process once the token is stored. In sync mode the list of cancelled events is saved first,
    ''' then the form closes.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        If justSaveRefreshToken = False Then
            ' The file is written only when cancelled events were recorded. With none, no file
            ' appears.
            If dtOutput.Rows.Count > 0 Then dtOutput.WriteXml(getTempDirectory() & "\GoogleSync_Output.xml")
            Me.Close()
        End If
    End Sub

#End Region

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        lblProgressBar.Text = Msg
        ' Centers the label: its left edge is half of the free width. A 400-wide form with a
        ' 100-wide label gives Left 150.
        lblProgressBar.Left = (Me.Width - lblProgressBar.Width) / 2

    End Sub

    ''' <summary>
    ''' Defines the two columns of dtOutput and makes ID its primary key through the True in
    ''' Constraints.Add, so the table rejects a second row for the same appointment ID. A second
    ''' call would fail because the columns already exist.
    ''' </summary>
    Private Sub CreateOutputTable()
        ' create new columns
        Dim idColumn As New DataColumn("ID")
        idColumn.DataType = GetType(System.Int32)
        idColumn.AutoIncrement = True

        Dim zaehlerColumn As New DataColumn("MitarbeiterNr")
        zaehlerColumn.DataType = GetType(System.Int32)

        ' add new columns to table
        dtOutput.Columns.Add(idColumn)
        dtOutput.Columns.Add(zaehlerColumn)
        dtOutput.Constraints.Add("Key1", dtOutput.Columns("ID"), True)
    End Sub
    ''' <summary>
    ''' A duplicate ID raises a ConstraintException, which is shown and logged; the row is not added
    ''' and the sync goes on.
    ''' </summary>
    Private Sub AddRow_OutputTable(ByVal ID As Integer, ByVal MitNr As Integer)
        Try
            Dim row As DataRow = dtOutput.NewRow

            row("ID") = ID
            row("MitarbeiterNr") = MitNr
            dtOutput.Rows.Add(row)

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when any subkey under the machine-wide Uninstall key has a DisplayName that
    ''' contains ProgramName, ignoring case. For example, "MySQL Connector Net" matches a display
    ''' name that begins with those words and adds more after them. Subkeys without a DisplayName
    ''' are skipped, and an empty ProgramName returns False.
    ''' </summary>
    Private Function IsInstalled(ByVal ProgramName As String) As Boolean
        If Not ProgramName = "" Then
            Dim ValueInner As Object
            Dim Path As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"

            Dim regBase As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
            Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
            For Each KeyString As String In regBase.OpenSubKey(Path).GetSubKeyNames

                ValueInner = reg.OpenSubKey(Path & "\" & KeyString).GetValue("DisplayName")
                If Not ValueInner Is Nothing Then
                    If ValueInner.ToString.ToLower.Contains(ProgramName.ToLower) Then Return True
                End If
            Next
        End If
        Return False

    End Function
    ''' <summary>
    ''' Appends a timestamped entry and a dashed separator line to Error.txt in the program folder.
    ''' Every exception inside is swallowed, so logging never throws into the many Catch blocks that
    ''' call it.
    ''' </summary>
    Public Sub WriteErrorLog(ByVal ErrorMessage As String)
        Try
            Dim LogFile As String = Application.StartupPath & "\Error.txt"
            Dim objWriter As IO.StreamWriter
            If Not LogFile = "" Then
                Dim ObjStream As IO.FileStream
                Dim objInfo As New IO.FileInfo(LogFile)
                If objInfo.Exists Then
                    ' 2097152 bytes is 2 MB. A larger log is renamed with the short date appended,
                    ' and a new file is started. Once that day's name is taken, the log grows on.
                    If objInfo.Length > 2097152 And Not IO.File.Exists(LogFile & "_" & Now.ToShortDateString) Then 'Dateigröße ist größer als 2MB

                        objInfo.MoveTo(LogFile & "_" & Now.ToShortDateString)
                    End If
                End If
                ' OpenOrCreate positions the stream at the start of the file, so the Seek to the
                ' end is what turns the write into an append.
                ObjStream = New IO.FileStream(LogFile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                objWriter = New IO.StreamWriter(ObjStream)

                objWriter.BaseStream.Seek(0, IO.SeekOrigin.End)
                objWriter.WriteLine()
                ' Now is written in the current culture's date format, followed by the message on
                ' the same line.
                objWriter.Write(Now)
                objWriter.Write(" " & ErrorMessage & vbCrLf & "---------------------------------------------------------------------------------------------------------------------------------")


                objWriter.Close()

                ObjStream.Close()

            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Goes two levels up from the program folder and appends Temp, so a program in X\Y\Z gets
    ''' X\Temp. Any failure, such as a folder too close to the drive root to have two parents,
    ''' returns empty text.
    ''' </summary>
    Private Function getTempDirectory() As String
        Try
            Dim ApplPath As New DirectoryInfo(Application.StartupPath)
            Dim LvlTwo As New DirectoryInfo(ApplPath.Parent.FullName)
            Dim LvlThree As New DirectoryInfo(LvlTwo.Parent.FullName)
            Return LvlThree.ToString & "\Temp"

        Catch ex As Exception

            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Parent of the program folder, where hw2000.ini and the FileDataStore token files are kept. A
    ''' program in X\Y\Z gets X\Y, and any failure returns empty text.
    ''' </summary>
    Private Function getHandwerkDirectory() As String
        Try
            Dim ApplPath As New DirectoryInfo(Application.StartupPath)
            Dim LvlTwo As New DirectoryInfo(ApplPath.Parent.FullName)
            Return LvlTwo.ToString
        Catch ex As Exception

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The timer is stopped first so the tick does not fire again while the form is closing.
    ''' </summary>
    Private Sub ExitTimer_Tick(sender As Object, e As EventArgs) Handles ExitTimer.Tick
        ExitTimer.Stop()
        Me.Close()
    End Sub
End Class
