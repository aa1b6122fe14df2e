Imports System.IO
Imports System.Text

Module dailyUpdate
    ''' <summary>
    ''' Sends one plain-text mail and returns 0 on success, or -1 if setting the sender, adding the
    ''' recipient or sending throws. The exception itself is discarded. Finally disposes the message
    ''' and client on both paths, and disposing a MailMessage also disposes its attachments, so a
    ''' passed attachment and its stream are spent after the call.
    ''' </summary>
    Public Function sendMail(ByVal UserName As String, ByVal Passwort As String, ByVal Host As String, ByVal port As Integer, Adresse As String, ByVal displayName As String, ByVal empfaenger As String, ByVal subject As String, ByVal body As String, attach As System.Net.Mail.Attachment) As Integer
        Dim mail As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage()
        Dim netcred As System.Net.NetworkCredential = New System.Net.NetworkCredential()
        Dim smtp As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient

        netcred.UserName = UserName
        netcred.Password = Passwort

        smtp.Host = Host
        smtp.Port = port
        smtp.UseDefaultCredentials = False
        smtp.Credentials = netcred

        mail.IsBodyHtml = False
        Try
            mail.From = New System.Net.Mail.MailAddress(Adresse, displayName)
            mail.To.Add(empfaenger)

            mail.Subject = subject
            mail.Body = body

            ' Nothing means no attachment, as for the per-appointment reminder mails in
            ' sendUpdate.
            If (attach IsNot Nothing) Then
                mail.Attachments.Add(attach)
            End If
            smtp.Send(mail)
        Catch e As Exception
            Return -1
        Finally
            mail.Dispose()
            smtp.Dispose()
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Sends one user today's appointments in two steps. First comes a single mail whose .ics
    ''' attachment holds one event per appointment, then one plain-text reminder mail per
    ''' appointment, so three appointments give four mails to receiver. Success is logged only if
    ''' every one of them returned 0.
    ''' </summary>
    Private Sub sendUpdate(ByVal userIDX As Integer, ByVal receiver As String, ByVal userName As String)
        Dim heute As String = tools.tools.DateTodayStart()
        Dim endeZeitraum As String = tools.tools.DateTodayEnd()

        Dim termine As String(,) = sql.SQL.LoadTermineForUserTime(userIDX, heute, endeZeitraum)

        ' With no appointments nothing is sent, not even an empty calendar.
        If sql.SQL.getAnzahlDatensaetze(termine) = 0 Then
            Exit Sub
        End If

        Dim i As Integer = 0

        Dim termineICS As New StringBuilder
        Dim format As String = "yyyyMMddTHHmmssZ"
        Dim stamp As String

        ' One UTC stamp per run, shared by DTSTAMP, CREATED and LAST-MODIFIED of every event. T
        ' and Z are not format specifiers, so they appear literally.
        stamp = DateTime.Now.ToUniversalTime.ToString(format)

        termineICS.AppendLine("BEGIN:VCALENDAR")
        termineICS.AppendLine("PRODID:-//Cynolin Softwareengineering//DALDEMEX 2016//DE")
        termineICS.AppendLine("VERSION:2.0")
        termineICS.AppendLine("METHOD:PUBLISH")


        For i = 0 To sql.SQL.getAnzahlDatensaetze(termine) - 1
            Dim ter As String() = sql.SQL.getDatensatz(termine, i)
            Dim dtStart As DateTime = tools.tools.saveCastToDateTime(ter(2))
            Dim dtEnd As DateTime = tools.tools.saveCastToDateTime(ter(3))

            Dim Betreff As String
            ' A row whose column 11 equals 6 gets the prefix plus column 6 as its summary; every
            ' other row uses column 9.
            If (ter(11) = 6) Then
                Betreff = "Behandlung : " & ter(6)
            Else
                Betreff = ter(9)
            End If

            Dim Standort As String
            If ter(12) IsNot Nothing Then
                Standort = sql.SQL.getStandortDescrFromIDX(tools.tools.saveCastToInteger(ter(12)))
            Else
                Standort = "kein Standort!"
            End If

            termineICS.AppendLine("BEGIN:VEVENT")
            ' Times are converted to UTC to match the literal Z; ToUniversalTime treats values of
            ' unspecified kind as local time.
            termineICS.AppendLine("DTSTART:" & dtStart.ToUniversalTime.ToString(format))
            termineICS.AppendLine("DTEND:" & dtEnd.ToUniversalTime.ToString(format))
            termineICS.AppendLine("DTSTAMP:" & stamp)
            ' A fresh GUID per event on every run, so the same appointment carries a different UID
            ' each day.
            termineICS.AppendLine("UID:" & Guid.NewGuid.ToString)
            termineICS.AppendLine("CREATED:" & stamp)
            termineICS.AppendLine("X-ALT-DESC;FMTTYPE=text/html:")
            termineICS.AppendLine("LAST-MODIFIED:" & stamp)
            ' escapeICSText from the reminder module keeps semicolons, commas and line breaks in
            ' database text from splitting the property.
            termineICS.AppendLine("LOCATION:" & escapeICSText(Standort))
            termineICS.AppendLine("SEQUENCE:0")
            termineICS.AppendLine("STATUS:CONFIRMED")
            termineICS.AppendLine("SUMMARY:" & escapeICSText(Betreff))
            termineICS.AppendLine("TRANSP:OPAQUE")
            termineICS.AppendLine("END:VEVENT")
        Next

        termineICS.AppendLine("END:VCALENDAR")
        Dim enc As Encoding = Encoding.UTF8
        Dim eventBytes = enc.GetBytes(termineICS.ToString)
        Dim stream As New System.IO.MemoryStream(eventBytes)

        Dim attachment As New System.Net.Mail.Attachment(stream, "Terminuebersicht.ics", "text/calendar")
        attachment.ContentDisposition.FileName = "Terminuebersicht.ics"


        ' gesendet starts as the result of the calendar mail; the loop below can only turn it
        ' False, never back to True.
        Dim gesendet As Boolean = sendMail(globals.UserName, globals.Password, globals.SmtpHost, globals.SmtpPort, globals.From, globals.NameFrom, receiver, "Terminupdate", "Terminliste", attachment) = 0

        For i = 0 To sql.SQL.getAnzahlDatensaetze(termine) - 1
            Dim body As String

            Dim ter As String() = sql.SQL.getDatensatz(termine, i)
            Dim patientIDXForAppointment As Integer = tools.tools.saveCastToInteger(ter(8))

            body = ter(2) & " bis " & ter(3) & ControlChars.NewLine & ter(9) & ControlChars.NewLine & ter(6) & ControlChars.NewLine & ter(10)
            ' The [ID:n] tag is only added for a nonzero patient index; receive.getMails reads
            ' this tag from mails sent by user addresses to file a DOKU entry for that patient.
            If patientIDXForAppointment <> 0 Then
                body = body & ControlChars.NewLine & "[ID:" & patientIDXForAppointment.ToString & "]"

            End If


            If sendMail(globals.UserName, globals.Password, globals.SmtpHost, globals.SmtpPort, globals.From, globals.NameFrom, receiver, "Terminerinnerung", body, Nothing) <> 0 Then gesendet = False
        Next

        If gesendet Then
            Console.WriteLine("*** doUpdate:  Update gesendet an " & userName)
        Else
            Console.WriteLine("-- Fehler: Update konnte nicht gesendet werden an " & userName)
        End If

    End Sub
    ''' <summary>
    ''' Called on each timer tick with the current hour (0 to 23). Columns come in SELECT order: 0
    ''' is the user index, 1 the name for the log, 2 the update hour and 3 the recipient address. A
    ''' user whose UpdateUhrzeit is 7 is mailed only by the tick in the 7 o'clock hour.
    ''' </summary>
    Public Sub doUpdate(ByVal hour As Integer)


        Dim sql_loadUsersWithUpdate As String
        sql_loadUsersWithUpdate = "SELECT  [lfdnr],[Vorname],[UpdateUhrzeit],[Firmenname1]  FROM [DALDEMEX].[dbo].[Benutzer] where Tagesupdate = 1"

        Dim users As String(,) = sql.SQL.runSelectMultiColSql("Jalnevan64", sql_loadUsersWithUpdate, 4)

        Dim i As Integer = 0

        For i = 0 To sql.SQL.getAnzahlDatensaetze(users) - 1
            Dim user As String()
            user = sql.SQL.getDatensatz(users, i)

            Dim updateHour As Integer = 0
            Dim hasConvHourOK As Boolean = False
            Dim userIDX As Integer = tools.tools.saveCastToInteger(user(0))

            Try
                ' A value Convert.ToInt32 cannot parse, such as 07:30, is logged and that user is
                ' skipped.
                updateHour = Convert.ToInt32(user(2))
                hasConvHourOK = True
            Catch ex As Exception
                Console.WriteLine("*** doUpdate:  Falsche oder fehlende Zeitangabe bei Benutzer " & user(1))
            End Try

            If hasConvHourOK Then
                If updateHour = hour Then
                    sendUpdate(userIDX, user(3), user(1))
                End If
            End If
        Next

    End Sub
End Module
