Imports rwini.rwini
Imports System.Threading
Imports System.Timers
Imports System.IO
Imports tools.tools
Imports sql.SQL

Module main
#Const modLocalBuildset = 377
    Public Const local_buildset As Integer = 377
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so doUpdate runs alongside the
    ''' polling loop in Main.
    ''' </summary>
    Dim tim As Timers.Timer

    ''' <summary>
    ''' True only for ParserResult.OK; every other parser result counts as a failure.
    ''' </summary>
    Public Function checkResult(ByVal result As rwini.rwini.ParserResult) As Boolean
        If result = rwini.rwini.ParserResult.OK Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Reads the eight MAILSERVER keys of mailserver.ini into the globals in a fixed order. It
    ''' returns False at the first key that fails, leaving earlier globals set and later ones at
    ''' their defaults. Both ports go through saveCastToInteger.
    ''' </summary>
    Public Function initCredentials() As Boolean
        Dim result_string As String = Nothing


        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "UserName", result_string)) = True Then
            UserName = result_string
        Else
            Return False
        End If

        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "Password", result_string)) = True Then
            Password = result_string
        Else
            Return False
        End If

        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "SmtpHost", result_string)) = True Then
            SmtpHost = result_string
        Else
            Return False
        End If

        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "Pop3Host", result_string)) = True Then
            Pop3Host = result_string
        Else
            Return False
        End If

        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "SmtpPort", result_string)) = True Then
            SmtpPort = saveCastToInteger(result_string)

        Else
            Return False
        End If

        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "Pop3Port", result_string)) = True Then
            Pop3Port = saveCastToInteger(result_string)

        Else
            Return False
        End If

        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "NameFrom", result_string)) = True Then
            NameFrom = result_string
        Else
            Return False
        End If

        If checkResult(ReadProperty("mailserver.ini", "MAILSERVER", "From", result_string)) = True Then
            [From] = result_string
        Else
            Return False
        End If

        Return True
    End Function
    <STAThread>
    Sub Main()
        tim = New System.Timers.Timer
        tim.Enabled = False
        ' The first tick comes one second after start; TimerEvent then resets the interval so
        ' later ticks land near each full hour.
        tim.AutoReset = True
        tim.Interval = 1000
        AddHandler tim.Elapsed, AddressOf TimerEvent
        Console.WriteLine("DALDEMEX 2016 Reminder Deamon Version " & changeset.Version)
        Console.WriteLine("Lese Init Konfiguration...")

        ' A configuration failure is only logged, and startup still goes on to the database.
        If initCredentials() <> True Then
            Console.WriteLine("Fehler beim Lesen der Konfiguration...")
        Else
            Console.WriteLine("Konfiguration gelesen:")
            Console.WriteLine("UserName : " & UserName)
            Console.WriteLine("Password : ********")
            Console.WriteLine("SmtpHost : " & SmtpHost)
            Console.WriteLine("Pop3Host : " & Pop3Host)
            Console.WriteLine("SmtpPort : " & SmtpPort.ToString)
            Console.WriteLine("Pop3Port : " & Pop3Port.ToString)
            Console.WriteLine("NameFrom : " & NameFrom)
            Console.WriteLine("From     : " & [From])
        End If


        Console.WriteLine("Versuche Datenbankverbindung aufzubauen...")

        Dim dbconnection As String = ""

        ' The first line of dbconnection.ini is the connection string for sql.SQL.Init. Without
        ' the file Main returns before the timer is started.
        If IO.File.Exists("dbconnection.ini") Then
            Dim sr As New StreamReader("dbconnection.ini")
            dbconnection = sr.ReadLine
            sr.Close()
        Else
            Console.WriteLine("*** Error: db connection nicht gefunden ")
            Exit Sub
        End If

        sql.SQL.Init(dbconnection)

        Dim bdversion As String = sql.SQL.sqlReadBDVersion()
        Console.WriteLine("*** Verbunden mit DALDEMEX Datenbank Version " & bdversion)


        tim.Enabled = True
        tim.Start()

        ' Endless loop: fetch and process incoming mail, send due reminders, then sleep SleepTime
        ' seconds (5 by default, so 5000 ms).
        While True
            receive.getMails()
            reminder.doReminderTask()
            Thread.Sleep(globals.SleepTime * 1000)
        End While
    End Sub

    ''' <summary>
    ''' Sets the next interval to the whole minutes left in the hour, ignoring seconds, then sends
    ''' updates for the current hour. Started at 9:47, it runs doUpdate(9) at once, waits 13 x 60000
    ''' = 780000 ms and fires again around 10:00; after that the wait is 60 minutes.
    ''' </summary>
    Private Sub TimerEvent(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Dim jetzt As DateTime
        jetzt = Now
        Dim waitTime As ULong = 0
        Dim verbleibendeMinuten As Integer = 0
        'verbleibende Minuten ermitteln und Uhrzeit nehmen
        verbleibendeMinuten = 60 - jetzt.Minute
        waitTime = 60000 * verbleibendeMinuten
        tim.Interval = waitTime
        Console.WriteLine("*** TimerEvent: " & jetzt.ToShortTimeString)
        doUpdate(jetzt.Hour)
    End Sub

End Module
