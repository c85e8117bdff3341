Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class FormTests
    ''' <summary>
    ''' The form runs under mono from the Programm folder with GOOGLE_ACCOUNT set; no arguments
    ''' means sync mode, and "number account" means token mode.
    ''' </summary>
    Private Shared Function StartForm(account As String, Optional arguments As String = "") As Process
        Return Run("mono", "GoogleCalendar.exe " & arguments, Path.Combine(HandwerkDir, "Programm"),
                   New Dictionary(Of String, String) From {{"GOOGLE_ACCOUNT", account}})
    End Function

    ''' <summary>
    ''' Standard output is read to the end before WaitForExit, so a full pipe cannot block the child
    ''' process while the test waits for it.
    ''' </summary>
    Private Shared Function Output(file As String, arguments As String) As String
        Dim info As New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text.Trim()
        End Using
    End Function

    ''' <summary>Answers the token mode's message box (title "PN Google Sync") with Enter; the form must end then.</summary>
    Private Shared Sub AnswerMessageBox(form As Process)
        Dim window As String = ""
        WaitUntil(Function()
                      window = Output("xdotool", "search --name ""PN Google Sync""")
                      Return window <> ""
                  End Function, 60, "message box")
        ' The search may print several window ids, one per line, so only the first is focused;
        ' --sync waits until it has focus before Return is sent.
        Output("xdotool", "windowfocus --sync " & window.Split(CChar(vbLf))(0))
        Output("xdotool", "key Return")
        Assert.True(form.WaitForExit(20000), "the form ends after the message box")
    End Sub

    ' Token mode signs the account in and stores its refresh token with the employee.
    <Fact>
    Public Sub TokenModeStoresTheRefreshToken()
        ResetDatabase()
        Dim tina = Account("tina")
        Sql("INSERT INTO Mitarb VALUES (5, @p0, NULL)", tina)
        ' Arguments "5 account" run token mode for employee 5, the row just inserted with a NULL
        ' token.
        AnswerMessageBox(StartForm(tina, "5 " & tina))

        Dim stored = Sql("SELECT GoogleCalReToken FROM Mitarb WHERE Nr = 5").Rows(0)(0).ToString()
        Assert.StartsWith("refresh-", stored)
        ' The stored token is proven usable by calling the calendar with it; Item1 is the HTTP
        ' status.
        Assert.Equal(200, Calendar(tina, "GET", refreshToken:=stored).Item1)
        ' The token must go only to the database, so no token file for the account may be left in
        ' the Handwerk folder.
        Assert.False(File.Exists(Path.Combine(HandwerkDir, "Google.Apis.Auth.OAuth2.Responses.TokenResponse-" & tina)))
    End Sub

    ' Token mode for an employee number that Mitarb lacks: the failure message box, nothing stored.
    <Fact>
    Public Sub TokenModeForAnUnknownEmployeeStoresNothing()
        ResetDatabase()
        Sql("INSERT INTO Mitarb VALUES (5, 'tina@example.com', NULL)")
        AnswerMessageBox(StartForm(Account("udo"), "77 " & Account("udo")))
        ' Employee 77 has no row, so the only row keeps its NULL token and no row is added.
        Assert.Equal(DBNull.Value, Sql("SELECT GoogleCalReToken FROM Mitarb").Rows(0)(0))
        Assert.Equal(1, Sql("SELECT * FROM Mitarb").Rows.Count)
    End Sub

    ' Sync mode runs the cycle for each employee with a token and closes its window.
    <Fact>
    Public Sub SyncModeSyncsAndCloses()
        ResetDatabase()
        Dim sven = Account("sven"), vera = Account("vera")
        ' Employee 6 has a token and 7 has none, yet 7's address must still appear as an attendee
        ' because the appointment is linked to both.
        Sql("INSERT INTO Mitarb VALUES (6, @p0, 'gespeichert'), (7, @p1, NULL)", sven, vera)
        Dim googleEvent = AddGoogleEvent(sven, "Von Google", Timed(Today.AddDays(2).AddHours(9)), Timed(Today.AddDays(2).AddHours(10)))
        Dim pnRow = AddAppointment(6, Today.AddDays(2), 14, 15, "Vom PN")
        Sql("INSERT INTO KalenderTermineMitarbeiter (KalID, MitarbeiterNr) VALUES (@p0, 6), (@p0, 7)", pnRow)

        Dim form = StartForm(sven)
        Assert.True(form.WaitForExit(90000), "the window closes after the sync")

        Dim fromGoogle = Sql("SELECT * FROM Kalendertermine WHERE GoogleUID = @p0", googleEvent("id").ToString()).Rows
        Assert.Equal("Von Google", fromGoogle(0)("Suchbegriff"))
        Dim uid = Appointment(pnRow)("GoogleUID").ToString()
        Dim created = GoogleEvents(sven).Cast(Of JObject)().First(Function(e) e("id").ToString() = uid)
        Assert.Equal("Vom PN", created("summary").ToString())
        ' The attendee addresses are sorted before the comparison, so the order in which Google
        ' returns them does not matter.
        Assert.Equal({sven, vera}, created("attendees").Select(Function(a) a("email").ToString()).OrderBy(Function(m) m))
    End Sub
End Class
