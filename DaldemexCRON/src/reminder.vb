Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports tools.tools
Imports sql.SQL

''' <summary>
''' Sends appointment reminders by mail with a one-event .ics attachment; doReminderTask runs on
''' each pass of the main loop.
''' </summary>
Module reminder

    ''' <summary>
    ''' A text value as iCalendar writes it: backslash, semicolon and comma escaped, line breaks as \n.
    ''' </summary>
    Public Function escapeICSText(ByVal text As String) As String
        ' Backslash is escaped first so the backslashes added for ; and , are not doubled. CRLF is
        ' replaced before LF and CR so one line break becomes one \n: a;b, CRLF, c gives a\;b\nc.
        ' Nothing as input throws.
        Return text.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
    End Function

    ''' <summary>
    ''' Builds a calendar with exactly one VEVENT and returns it UTF-8 encoded in a new MemoryStream
    ''' at position 0, owned by the caller. Start and end become UTC to match the literal Z, and the
    ''' three timestamps share the moment of the call.
    ''' </summary>
    Public Function buildICSAttachment(ByVal dtStart As DateTime, ByVal dtEnd As DateTime, ByVal location As String, ByVal summary As String) As MemoryStream
        Dim termineICS As New StringBuilder
        Dim format As String = "yyyyMMddTHHmmssZ"
        Dim stamp As String


        stamp = DateTime.Now.ToUniversalTime.ToString(format)

        termineICS.AppendLine("BEGIN:VCALENDAR")
        termineICS.AppendLine("PRODID:-//Cynolin Softwareengineering//DALDEMEX 2016//DE")
        termineICS.AppendLine("VERSION:2.0")
        termineICS.AppendLine("METHOD:PUBLISH")
        termineICS.AppendLine("BEGIN:VEVENT")
        termineICS.AppendLine("DTSTART:" & dtStart.ToUniversalTime.ToString(format))
        termineICS.AppendLine("DTEND:" & dtEnd.ToUniversalTime.ToString(format))
        termineICS.AppendLine("DTSTAMP:" & stamp)
        termineICS.AppendLine("UID:" & Guid.NewGuid.ToString)
        termineICS.AppendLine("CREATED:" & stamp)
        termineICS.AppendLine("X-ALT-DESC;FMTTYPE=text/html:")
        termineICS.AppendLine("LAST-MODIFIED:" & stamp)
        termineICS.AppendLine("LOCATION:" & escapeICSText(location))
        termineICS.AppendLine("SEQUENCE:0")
        termineICS.AppendLine("STATUS:CONFIRMED")
        termineICS.AppendLine("SUMMARY:" & escapeICSText(summary))
        termineICS.AppendLine("TRANSP:OPAQUE")
        termineICS.AppendLine("END:VEVENT")
        termineICS.AppendLine("END:VCALENDAR")

        Dim enc As Encoding = Encoding.UTF8
        Dim eventBytes = enc.GetBytes(termineICS.ToString)

        Return New MemoryStream(eventBytes)

    End Function
    ''' <summary>
    ''' Fills profile ByRef and reports whether element 0 is set; fireEmail reads elements 2 to 5 as
    ''' SMTP user, password, host and port.
    ''' </summary>
    Public Function getEmailProfile(ByVal UserIDX As Integer, ByRef profile() As String)
        profile = sql.user.getEmailProfileForUser(UserIDX)

        If profile(0) Is Nothing Then
            Return False
        End If
        Return True

    End Function


    ''' <summary>
    ''' Sends one appointment reminder from and to the user's address in userData(20) through that
    ''' user's own SMTP profile. Returns 0 on success, -1 without a profile, -3 without a user row,
    ''' and -2 if building or sending the mail throws; doReminderTask maps these codes to log lines.
    ''' </summary>
    Public Function fireEmail(ByVal termin As String()) As Integer
        Dim mail As New System.Net.Mail.MailMessage()
        Dim netcred As System.Net.NetworkCredential = New System.Net.NetworkCredential()
        Dim smtp As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient


        Dim benutzerIDX As Integer
        Dim profile() As String = Nothing

        benutzerIDX = saveCastToInteger(termin(1))

        'termin(9) = Bezeichnung
        'termin(6) = Notiz

        If getEmailProfile(benutzerIDX, profile) = True Then
            Dim userData() = sql.SQL.LoadUserDataFromIDX(benutzerIDX)

            If userData(0) Is Nothing Then
                Return -3
            End If

            netcred.UserName = profile(2)
            netcred.Password = profile(3)


            smtp.Host = profile(4)

            ' An empty port column falls back to 25; otherwise the string is converted implicitly
            ' to the port.
            If profile(5) Is Nothing Then
                smtp.Port = 25
            Else
                smtp.Port = profile(5)
            End If

            smtp.UseDefaultCredentials = False

            smtp.Credentials = netcred

            mail.IsBodyHtml = False

            Dim sendTo As String
            Dim sendToName As String


            sendTo = userData(20)
            sendToName = "DALDEMEX"

            Try

                mail.From = New System.Net.Mail.MailAddress(sendTo, sendToName)


                mail.To.Add(userData(20))
                mail.Subject = "[DALDEMEX] Terminerinnerung"


                ' The .ics below reuses column 9 as summary and column 6 as location.
                mail.Body = termin(2) & " bis " & termin(3) & ControlChars.NewLine & termin(9) & ControlChars.NewLine & termin(6) & ControlChars.NewLine & termin(10)

                Dim dtStart As DateTime = saveCastToDateTime(termin(2))
                Dim dtEnd As DateTime = saveCastToDateTime(termin(3))
                Dim summary As String = termin(9)
                Dim location As String = termin(6)

                Dim stream As MemoryStream = buildICSAttachment(dtStart, dtEnd, location, summary)
                Dim attachment As New System.Net.Mail.Attachment(stream, "neuerTermin.ics", "text/calendar")
                attachment.ContentDisposition.FileName = "neuerTermin.ics"
                mail.Attachments.Add(attachment)

                smtp.Send(mail)
            Catch e As Exception
                Return -2
            Finally
                mail.Dispose()
                smtp.Dispose()
            End Try
            Return 0
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Only kind mailto is sent; any other kind returns 0 without sending, which doReminderTask
    ''' logs like a success.
    ''' </summary>
    Public Function fireReminder(ByVal termin As String()) As Integer
        Dim kind As String
        Dim result As Integer = 0

        kind = termin(15)
        If kind = "mailto" Then
            result = fireEmail(termin)
        End If

        Return result
    End Function
    Public Sub doReminderTask()
        Dim datestart, dateEnd As DateTime
        Dim i As Integer = 0
        Dim sqlString As String
        Dim termine As String(,)
        Dim termin As String() = Nothing
        Dim newAlarm As Integer
        datestart = DateTime.Today
        dateEnd = Today.AddDays(1)

        ' Style 104 is the dd.mm.yyyy form of SQL Server's CONVERT, matching the ToString pattern.
        ' The window runs from today 00:00 to tomorrow 00:00 inclusive.
        sqlString = "Select * FROM [DALDEMEX].[dbo].[Termin] where alarm Is Not NULL And alarm > -1 And Datum >= Convert(DateTime,'" & datestart.ToString("dd.MM.yyyy") & "', 104) and Datum <= Convert(DateTime,'" & dateEnd.ToString("dd.MM.yyyy") & "', 104)"

        ' Select * read as 17 columns; termin(16) is read below as the alarm offset in minutes.
        termine = sql.SQL.runSelectMultiColSql("Jalnevan64", sqlString, 17)

        For i = 0 To sql.SQL.getAnzahlDatensaetze(termine) - 1
            termin = sql.SQL.getDatensatz(termine, i)
            newAlarm = saveCastToInteger(termin(16))
            Dim jetzt As DateTime
            jetzt = DateTime.Now

            ' The reminder is due alarm minutes before the appointment starts.
            Dim start As DateTime = saveCastToDateTime(termin(2)).Subtract(New TimeSpan(0, newAlarm, 0))
            ' Due strictly after the alarm moment: a 14:00 start with alarm 30 is sent on the
            ' first pass after 13:30.
            If (DateTime.Compare(start, jetzt) < 0) Then
                Console.WriteLine("Sende Reminder fuer Termin IDX = " & termin(0))
                Dim sqlTerminErinnerung As String
                ' Setting alarm to -1 before sending drops the row from later queries, so each
                ' reminder is tried once, whether or not the mail goes out.
                sqlTerminErinnerung = "UPDATE [DALDEMEX].[dbo].[Termin] SET alarm = -1 WHERE IDX = " & saveCastToInteger(termin(0)).ToString
                sql.SQL.runUpdateAtomicSql("Jalnevan64", sqlTerminErinnerung)

                Dim reminderResult As Integer

                reminderResult = fireReminder(termin)
                If reminderResult = 0 Then
                    Console.WriteLine("** EMail gesendet")
                ElseIf reminderResult = -1 Then
                    Console.WriteLine("-- Fehler (-1): Mailprofil nicht konfiguriert fuer diesen Benutzer")
                ElseIf reminderResult = -2 Then
                    Console.WriteLine("-- Fehler (-2): Mail konnte nicht gesendet werden")
                ElseIf reminderResult = -3 Then
                    Console.WriteLine("-- Fehler (-3): Benutzer nicht vorhanden")
                End If

            End If
        Next


    End Sub


End Module
