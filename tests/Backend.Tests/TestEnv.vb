Imports System.Globalization
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Paths of the checkout, and fresh databases made from sql/daldemex.sql.</summary>
Public Module TestEnv
    Public ReadOnly Root As String = FindRoot()
    Public ReadOnly MailRoot As String = "/tmp/daldemex-mail"

    ''' <summary>
    ''' Climbs from the test binaries' folder until Backend.sln appears. The trailing slash is
    ''' trimmed first, because GetDirectoryName of a path ending in "/" returns that same folder.
    ''' </summary>
    Private Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "Backend.sln"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Public Function NewFolder() As String
        ' The N format gives 32 hex digits without hyphens, so each call makes a separate folder.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "daldemex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Makes daldemex.db in a new folder from the schema and returns its path.</summary>
    Public Function NewDatabase() As String
        Dim db As String = Path.Combine(NewFolder(), "daldemex.db")
        ' The whole schema script runs as one command, which SQLite executes statement by
        ' statement.
        Exec(db, File.ReadAllText(Path.Combine(Root, "sql", "daldemex.sql")))
        Return db
    End Function

    Public Sub Exec(ByVal db As String, ByVal sqlText As String)
        ' A new connection is opened per call and closed on exit, so the file is not held open
        ' between calls.
        Using con As New SqliteConnection("Data Source=" & db)
            con.Open()
            Using cmd As New SqliteCommand(sqlText, con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub UseGermanCulture()
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
    End Sub

    Public Function Iso(ByVal d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Module
