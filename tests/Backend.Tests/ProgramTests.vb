Imports System.Text.RegularExpressions

''' <summary>
''' DaldemexCRON and QuaneVan as their users run them, from out/, in a folder that holds the ini
''' files and a database made from the schema, with the mail servers of stubs/mail/start.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly db As String = NewDatabase()
    ''' <summary>
    ''' Start uses this folder as the working directory for every program it launches, so the ini
    ''' files that New copies here sit in that working directory.
    ''' </summary>
    Private ReadOnly folder As String = Path.GetDirectoryName(db)
    ''' <summary>
    ''' These directories under MailRoot are not created per test instance, which is why New empties
    ''' them before each test.
    ''' </summary>
    Private ReadOnly maildir As String = Path.Combine(MailRoot, "home", "daldemex", "Maildir")
    Private ReadOnly smtpDir As String = Path.Combine(MailRoot, "smtp")

    Public Sub New()
        ' File.Copy without overwrite throws if the target already exists, so each test instance
        ' needs a folder that does not yet hold these ini files.
        For Each ini As String In {"mailserver.ini", "dbconnection.ini"}
            File.Copy(Path.Combine(Root, "DaldemexCRON", ini), Path.Combine(folder, ini))
        Next
        ' Clearing the inbox and the SMTP capture directory keeps files from earlier tests out of
        ' SentMails and out of the mail counts that the tests assert.
        For Each dir As String In {Path.Combine(maildir, "new"), Path.Combine(maildir, "cur"), smtpDir}
            For Each f As String In Directory.GetFiles(dir)
                File.Delete(f)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Processes are found by name, so this also ends daemons that QuaneVan launched and RunDaemon
    ''' never tracked. Waiting for each exit lets the next test's Assert.Empty see no DaldemexCRON.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Process.GetProcessesByName("DaldemexCRON")
            p.Kill()
            p.WaitForExit()
        Next
    End Sub

    ''' <summary>
    ''' Only builds the start info and launches nothing. Output redirection needs UseShellExecute to
    ''' be False. LANG selects the German locale whose date formats the tests expect. MONO_IOMAP=all
    ''' makes Mono resolve paths case-insensitively and with backslashes.
    ''' </summary>
    Private Function Start(ByVal program As String, ByVal arguments As String) As ProcessStartInfo
        Dim info As New ProcessStartInfo(program, arguments)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("LANG") = "de_DE.UTF-8"
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return info
    End Function

    ''' <summary>Runs the daemon until its output satisfies done, it ends, or 30 s pass.</summary>
    Private Function RunDaemon(ByVal done As Func(Of String, Boolean)) As String
        Dim output As New Text.StringBuilder
        Using p As Process = Process.Start(Start(Path.Combine(Root, "out", "DaldemexCRON.exe"), ""))
            ' The handler runs on another thread, so the lock keeps it from appending while the
            ' polling loop reads the builder. At end of stream e.Data is Nothing, and that call
            ' appends only a newline.
            AddHandler p.OutputDataReceived, Sub(s, e)
                                                 SyncLock output
                                                     output.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
            p.BeginOutputReadLine()
            Dim deadline As DateTime = Now.AddSeconds(30)
            ' Checks every 200 ms. The loop ends when the process exits, when 30 s have passed, or
            ' when done returns True on the output collected so far.
            Do Until p.WaitForExit(200) OrElse Now > deadline
                SyncLock output
                    If done(output.ToString()) Then Exit Do
                End SyncLock
            Loop
            ' When done matched, the daemon is usually still running. The parameterless
            ' WaitForExit after Kill also waits until the asynchronous output handlers have
            ' finished, so the returned text is complete.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        End Using
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Sorting by file name makes the array index follow the names that the SMTP capture gives its
    ''' files. The index-based assertions in DaemonSendsDailyUpdate read mails in that order.
    ''' </summary>
    Private Function SentMails() As String()
        Return Directory.GetFiles(smtpDir).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>
    ''' Joins the fields of a row with "|" and ends each row with ";". For example, rows (1,0) and
    ''' (2,-1) give "1|0;2|-1;". Invariant culture keeps numbers out of the German format.
    ''' </summary>
    Private Function Rows(ByVal sqlText As String) As String
        Dim result As New Text.StringBuilder
        Using con As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & db)
            con.Open()
            Using reader = New Mono.Data.Sqlite.SqliteCommand(sqlText, con).ExecuteReader()
                Do While reader.Read()
                    For i As Integer = 0 To reader.FieldCount - 1
                        result.Append(Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture) & If(i < reader.FieldCount - 1, "|", ";"))
                    Next
                Loop
            End Using
        End Using
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Writes a raw message straight into Maildir/new for the POP3 server to pick up. A CRLF blank
    ''' line separates the headers from the body.
    ''' </summary>
    Private Sub Mail(ByVal name As String, ByVal body As String, Optional ByVal from As String = "Anna <anna@localhost>")
        File.WriteAllText(Path.Combine(maildir, "new", name), "From: " & from & vbCrLf & "To: daldemex@localhost" & vbCrLf & "Subject: Doku" & vbCrLf & vbCrLf & body & vbCrLf)
    End Sub

    <Fact>
    Public Sub DaemonPrintsSettingsAndDatabaseVersion()
        Dim output As String = RunDaemon(Function(o) o.Contains("*** Verbunden"))
        ' These expectations use vbLf because AppendLine writes Environment.NewLine, which is "\n"
        ' on Linux.
        Assert.Contains("UserName : daldemex" & vbLf & "Password : ********" & vbLf & "SmtpHost : localhost", output)
        Assert.Contains("SmtpPort : 2525" & vbLf & "Pop3Port : 995" & vbLf & "NameFrom : DALDEMEX" & vbLf & "From     : daldemex@localhost", output)
        Assert.Contains("*** Verbunden mit DALDEMEX Datenbank Version 377", output)
    End Sub

    <Fact>
    Public Sub DaemonReportsMissingSettingAndConnection()
        ' Removes the From= line and the whole dbconnection.ini. done never returns True here, so
        ' the daemon runs until it exits or the 30 s pass.
        File.WriteAllLines(Path.Combine(folder, "mailserver.ini"), File.ReadAllLines(Path.Combine(folder, "mailserver.ini")).Where(Function(l) Not l.StartsWith("From=")))
        File.Delete(Path.Combine(folder, "dbconnection.ini"))
        Dim output As String = RunDaemon(Function(o) False)
        Assert.Contains("Fehler beim Lesen der Konfiguration...", output)
        Assert.Contains("*** Error: db connection nicht gefunden", output)
        Assert.DoesNotContain("*** Verbunden", output)
    End Sub

    <Fact>
    Public Sub DaemonTurnsDokuMailIntoPKarteiRow()
        ' Firmenname1 holds the sender address, written here with a different case from the mail's
        ' anna@localhost. The single expected row shows that the first mail is still taken despite
        ' the case difference.
        Exec(db, "INSERT INTO Benutzer (lfdnr, Vorname, Firmenname1) VALUES (1, 'Anna', 'Anna@localhost')")
        Mail("1.doku", "[ID:5]" & vbCrLf & "DOKU:Befund besprochen")
        ' Only the first mail should produce a row: this one has no [ID:n] marker, and the next
        ' comes from an address absent from Benutzer.
        Mail("2.gruss", "Hallo, ohne Kennung" & vbCrLf & "DOKU:nicht zuzuordnen")
        Mail("3.fremd", "[ID:6]" & vbCrLf & "DOKU:von aussen", "Fremd <fremd@example.org>")
        ' The server can't read this one (number 1, fetched last): the mails fetched before it are still taken.
        Dim unreadable As String = Path.Combine(maildir, "new", "0.kaputt,S=3,W=3")
        File.WriteAllText(unreadable, "x" & vbCrLf)
        Process.Start("chmod", "000 " & unreadable).WaitForExit()
        ' Waits until all three readable mails are logged as received and the DOKU update line has
        ' appeared.
        Dim output As String = RunDaemon(Function(o) Regex.Matches(o, "\*\*\* Received").Count = 3 AndAlso o.Contains("*** UPDATE DOKU"))
        Assert.Contains("*** UPDATE DOKU : 1", output)
        ' Datum is expected at midnight of today. The trim removes the CR that the CRLF body
        ' leaves at the end of Inhalt.
        Assert.Equal(Date.Today.ToString("yyyy-MM-dd") & " 00:00:00|5|Befund besprochen;", Rows("SELECT strftime('%Y-%m-%d %H:%M:%S', Datum), IDX_Patient, trim(Inhalt, char(13)) FROM PKartei"))
        ' Exactly one file must remain across new and cur, the unreadable one, meaning the three
        ' fetched mails were deleted on the server.
        Assert.StartsWith("0.kaputt", Path.GetFileName(Directory.GetFiles(Path.Combine(maildir, "new")).Concat(Directory.GetFiles(Path.Combine(maildir, "cur"))).Single()))
    End Sub

    <Fact>
    Public Sub DaemonSendsDailyUpdate()
        Dim today As String = Date.Today.ToString("yyyy-MM-dd")
        ' UpdateUhrzeit is set to the current hour so the daily update falls due now. Only Anna
        ' has Tagesupdate 1. Therapist 1 has two appointments and therapist 2 has one.
        Exec(db, "INSERT INTO Benutzer (lfdnr, Vorname, Firmenname1, Tagesupdate, UpdateUhrzeit) VALUES (1, 'Anna', 'anna@localhost', 1, " & Now.Hour & "), (2, 'Bert', 'bert@localhost', 0, " & Now.Hour & ");
            INSERT INTO Standorte VALUES (1, 'Praxis Mitte');
            INSERT INTO Termin (Therapeut, Datum, Uhrzeit, Bemerkung, Patient, Subject, Text, Kategorie, Standort) VALUES
              (1, '" & today & " 08:00:00', '" & today & " 08:30:00', 'Raum 1', 5, 'Ergo', 'Text A', 6, 1),
              (1, '" & today & " 09:00:00', '" & today & " 09:30:00', 'Raum 2', 0, 'Team', 'Text B', 1, 1),
              (2, '" & today & " 10:00:00', '" & today & " 10:30:00', 'Raum 3', 0, 'Bert', 'Text C', 1, 1);")
        Dim output As String = RunDaemon(Function(o) o.Contains("*** doUpdate:"))
        Assert.Contains("*** doUpdate:  Update gesendet an Anna", output)
        Dim mails As String() = SentMails()
        ' Three mails, all to Anna: the Terminupdate with its ics attachment, then one
        ' Terminerinnerung for each of her two appointments. Bert gets nothing.
        Assert.Equal(3, mails.Length)
        Assert.All(mails, Sub(m) Assert.Contains("To: anna@localhost", m))
        Assert.Contains("Subject: Terminupdate", mails(0))
        Assert.Contains("filename=Terminuebersicht.ics", mails(0))
        Assert.Contains("Subject: Terminerinnerung", mails(1))
        ' The German date format follows from the de_DE locale that Start sets.
        Assert.Contains(Date.Today.ToString("dd.MM.yyyy") & " 08:00:00 bis", mails(1))
        Assert.Contains("[ID:5]", mails(1))
        Assert.Contains(" 09:00:00 bis", mails(2))
    End Sub

    <Fact>
    Public Sub DaemonSendsRemindersThroughTherapistsProfile()
        Dim today As String = Date.Today.ToString("yyyy-MM-dd")
        Dim tomorrow As String = Date.Today.AddDays(1).ToString("yyyy-MM-dd")
        ' No one has Tagesupdate, so only reminders can be sent. Only user 2 has an SMTP profile.
        ' The appointments become IDX 1 (tomorrow, Alarm 0), IDX 2 (Bert, 1440), IDX 3 (Cora, who
        ' has no profile, 1440) and IDX 4 (Alarm -1).
        Exec(db, "INSERT INTO Benutzer (lfdnr, Vorname, Firmenname1, Tagesupdate) VALUES (1, 'Anna', 'anna@localhost', 0), (2, 'Bert', 'bert@localhost', 0), (3, 'Cora', 'cora@localhost', 0);
            INSERT INTO smtpProfile VALUES (1, 2, 'bert', 'geheim', 'localhost', 2525, 'bert@localhost');
            INSERT INTO Termin (Therapeut, Datum, Uhrzeit, Bemerkung, Subject, Text, Reminder, Alarm) VALUES
              (2, '" & tomorrow & " 00:00:00', '" & tomorrow & " 00:30:00', 'Raum 0', 'Morgen', 'Text 0', 'mailto', 0),
              (2, '" & today & " 08:00:00', '" & today & " 08:30:00', 'Raum 1', 'Ergo', 'Text A', 'mailto', 1440),
              (3, '" & today & " 09:00:00', '" & today & " 09:30:00', 'Raum 2', 'Team', 'Text B', 'mailto', 1440),
              (2, '" & today & " 10:00:00', '" & today & " 10:30:00', 'Raum 3', 'Alt', 'Text C', 'mailto', -1);")
        Dim output As String = RunDaemon(Function(o) o.Contains("** EMail gesendet") AndAlso o.Contains("-- Fehler (-1)"))
        Assert.Contains("Sende Reminder fuer Termin IDX = 2" & vbLf & "** EMail gesendet", output)
        Assert.Contains("Sende Reminder fuer Termin IDX = 3" & vbLf & "-- Fehler (-1): Mailprofil nicht konfiguriert fuer diesen Benutzer", output)
        ' The trailing vbLf stops "IDX = 1" from also matching a longer number such as "IDX = 10".
        Assert.DoesNotContain("IDX = 1" & vbLf, output)
        Assert.DoesNotContain("IDX = 4", output)
        ' After the run, both IDX 2 (sent) and IDX 3 (failed) have Alarm -1. IDX 1 keeps 0 and IDX
        ' 4 keeps -1.
        Assert.Equal("1|0;2|-1;3|-1;4|-1;", Rows("SELECT IDX, Alarm FROM Termin"))
        Dim mail As String = SentMails().Single()
        Assert.Contains("To: bert@localhost", mail)
        Assert.Contains("Subject: [DALDEMEX] Terminerinnerung", mail)
        Assert.Contains("filename=neuerTermin.ics", mail)
    End Sub

    Private Function RunQuaneVan(ByVal log As String) As String
        ' The shell runs QuaneVan under mono and sends its stdout to a file in the working folder,
        ' so the redirected pipe from Start receives nothing. The log is read once the shell has
        ' exited.
        Using p As Process = Process.Start(Start("/bin/sh", "-c ""mono '" & Path.Combine(Root, "out", "QuaneVan.exe") & "' > " & log & """"))
            p.WaitForExit()
        End Using
        Return File.ReadAllText(Path.Combine(folder, log))
    End Function

    <Fact>
    Public Sub QuaneVanStartsDaldemexCRONOnce()
        ' This test needs no daemon running at the start, which relies on Dispose having killed
        ' those left by earlier tests.
        Assert.Empty(Process.GetProcessesByName("DaldemexCRON"))
        Assert.Contains("*** Starte Process...", RunQuaneVan("first.log"))
        Dim deadline As DateTime = Now.AddSeconds(10)
        ' QuaneVan can return before its child process appears, so this polls for up to 10 s.
        Do While Process.GetProcessesByName("DaldemexCRON").Length = 0 AndAlso Now < deadline
            Threading.Thread.Sleep(200)
        Loop
        Assert.Single(Process.GetProcessesByName("DaldemexCRON"))
        ' The second run must print only the "already started" line. The 1 s pause before the last
        ' check gives a wrongly launched second instance time to show up.
        Assert.Equal("*** Process ist bereits gestartet..." & vbLf, RunQuaneVan("second.log"))
        Threading.Thread.Sleep(1000)
        Assert.Single(Process.GetProcessesByName("DaldemexCRON"))
    End Sub
End Class
