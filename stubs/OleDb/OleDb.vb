' Stand-in for OLE DB to SQL Server: Mono's System.Data.OleDb is not implemented and no SQL
' Server runs here. Compiled into sql.dll (in a separate assembly VB reports the types as
' ambiguous with System.Data's own), it hands on to SQLite through Mono.Data.Sqlite and turns the
' SQL Server SQL that the sql library sends into SQLite.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbException
        Inherits System.Runtime.InteropServices.ExternalException
        Public Sub New(ByVal message As String, ByVal errorCode As Integer, ByVal inner As Exception)
            MyBase.New(message, inner)
            HResult = errorCode
        End Sub
    End Class

    Public Class OleDbConnection
        Friend Inner As SqliteConnection
        Public Property ConnectionString As String

        ''' <summary>A database that can't be opened gives ErrorCode -2147467259 (0x80004005).</summary>
        Public Sub Open()
            Try
                Inner = New SqliteConnection(ConnectionString)
                Inner.Open()
            Catch ex As Exception
                Throw New OleDbException(ex.Message, -2147467259, ex)
            End Try
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly inner As New SqliteCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return inner.Parameters
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Return Run(Function(c) New OleDbDataReader(c.ExecuteReader()))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteScalar() As Object
            Return Run(Function(c) c.ExecuteScalar())
        End Function

        ''' <summary>A statement that SQLite rejects gives ErrorCode -2147217900 (0x80040E14).</summary>
        Private Function Run(Of T)(ByVal action As Func(Of SqliteCommand, T)) As T
            inner.Connection = Connection.Inner
            inner.CommandText = ToSqlite(CommandText)
            Try
                Return action(inner)
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, -2147217900, ex)
            End Try
        End Function

        ''' <summary>
        ''' Drops [DALDEMEX].[dbo]., reads CONVERT(DATETIME,'...',104|120) and, after a WHERE, quoted
        ''' dd.MM.yyyy dates as ISO text (other text stays as given), turns @@Identity into
        ''' last_insert_rowid() and SELECT TOP n into LIMIT n, and parts a number from a keyword that
        ''' follows it (101WHERE).
        ''' </summary>
        Friend Shared Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\[DALDEMEX\]\.\[dbo\]\.", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "CONVERT\s*\(\s*DATETIME\s*,\s*('(?:[^']|'')*')\s*,\s*(?:104|120)\s*\)", Function(m As Match) IsoDate(m.Groups(1).Value), RegexOptions.IgnoreCase)
            Dim limit As String = ""
            Dim afterWhere As Boolean = False
            Dim parts() As String = Regex.Split(sql, "('(?:[^']|'')*')")
            For i As Integer = 0 To parts.Length - 1
                If parts(i).StartsWith("'") Then
                    If afterWhere Then parts(i) = IsoDate(parts(i))
                Else
                    afterWhere = afterWhere OrElse Regex.IsMatch(parts(i), "\bWHERE\b", RegexOptions.IgnoreCase)
                    Dim top As Match = Regex.Match(parts(i), "\bTOP\s+(\d+)\s", RegexOptions.IgnoreCase)
                    If top.Success Then
                        limit = " LIMIT " & top.Groups(1).Value
                        parts(i) = parts(i).Remove(top.Index, top.Length)
                    End If
                    parts(i) = Regex.Replace(parts(i), "@@Identity", "last_insert_rowid()", RegexOptions.IgnoreCase)
                    parts(i) = Regex.Replace(parts(i), "\b(\d+)([A-Za-z_])", "$1 $2")
                End If
            Next
            Return String.Concat(parts) & limit
        End Function

        Private Shared Function IsoDate(ByVal literal As String) As String
            Dim d As Match = Regex.Match(literal, "^'(\d{1,2})\.(\d{1,2})\.(\d{4})(?: (\d{1,2}):(\d{2})(?::(\d{2}))?)?'$")
            If Not d.Success Then Return literal
            Dim value As New DateTime(CInt(d.Groups(3).Value), CInt(d.Groups(2).Value), CInt(d.Groups(1).Value), Val(d.Groups(4).Value), Val(d.Groups(5).Value), Val(d.Groups(6).Value))
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss") & "'"
        End Function
    End Class

    ''' <summary>
    ''' Reads all rows at once and closes the SQLite reader, so that a reader its caller leaves open
    ''' does not keep the database locked.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly rows As New List(Of Object())
        Private current As Integer = -1

        Friend Sub New(ByVal reader As SqliteDataReader)
            Using reader
                Do While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                Loop
            End Using
        End Sub

        Public Function Read() As Boolean
            current += 1
            Return current < rows.Count
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return rows.Count > 0
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return rows(current)(i)
            End Get
        End Property
    End Class
End Namespace
