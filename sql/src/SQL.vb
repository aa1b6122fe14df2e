' Wraps database access in shared methods of one class, all using OleDb connections built from the
' single string stored by Init. Domain methods for appointments, remedies, patients, insurers,
' counters and exchange files build SQL text by concatenation, quote text values through
' EscapeSql, and pass the text to a few generic runners. runSelectAtomicSql returns one value,
' runSelectSql one column, runSelectMultiColSql a column-major string matrix, and
' runUpdateAtomicSql or runUpdateAtomicSqlGetIDentity perform writes. Each runner opens its own
' connection per call and closes it in Finally, so no connection or transaction spans two calls.
' Errors inside a runner are not rethrown: it raises logEvent twice and DBError once, then returns
' a fallback (" ", Nothing, a partly filled matrix, False or 0) that callers test or convert.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports tools.tools
Public Class SQL

    ''' <summary>
    ''' Key passed to getConnectionString by the Termin, counter and exchange-reference methods;
    ''' like every other accepted key it resolves to sqlConnectionString.
    ''' </summary>
    Public Const DefaultConnection As String = "Ergosoft64"
    Public Shared ReadOnly sql_dll_Version As String = "3.4"

    ''' <summary>
    ''' Set by Init and Nothing until then; getConnectionString throws while it is Nothing, so Init
    ''' must run before any query method.
    ''' </summary>
    Public Shared sqlConnectionString As String = Nothing

    ' WICHTIG : sql.dll hängt an tools.dll !
    Public Shared zuzahlungTermingenau As Boolean = False

    Public Shared Sub DebgMsg(a As String, b As String)
    End Sub
    ''' <summary>
    ''' Raised by both runSelectMultiColSql overloads once per row read, with sender and e Nothing
    ''' and n the zero-based row index, so a handler can show load progress.
    ''' </summary>
    Public Shared Event LoadEvent(sender As Object, e As EventArgs, n As Integer)
    ''' <summary>
    ''' Raised only by log, with sender Nothing and a LogEventArgs carrying both strings.
    ''' </summary>
    Public Shared Event logEvent(ByVal sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised through DBErrorMessage from the catch block of each runner; handlers get the failing
    ''' SQL text, the runner's name, the exception text and an error code.
    ''' </summary>
    Public Shared Event DBError(sender As Object, e As ErrorEventArgs)

    ''' <summary>
    ''' Forwards the two strings to logEvent handlers; with no handler attached the call has no
    ''' effect, as RaiseEvent without handlers does nothing.
    ''' </summary>
    Public Shared Sub log(ByVal msg As String, ByVal msg1 As String)
        Dim E As New LogEventArgs()
        E.msg = msg
        E.msg1 = msg1
        RaiseEvent logEvent(Nothing, E)
    End Sub
    ''' <summary>
    ''' ErrCode starts at 1 for any exception and is replaced only when ex is an OleDbException with
    ''' one of the two ErrorCode values checked below. A FormatException, InvalidCastException or
    ''' IndexOutOfRangeException caught inside a runner therefore arrives with code 1.
    ''' </summary>
    Public Shared Sub DBErrorMessage(ByVal ex As Exception, sql As String, fName As String)
        Dim ex1 = TryCast(ex, OleDbException)
        Dim e As New ErrorEventArgs()
        e.funName = fName
        e.sqlCommand = sql
        e.ErrCode = 1
        e.exceptionText = ex.ToString
        If ex1 IsNot Nothing Then
            If ex1.ErrorCode = -2147217900 Then
                e.ErrCode = eSQLErrCodes.SQLErrorWrongSyntax   ' Syntaxfehler 80040e14
            End If
            If ex1.ErrorCode = -2147467259 Then
                e.ErrCode = eSQLErrCodes.SQLErrorNoConnection   ' kein zugriff auf sql server (server oder netzwerk nicht erreichbar, anderer wert bei networkprobem?
            End If
        End If

        RaiseEvent DBError(Nothing, e)
    End Sub
    ''' <summary>
    ''' Stores the connection string used for every database key together with the
    ''' zuzahlungTermingenau flag.
    ''' </summary>
    Public Shared Sub Init(ByVal a As String, zuzahlung As Boolean)
        sqlConnectionString = a
        zuzahlungTermingenau = zuzahlung
    End Sub
    ''' <summary>
    ''' Sets only the connection string; zuzahlungTermingenau keeps its current value.
    ''' </summary>
    Public Shared Sub Init(ByVal a As String)
        sqlConnectionString = a

    End Sub
    Public Shared Sub ReInitZuzahlung(ByVal zuzahlung As Boolean)
        zuzahlungTermingenau = zuzahlung

    End Sub
    Public Shared Sub MyOnChanged(caller As Object, e As SqlNotificationEventArgs)
    End Sub

    ''' <summary>
    ''' Returns DB_Version from the first row, or " " when the table is empty or the query fails.
    ''' </summary>
    Public Shared Function sqlReadBDVersion() As String
        Dim cmd As String
        cmd = "SELECT DB_Version FROM DB_Version"
        Return runSelectAtomicSql("BEHANDLUNG_64", cmd)
    End Function
    Public Shared Function sqlReadBDBuildscript() As String
        Dim cmd As String
        cmd = "SELECT DB_Buildscript FROM DB_Version"
        Return runSelectAtomicSql("BEHANDLUNG_64", cmd)
    End Function

    ''' <summary>
    ''' Text record for one Begleitschein row; InsertBegleitschein writes each of its fields,
    ''' including the number, date and count fields, as a quoted string literal.
    ''' </summary>
    Public Structure sBegleitschein
        Public IK_Kasse As String
        Public Name_Kasse As String
        Public Name_LE As String
        Public Vorname_LE As String
        Public PLZ_LE As String
        Public Ort_LE As String
        Public Strasse_LE As String
        Public IK_LE As String
        Public Rechnungsnummer As String
        Public Rechnungsdatum As String
        Public Anzahl_Anlagen As String
        Public Erzeugt As String
        Public Anrede_Adresse As String
        Public Name_Adresse As String
        Public Name2_Adresse As String
        Public Strasse_Adresse As String
        Public PLZ_Adresse As String
        Public Ort_Adresse As String
        Public PLZ_Postfach As String
        Public Nummer_Postfach As String
        Public DTAFile As String
        Public DTAPath As String
    End Structure

    ''' <summary>
    ''' col(i) and val(i) must stay paired by index, because insertIntoSql joins both arrays in the
    ''' same order. A field left Nothing is stored as '' (empty text), not NULL: EscapeSql passes
    ''' Nothing through and string + treats Nothing as empty. The identity returned by insertIntoSql
    ''' is discarded.
    ''' </summary>
    Public Shared Sub InsertBegleitschein(bs As sBegleitschein)
        ' An upper bound of 21 gives 22 slots, one per field. Adding a field means growing both
        ' arrays; if only one grows, insertIntoSql rejects the length mismatch.
        Dim col(21) As String
        Dim val(21) As String

        col(0) = "IK_Kasse"
        val(0) = "'" + EscapeSql(bs.IK_Kasse) + "'"
        col(1) = "Name_Kasse"
        val(1) = "'" + EscapeSql(bs.Name_Kasse) + "'"
        col(2) = "Name_LE"
        val(2) = "'" + EscapeSql(bs.Name_LE) + "'"
        col(3) = "Vorname_LE"
        val(3) = "'" + EscapeSql(bs.Vorname_LE) + "'"
        col(4) = "PLZ_LE"
        val(4) = "'" + EscapeSql(bs.PLZ_LE) + "'"
        col(5) = "Ort_LE"
        val(5) = "'" + EscapeSql(bs.Ort_LE) + "'"
        col(6) = "Strasse_LE"
        val(6) = "'" + EscapeSql(bs.Strasse_LE) + "'"
        col(7) = "IK_LE"
        val(7) = "'" + EscapeSql(bs.IK_LE) + "'"
        col(8) = "Rechnungsnummer"
        val(8) = "'" + EscapeSql(bs.Rechnungsnummer) + "'"
        col(9) = "Rechnungsdatum"
        val(9) = "'" + EscapeSql(bs.Rechnungsdatum) + "'"
        col(10) = "Anzahl_Anlagen"
        val(10) = "'" + EscapeSql(bs.Anzahl_Anlagen) + "'"
        col(11) = "Anrede_Adresse"
        val(11) = "'" + EscapeSql(bs.Anrede_Adresse) + "'"
        col(12) = "Name_Adresse"
        val(12) = "'" + EscapeSql(bs.Name_Adresse) + "'"
        col(13) = "Name2_Adresse"
        val(13) = "'" + EscapeSql(bs.Name2_Adresse) + "'"
        col(14) = "Strasse_Adresse"
        val(14) = "'" + EscapeSql(bs.Strasse_Adresse) + "'"
        col(15) = "PLZ_Adresse"
        val(15) = "'" + EscapeSql(bs.PLZ_Adresse) + "'"
        col(16) = "Ort_Adresse"
        val(16) = "'" + EscapeSql(bs.Ort_Adresse) + "'"
        ' Only col and val have to agree on order, not the structure, which is why Erzeugt sits at
        ' index 17.
        col(17) = "Erzeugt"
        val(17) = "'" + EscapeSql(bs.Erzeugt) + "'"
        col(18) = "PLZ_Postfach"
        val(18) = "'" + EscapeSql(bs.PLZ_Postfach) + "'"
        col(19) = "Nummer_Postfach"
        val(19) = "'" + EscapeSql(bs.Nummer_Postfach) + "'"
        col(20) = "DTAFile"
        val(20) = "'" + EscapeSql(bs.DTAFile) + "'"
        col(21) = "DTAPath"
        val(21) = "'" + EscapeSql(bs.DTAPath) + "'"
        insertIntoSql(DefaultConnection, "[DALDEMEX].[dbo].[Begleitschein]", col, val)
    End Sub

#Region "Connectionstring and generic calls"
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal, e.g. it's becomes
    ''' it''s. Callers must still add the surrounding quotes. Nothing is returned unchanged, and
    ''' later concatenation turns it into empty text.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Public Shared Function getConnectionString(ByVal dbName As String) As String
        Dim retValue As String = "NOTHING"
        ' Init must run first. Every known name maps to the same connection string, so tables not
        ' prefixed with [DALDEMEX].[dbo] resolve in that connection's default database. Unknown names
        ' yield the text "NOTHING", not a usable connection string.
        If sqlConnectionString Is Nothing Then Throw New Exception("SQL:ConnectionStringNotSet")
        Select Case dbName
            Case DefaultConnection
                retValue = sqlConnectionString
            Case "Ergosoft32"
                retValue = sqlConnectionString
            Case "ERGO_32"
                retValue = sqlConnectionString
            Case "BEHANDLUNG_64"
                retValue = sqlConnectionString
            Case "Jalnevan64"
                retValue = sqlConnectionString
        End Select
        Return retValue
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text and ignores further rows and columns. The
    ''' result is " " (one space) when no row comes back or an error occurs inside the Try; a
    ''' database NULL gives "" because DBNull.ToString returns an empty string. Callers that pass
    ''' the result to Convert.ToInt32 or similar must expect " " to fail.
    ''' </summary>
    Public Shared Function runSelectAtomicSql(dbname As String, Sqlcmd As String) As String
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim undef As String = " "
        Dim dr As OleDbDataReader
        ' Runs before the Try, so a missing Init sends the SQL:ConnectionStringNotSet exception
        ' straight to the caller instead of logging it; the other runners do the same.
        con.ConnectionString = getConnectionString(dbname)
        cmd.Connection = con
        Try
            con.Open()
            cmd.CommandText = Sqlcmd
            dr = cmd.ExecuteReader()
            ' Read comes before HasRows. With rows it positions on the first one; without rows
            ' HasRows is False and undef stays " ".
            dr.Read()
            If dr.HasRows Then
                undef = dr(0).ToString()
            End If
        Catch ex As Exception
            log("sql", ex.ToString)
            log("sql-Information sqlCommand:", Sqlcmd)
            DBErrorMessage(ex, Sqlcmd, "runSelectAtomicSql")
        Finally
            con.Close()
        End Try

        Return undef
    End Function
    ''' <summary>
    ''' Collects the first column of every row into a string array. Returns Nothing when the query
    ''' yields no rows or fails before the first row; a later failure returns the rows read so far.
    ''' ReDim Preserve copies the array once per row, so the cost grows with the square of the row
    ''' count.
    ''' </summary>
    Public Shared Function runSelectSql(dbname As String, Sqlcmd As String) As String()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader
        Dim undef As String() = Nothing
        Dim index As Integer = 0
        con.ConnectionString = getConnectionString(dbname)
        cmd.Connection = con
        Try
            con.Open()
            cmd.CommandText = Sqlcmd
            dr = cmd.ExecuteReader()
            Do While dr.Read()
                ReDim Preserve undef(index)
                undef(index) = dr(0).ToString()
                index += 1
            Loop
        Catch ex As Exception
            log("sql", ex.ToString)
            log("sql-Information sqlCommand:", Sqlcmd)
            DBErrorMessage(ex, Sqlcmd, "runSelectSql")
        Finally
            con.Close()
        End Try
        Return undef
    End Function

    ''' <summary>
    ''' Joins two equally long arrays element by element with a space, e.g. {"a","b"} and {"x","y"}
    ''' give {"a x","b y"}. Returns Nothing if either array is Nothing or the lengths differ;
    ''' neither argument is changed despite ByRef.
    ''' </summary>
    Public Shared Function arrayMerge(ByRef array1() As String, ByRef array2() As String) As String()
        Dim value1 As String
        Dim index As Integer = 0
        Dim fullarray() As String = Nothing
        If array1 Is Nothing Or array2 Is Nothing Then Return Nothing

        If array1.Length <> array2.Length Then Return Nothing
        Try
            ' For two empty arrays ReDim gives an empty array and writing index 0 throws. The
            ' catch only logs, the loop does not run, and an empty array is returned.
            ReDim fullarray(array1.Length - 1)
            fullarray(0) = " "
        Catch ex As Exception
            log("sql", ex.ToString)
        End Try

        For Each value1 In array1
            fullarray(index) = array1(index) + " " + array2(index)
            index = index + 1
        Next
        Return fullarray
    End Function
    ''' <summary>
    ''' Returns a column-major matrix: the first index is the column (0 to r - 1) and the second the
    ''' row, so undef(i, n) is column i of row n. The first dimension has r + 1 slots and slot r is
    ''' never filled. With no rows the matrix stays (r, 0) with all cells Nothing, which
    ''' getAnzahlDatensaetze counts as 0. After an error the rows read so far are returned.
    ''' </summary>
    Public Shared Function runSelectMultiColSql(dbname As String, Sqlcmd As String, ByVal r As Integer) As String(,)
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader
        Dim index As Integer = 0
        Dim i As Integer
        Dim undef(r, 0) As String
        con.ConnectionString = getConnectionString(dbname)
        cmd.Connection = con
        Try
            con.Open()
            cmd.CommandText = Sqlcmd
            dr = cmd.ExecuteReader()
            Do While dr.Read()
                ' ReDim Preserve can resize only the last dimension, which is why rows run along
                ' the second index; each row copies the whole matrix.
                ReDim Preserve undef(r, index)
                For i = 0 To r - 1
                    ' Convert.ToString turns a database NULL into "". r must not exceed the number
                    ' of selected columns: dr(i) past the end throws and ends the read through the
                    ' catch block.
                    undef(i, index) = Convert.ToString(dr(i))
                Next
                RaiseEvent LoadEvent(Nothing, Nothing, index)
                index += 1
            Loop
        Catch ex As Exception
            log("sql", ex.ToString)
            log("sql-Information sqlCommand:", Sqlcmd)
            DBErrorMessage(ex, Sqlcmd, "runSelectMultiColSql")
        Finally
            con.Close()
        End Try
        Return undef
    End Function

    ''' <summary>
    ''' Same layout as the overload above, but preallocated with size + 1 row slots, so rows are not
    ''' copied. Callers pass a COUNT(*) result as size, which leaves the last slot empty: size 3
    ''' gives slots 0 to 3, and slot 3 stays Nothing when three rows arrive. If more than size + 1
    ''' rows arrive, the write past the bound throws IndexOutOfRangeException, which is logged and
    ''' reported, and the rows already read are returned.
    ''' </summary>
    Public Shared Function runSelectMultiColSql(dbname As String, Sqlcmd As String, ByVal r As Integer, ByVal size As Integer) As String(,)
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader
        Dim index As Integer = 0
        Dim i As Integer
        Dim undef(r, size) As String

        con.ConnectionString = getConnectionString(dbname)
        cmd.Connection = con
        Try
            con.Open()
            cmd.CommandText = Sqlcmd
            dr = cmd.ExecuteReader()
            Do While dr.Read()
                For i = 0 To r - 1
                    undef(i, index) = Convert.ToString(dr(i))
                Next
                RaiseEvent LoadEvent(Nothing, Nothing, index)
                index += 1
            Loop
        Catch ex As Exception
            log("sql", ex.ToString)
            log("sql-Information sqlCommand:", Sqlcmd)
            DBErrorMessage(ex, Sqlcmd, "runSelectMultiColSql")
        Finally
            con.Close()
        End Try
        Return undef
    End Function

    ''' <summary>
    ''' Counts row slots in a matrix from runSelectMultiColSql. Total length divided by the first
    ''' dimension's size gives the slot count: r = 4 with three rows read gives bounds (4, 2), 15
    ''' cells, and 15 / 5 = 3. One slot could mean one row or none, so checkSingleDataset decides.
    ''' For the preallocated overload the count includes the spare slot.
    ''' </summary>
    Public Shared Function getAnzahlDatensaetze(ByVal s(,) As String)
        Dim nUpperBndRows As Integer = s.GetUpperBound(0)
        Dim nUpperBndCols As Integer = s.Length / (nUpperBndRows + 1)
        Dim result As Integer
        result = nUpperBndCols
        If result = 1 Then
            result = checkSingleDataset(s)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns 1 if any filled column of row slot 0 holds non-empty text, else 0. The loop stops
    ''' one before the upper bound because slot r of the first dimension is never written. Comparing
    ''' with &lt;&gt; Nothing treats Nothing and "" alike, so a row whose columns are all NULL or
    ''' empty counts as no row.
    ''' </summary>
    Public Shared Function checkSingleDataset(ByVal s(,) As String) As Integer
        Dim i As Integer
        Dim result As Integer = 0
        For i = 0 To s.GetUpperBound(0) - 1
            If s(i, 0) <> Nothing Then
                result = 1
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Copies row ds of the column-major matrix into a flat array with r + 1 entries; the last
    ''' entry is the never-filled slot and stays Nothing. A ds beyond the row bound throws
    ''' IndexOutOfRangeException here. The first runSelectMultiColSql overload always has slot 0, so
    ''' an empty result gives an array of Nothing.
    ''' </summary>
    Public Shared Function getDatensatz(ByVal s(,) As String, ds As Integer) As String()
        Dim j As Integer = s.GetUpperBound(0)
        Dim i As Integer
        Dim d(j) As String
        For i = 0 To j
            d(i) = s(i, ds)
        Next i
        Return d
    End Function

#End Region


#Region "Generelle insert/Update Funktionen"
    ''' <summary>
    ''' Builds INSERT INTO table(c1,c2,...) VALUES (v1,v2,...) and returns the new identity from
    ''' runUpdateAtomicSqlGetIDentity. values must already be SQL literals, quoted and escaped by
    ''' the caller, because they are pasted in unchanged: colls {"A","B"} and values {"'x'","1"}
    ''' give INSERT INTO T(A,B) VALUES ('x',1). A length mismatch shows a message box and returns 0
    ''' without touching the database, the same 0 that a failed insert returns.
    ''' </summary>
    Public Shared Function insertIntoSql(ByVal dbName As String, ByVal table As String, ByVal colls() As String, ByVal values() As String) As Integer
        Dim i As Integer = 0
        Dim str As String

        If colls.Length <> values.Length Then
            MsgBox("Assertion bei insertIntoSQL, Längen sind unterschiedlich", , "Assertion")
            Return 0
        End If

        str = "INSERT INTO " + table + "("
        For i = 0 To colls.Length - 1
            ' The last element gets no trailing comma.
            If i < (colls.Length - 1) Then
                str = str + colls(i) + ","
            Else
                str = str + colls(i)
            End If
        Next
        str = str + ") VALUES ("
        For i = 0 To values.Length - 1
            If i < (colls.Length - 1) Then
                str = str + values(i) + ","
            Else
                str = str + values(i)
            End If
        Next
        str = str + ")"
        Return runUpdateAtomicSqlGetIDentity(dbName, str)

    End Function

    ''' <summary>
    ''' Returns False when the statement fails, after logging it and raising DBError.
    ''' </summary>
    Public Shared Function runUpdateAtomicSql(dbname As String, Sqlcmd As String) As Boolean
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader

        con.ConnectionString = getConnectionString(dbname)
        cmd.Connection = con
        Try
            con.Open()
            cmd.CommandText = Sqlcmd
            ' ExecuteReader also runs statements that return no rows. True only means no exception
            ' occurred, not that a row changed; an UPDATE matching nothing still returns True.
            dr = cmd.ExecuteReader()
        Catch ex As Exception
            log("sql", ex.ToString)
            log("sql-Information sqlCommand:", Sqlcmd)
            DBErrorMessage(ex, Sqlcmd, "runUpdateAtomicSql")
            Return False
        Finally
            con.Close()
        End Try
        Return True
    End Function
    Public Shared Function runUpdateAtomicSqlGetIDentity(ByVal dbname As String, ByVal Sqlcmd As String) As Integer
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim idx As Integer

        con.ConnectionString = getConnectionString(dbname)
        cmd.Connection = con
        Try
            con.Open()
            cmd.CommandText = Sqlcmd
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            cmd.CommandText = "SELECT @@Identity "
            ' @@Identity is the last identity created in the session, which includes one produced
            ' by a trigger on another table.
            idx = CType(cmd.ExecuteScalar(), Integer)
        Catch ex As Exception
            log("sql", ex.ToString)
            log("sql-Information sqlCommand:", Sqlcmd)
            DBErrorMessage(ex, Sqlcmd, "runUpdateAtomicSqlGetIDentity")
        Finally
            con.Close()
        End Try
        Return idx
    End Function

#End Region

#Region "Heilmittelverordnungsverwaltung"
#Region "Termindaten"
    ''' <summary>
    ''' Follows three lookups: Heilmittel IDX to its Behandlung_IDX, that to the patient number in
    ''' Behandlungen_ERGO_64, and that to the names in Patienten, returned as "Vorname Nachname".
    ''' The first two results go through Convert.ToInt32, so if either lookup finds no row its " "
    ''' result throws FormatException out of this method. A missing patient row gives " ".
    ''' </summary>
    Public Shared Function LoadPatientNameForTerminBehaIDX(ByVal BehaIDX As Integer) As String
        Dim IBehaIDX As Integer
        Dim IPatientId As Integer
        Dim SqlCmd As String
        Dim sResult As String
        Dim undef(,) As String
        SqlCmd = "SELECT Behandlung_IDX FROM Heilmittel WHERE IDX = " + Convert.ToString(BehaIDX)
        IBehaIDX = Convert.ToInt32(runSelectAtomicSql("BEHANDLUNG_64", SqlCmd))
        SqlCmd = "SELECT Patient FROM Behandlungen_ERGO_64 WHERE IDX = " + Convert.ToString(IBehaIDX)
        IPatientId = Convert.ToInt32(runSelectAtomicSql("BEHANDLUNG_64", SqlCmd))

        SqlCmd = "SELECT Vorname, Nachname FROM Patienten WHERE Satz_Nr = " + Convert.ToString(IPatientId)
        undef = runSelectMultiColSql("ERGO_32", SqlCmd, 2)
        ' Column-major result: undef(0, 0) is Vorname and undef(1, 0) Nachname of the first row.
        sResult = undef(0, 0) + " " + undef(1, 0)
        Return sResult
    End Function
    ''' <summary>
    ''' Resolves the user's first name in Benutzer to its lfdnr, counts that therapist's Termin rows
    ''' to size the matrix, then loads 14 columns per appointment without HMVTyp.
    ''' </summary>
    Public Shared Function LoadTermineForUser(ByVal user As String) As String(,)
        Dim SqlCmd As String
        Dim ITherapeutIDX As Integer
        Dim termine As String(,)
        Dim tSize As Integer

#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "Integer".
        SqlCmd = "SELECT lfdnr FROM Benutzer WHERE Vorname = '" + EscapeSql(Convert.ToString(user)) + "'"
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "Integer".
        ' If several Benutzer rows share the first name, only the first row's lfdnr is used; the
        ' converted number is pasted unquoted into both following queries.
        ITherapeutIDX = saveCastToInteger(runSelectAtomicSql("Ergosoft32", SqlCmd))

        SqlCmd = "SELECT COUNT(*) FROM [DALDEMEX].[dbo].[Termin] where Therapeut = " + ITherapeutIDX.ToString
        tSize = saveCastToInteger(runSelectAtomicSql(DefaultConnection, SqlCmd))

        SqlCmd = "SELECT [IDX],[Therapeut],[Datum],[Uhrzeit],[Behandlung_IDX],[Behandlung_2],[Bemerkung],[Zugeordnet],[Patient],[Subject],[Text],[Kategorie],[Standort],[Resource] FROM Termin WHERE Therapeut = " + Convert.ToString(ITherapeutIDX)

        ' tSize rows fit, with the slot at index tSize left Nothing.
        termine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 14, tSize)
        Return termine

    End Function
    ''' <summary>
    ''' Same three steps, restricted to a date window and loading 15 columns including HMVTyp. Both
    ''' bounds are formatted as day.month.year and parsed with CONVERT style 104, so they fall on
    ''' midnight. Datum must lie after the start of von's day and Uhrzeit, which holds the end time
    ''' written by InsertTermin, before the start of bis's day, so appointments ending on bis's day
    ''' are left out. The COUNT uses the same filter so that tSize matches the select.
    ''' </summary>
    Public Shared Function LoadTermineForUser(ByVal user As String, ByVal von As Date, ByVal bis As Date) As String(,)
        Dim SqlCmd As String
        Dim ITherapeutIDX As Integer
        Dim termine As String(,)
        Dim tSize As Integer

#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "Integer".
        SqlCmd = "SELECT lfdnr FROM Benutzer WHERE Vorname = '" + EscapeSql(Convert.ToString(user)) + "'"
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "Integer".
        ITherapeutIDX = saveCastToInteger(runSelectAtomicSql("Ergosoft32", SqlCmd))

        SqlCmd = "SELECT COUNT(*) FROM [DALDEMEX].[dbo].[Termin] where Therapeut = " + ITherapeutIDX.ToString + " and Datum > CONVERT(DATETIME,'" + von.ToString("dd.MM.yyyy") + "', 104) and Uhrzeit < CONVERT(DATETIME,'" + bis.ToString("dd.MM.yyyy") + "', 104)"
        tSize = saveCastToInteger(runSelectAtomicSql(DefaultConnection, SqlCmd))

        SqlCmd = "SELECT [IDX],[Therapeut],[Datum],[Uhrzeit],[Behandlung_IDX],[Behandlung_2],[Bemerkung],[Zugeordnet],[Patient],[Subject],[Text],[Kategorie],[Standort],[Resource],[HMVTyp] FROM Termin WHERE Therapeut = " + Convert.ToString(ITherapeutIDX) + " and Datum > CONVERT(DATETIME,'" + von.ToString("dd.MM.yyyy") + "', 104) and Uhrzeit < CONVERT(DATETIME,'" + bis.ToString("dd.MM.yyyy") + "', 104)"

        termine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 15, tSize)
        Return termine

    End Function
    ''' <summary>
    ''' Adds Standort = standort to both the COUNT and the select. The two WHERE clauses must stay
    ''' identical, or tSize no longer bounds the rows read.
    ''' </summary>
    Public Shared Function LoadTermineForUser(ByVal user As String, ByVal von As Date, ByVal bis As Date, ByVal standort As Integer) As String(,)
        Dim SqlCmd As String
        Dim ITherapeutIDX As Integer
        Dim termine As String(,)
        Dim tSize As Integer

#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "Integer".
        SqlCmd = "SELECT lfdnr FROM Benutzer WHERE Vorname = '" + EscapeSql(Convert.ToString(user)) + "'"
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "Integer".
        ITherapeutIDX = saveCastToInteger(runSelectAtomicSql("Ergosoft32", SqlCmd))

        SqlCmd = "SELECT COUNT(*) FROM [DALDEMEX].[dbo].[Termin] where Standort = " + standort.ToString + " and Therapeut = " + ITherapeutIDX.ToString + " and Datum > CONVERT(DATETIME,'" + von.ToString("dd.MM.yyyy") + "', 104) and Uhrzeit < CONVERT(DATETIME,'" + bis.ToString("dd.MM.yyyy") + "', 104)"
        tSize = saveCastToInteger(runSelectAtomicSql(DefaultConnection, SqlCmd))

        SqlCmd = "SELECT [IDX],[Therapeut],[Datum],[Uhrzeit],[Behandlung_IDX],[Behandlung_2],[Bemerkung],[Zugeordnet],[Patient],[Subject],[Text],[Kategorie],[Standort],[Resource],[HMVTyp] FROM Termin WHERE Standort = " + standort.ToString + " and Therapeut = " + Convert.ToString(ITherapeutIDX) + " and Datum > CONVERT(DATETIME,'" + von.ToString("dd.MM.yyyy") + "', 104) and Uhrzeit < CONVERT(DATETIME,'" + bis.ToString("dd.MM.yyyy") + "', 104)"

        termine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 15, tSize)
        Return termine
    End Function
    ''' <summary>
    ''' Takes the therapist number directly, skips the COUNT and uses the growing overload of
    ''' runSelectMultiColSql, returning 12 columns without Standort, Resource or HMVTyp.
    ''' </summary>
    Public Shared Function LoadTermineForUser(ByVal userId As Integer, ByVal von As Date, ByVal bis As Date) As String(,)
        Dim SqlCmd As String
        Dim termine As String(,)
        SqlCmd = "SELECT  [IDX], [Therapeut], [Datum], [Uhrzeit], [Behandlung_IDX], [Behandlung_2], [Bemerkung], [Zugeordnet], [Patient], [Subject], [Text], [Kategorie] FROM Termin WHERE Therapeut = " + Convert.ToString(userId) + " and Datum >CONVERT(DATETIME,'" + von.ToString("dd.MM.yyyy") + "', 104) and Uhrzeit < CONVERT(DATETIME,'" + bis.ToString("dd.MM.yyyy") + "', 104)"
        termine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 12)
        Return termine
    End Function
    ''' <summary>
    ''' von and bis go as text straight into CONVERT style 104, so callers must supply them in
    ''' day.month.year form. Returns 13 columns, adding Standort.
    ''' </summary>
    Public Shared Function LoadTermineForUserTime(ByVal userId As Integer, ByVal von As String, ByVal bis As String) As String(,)
        Dim SqlCmd As String
        Dim termine As String(,)
        SqlCmd = "SELECT  [IDX], [Therapeut], [Datum], [Uhrzeit], [Behandlung_IDX], [Behandlung_2], [Bemerkung], [Zugeordnet], [Patient], [Subject], [Text], [Kategorie],[Standort] FROM Termin WHERE Therapeut = " + Convert.ToString(userId) + " and Datum >CONVERT(DATETIME,'" + EscapeSql(von) + "', 104) and Uhrzeit < CONVERT(DATETIME,'" + EscapeSql(bis) + "', 104)"
        termine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 13)
        Return termine
    End Function

    ''' <summary>
    ''' userId is compared with the Patient column. The result has the same 12 columns and the same
    ''' midnight-bounded window as the therapist overload.
    ''' </summary>
    Public Shared Function LoadTermineForPatient(ByVal userId As Integer, ByVal von As Date, ByVal bis As Date) As String(,)
        Dim SqlCmd As String
        Dim termine As String(,)
        SqlCmd = "SELECT  [IDX], [Therapeut], [Datum], [Uhrzeit], [Behandlung_IDX], [Behandlung_2], [Bemerkung], [Zugeordnet], [Patient], [Subject], [Text], [Kategorie] FROM Termin WHERE Patient = " + Convert.ToString(userId) + " and Datum >CONVERT(DATETIME,'" + von.ToString("dd.MM.yyyy") + "', 104) and Uhrzeit < CONVERT(DATETIME,'" + bis.ToString("dd.MM.yyyy") + "', 104)"
        termine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 12)
        Return termine
    End Function
    ''' <summary>
    ''' Convert.ToBoolean accepts "True" or "False" text as produced for a bit column. A missing row
    ''' (" "), a NULL ("") or any other text throws inside the Try and yields False, so "not found"
    ''' and "not assigned" give the same result.
    ''' </summary>
    Public Shared Function isTerminZugeordnet(IDX As Integer) As Boolean
        Dim SqlCmd As String
        Dim termin As String
        Dim result As Boolean
        SqlCmd = "SELECT  [Zugeordnet] FROM Termin WHERE IDX = " + IDX.ToString
        termin = runSelectAtomicSql(DefaultConnection, SqlCmd)
        Try
            result = Convert.ToBoolean(termin)
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the Vorname for an lfdnr, or " " when none matches; LoadTermineForUser does the
    ''' reverse lookup.
    ''' </summary>
    Public Shared Function LoadUserFromIDX(idx As Integer) As String
        Dim SqlCmd As String
        SqlCmd = "SELECT Vorname FROM Benutzer WHERE lfdnr = " + Convert.ToString(idx)
        Return runSelectAtomicSql("Ergosoft32", SqlCmd)
    End Function
    ''' <summary>
    ''' Reads only the first 26 columns of SELECT *. If Benutzer has fewer, dr(i) throws and the
    ''' read stops through the error path. The returned array has 27 entries, the last always
    ''' Nothing.
    ''' </summary>
    Public Shared Function LoadUserDataFromIDX(idx As Integer) As String()
        Dim SqlCmd As String
        SqlCmd = "SELECT * FROM Benutzer WHERE lfdnr = " + Convert.ToString(idx)
        Return getDatensatz(runSelectMultiColSql("ERGO_32", SqlCmd, 26), 0)
    End Function
#End Region

#Region "Startparameter"
    ''' <summary>
    ''' Returns the eight rate columns of the first Verguetungssaetze_Neu row whose Position
    ''' matches, in the order AOK, VDAK, Sonstige, Sonstige_1 to _3, Privat_1, Privat_2, plus a
    ''' ninth entry that is always Nothing. No match gives nine Nothing entries.
    ''' </summary>
    Public Shared Function LoadAbrechnungssatz(Leistung As String) As String()
        Dim SqlCmd As String
        Dim erg() As String
        Dim undef(,) As String
        SqlCmd = "SELECT  [AOK],[VDAK],[Sonstige],[Sonstige_1],[Sonstige_2],[Sonstige_3],[Privat_1],[Privat_2] FROM Verguetungssaetze_Neu WHERE [Position] = '" + EscapeSql(Leistung) + "'"
        undef = runSelectMultiColSql("ERGO_32", SqlCmd, 8)
        erg = getDatensatz(undef, 0)
        Return erg
    End Function
    ''' <summary>
    ''' Returns " " when the Position is unknown.
    ''' </summary>
    Public Shared Function LoadSelbstbeteiligung(Leistung As String) As String
        Dim SqlCmd As String
        SqlCmd = "SELECT Selbstbeteiligung FROM Verguetungssaetze_Neu WHERE [Position] = '" + EscapeSql(Leistung) + "'"
        Return runSelectAtomicSql("ERGO_32", SqlCmd)
    End Function

    Public Shared Function LoadAbrechnungssatzLeitungsbeschreibung(Leistung As String) As String
        Dim SqlCmd As String
        SqlCmd = "SELECT [Leistung] FROM [DALDEMEX].[dbo].[Verguetungssaetze_Neu] Where Position = '" + EscapeSql(Leistung) + "'"
        ' Assigning to the function name sets the value returned at End Function.
        LoadAbrechnungssatzLeitungsbeschreibung = runSelectAtomicSql("Ergosoft32", SqlCmd)
    End Function
    ''' <summary>
    ''' Looks up the patient's Kasse, then that insurer's Saetze in Krankenkassen, and returns
    ''' Saetze minus one, e.g. a stored 3 gives 2. A missing patient or insurer, or a NULL or
    ''' non-numeric Saetze, makes CDbl throw and gives 0, the same result as a stored 1.
    ''' </summary>
    Public Shared Function LoadVSatzForPatientNo(patient As Integer) As Integer
        Dim undef As String
        Dim SqlCmd As String
        Dim VstzNrI As Integer
        SqlCmd = "SELECT Mitgliedsnr FROM Patienten Where Satz_Nr = " + Convert.ToString(patient)
        undef = runSelectAtomicSql("ERGO_32", SqlCmd)
        SqlCmd = "SELECT Kasse FROM Patienten Where Satz_Nr = " + Convert.ToString(patient)
        undef = runSelectAtomicSql("ERGO_32", SqlCmd)
        SqlCmd = "SELECT Saetze FROM Krankenkassen Where Kassennr = '" + EscapeSql(undef) + "'"
        undef = runSelectAtomicSql("ERGO_32", SqlCmd)
        Try
            VstzNrI = Convert.ToInt32(CDbl(undef) - 1.0)
        Catch ex As Exception
            VstzNrI = 0
        End Try

        Return VstzNrI
    End Function
#End Region

#Region "Datenaustausch"
    ''' <summary>
    ''' Returns the stored exchange reference for a sender/receiver pair padded to at least five
    ''' digits: 42 gives "00042" and 123456 stays "123456". When no row exists, one is inserted with
    ''' reference 0 and "00000" is returned. The value is only read here; SetDatenaustauschreferenz
    ''' writes a new one.
    ''' </summary>
    Public Shared Function GetDatenaustauschreferenz(ByVal Sender As String, ByVal Empfaenger As String) As String
        Dim DBIx As String
        Dim SqlCmd As String
        Dim Ret As Integer

        SqlCmd = "SELECT [Datenaustauschreferenz] " _
        + " FROM [DALDEMEX].[dbo].[Datenaustausch] where Absender = '" + EscapeSql(Sender) + "' and Empfaenger = '" + EscapeSql(Empfaenger) + "'"
        DBIx = runSelectAtomicSql(DefaultConnection, SqlCmd)
        ' runSelectAtomicSql gives " " for a missing row and "" for a NULL column, and both take
        ' this branch.
        If (DBIx Is Nothing) Or (DBIx = " ") Or (DBIx = "") Then
            SqlCmd = "INSERT INTO  [DALDEMEX].[dbo].[Datenaustausch] (Absender,Empfaenger,Datenaustauschreferenz) VALUES ('" + EscapeSql(Sender) + "','" + EscapeSql(Empfaenger) + "',0 )"
            runUpdateAtomicSql(DefaultConnection, SqlCmd)
        End If

        Try
            ' Convert.ToInt32 fails on " " or "", so a freshly inserted pair yields 0.
            Ret = Convert.ToInt32(DBIx)
        Catch ex As Exception
            Ret = 0
        End Try

        Return Ret.ToString("D5")
    End Function
    ''' <summary>
    ''' Overwrites the reference in every row of the pair. A pair with no row stays without one,
    ''' because UPDATE does not insert.
    ''' </summary>
    Public Shared Sub SetDatenaustauschreferenz(ByVal Sender As String, ByVal Empfaenger As String, ByVal Ref As Integer)
        Dim SqlCmd As String

        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Datenaustausch] SET [Datenaustauschreferenz] = " + Ref.ToString + " where Absender = '" + EscapeSql(Sender) + "' and Empfaenger = '" + EscapeSql(Empfaenger) + "'"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    ''' <summary>
    ''' Removes all rows of the pair, so the next GetDatenaustauschreferenz inserts a new row and
    ''' returns "00000".
    ''' </summary>
    Public Shared Sub DeleteDatenaustauschreferenz(ByVal Sender As String, ByVal Empfaenger As String)
        Dim SqlCmd As String

        SqlCmd = "DELETE FROM [DALDEMEX].[dbo].[Datenaustausch]  where Absender = '" + EscapeSql(Sender) + "' and Empfaenger = '" + EscapeSql(Empfaenger) + "'"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)

    End Sub

    ''' <summary>
    ''' Reads the File_ID counter from Startparameter; a missing row, a NULL or a non-integer value
    ''' gives 0. Reading does not advance the counter: SetFileID stores a new value and ResetFileID
    ''' sets it to 0.
    ''' </summary>
    Public Shared Function GetFileID() As Integer
        Dim Ret As Integer = 0
        Dim DBIx As String
        Dim SqlCmd As String

        SqlCmd = "SELECT [Parameter_Value] " _
                + "FROM [DALDEMEX].[dbo].[Startparameter] where Parameter_Name = 'File_ID'"
        DBIx = runSelectAtomicSql(DefaultConnection, SqlCmd)

        Try
            Ret = Convert.ToInt32(DBIx)
        Catch ex As Exception
            Ret = 0
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Writes id as a numeric literal into the File_ID row.
    ''' </summary>
    Public Shared Sub SetFileID(ByVal id As Integer)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Startparameter] SET Parameter_Value = " _
            + id.ToString + "WHERE Parameter_Name = 'File_ID'"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)

    End Sub
    Public Shared Sub ResetFileID()
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Startparameter] SET Parameter_Value = 0 WHERE Parameter_Name = 'File_ID'"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)

    End Sub
    ''' <summary>
    ''' Same pattern as GetFileID, for the Beleg_ID counter that SetBelegID and ResetBelegID write.
    ''' </summary>
    Public Shared Function GetBelegID() As Integer
        Dim Ret As Integer = 0
        Dim DBIx As String
        Dim SqlCmd As String

        SqlCmd = "SELECT [Parameter_Value] " _
                + "FROM [DALDEMEX].[dbo].[Startparameter] where Parameter_Name = 'Beleg_ID'"
        DBIx = runSelectAtomicSql(DefaultConnection, SqlCmd)

        Try
            Ret = Convert.ToInt32(DBIx)
        Catch ex As Exception
            Ret = 0
        End Try
        Return Ret
    End Function
    Public Shared Sub SetBelegID(ByVal id As Integer)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Startparameter] SET Parameter_Value = " _
            + id.ToString + "WHERE Parameter_Name = 'Beleg_ID'"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)

    End Sub
    Public Shared Sub ResetBelegID()
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Startparameter] SET Parameter_Value = 0 WHERE Parameter_Name = 'Beleg_ID'"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)

    End Sub
    ''' <summary>
    ''' Records a file path for a Verordnung. Repeated calls add more rows for the same Verordnung,
    ''' and ReadDTAFile returns whichever the reader yields first.
    ''' </summary>
    Public Shared Sub InsertDTAFile(ByVal Verordnung As String, ByVal FileURL As String)
        Dim SqlCmd As String
        SqlCmd = "INSERT INTO  [DALDEMEX].[dbo].[DTAFile] (Verordnung,PathFile) VALUES ( '" + EscapeSql(Verordnung) + "','" + EscapeSql(FileURL) + "')"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub
    ''' <summary>
    ''' RechngsNr must not be Nothing: calling ToString on it throws before any SQL runs, unlike the
    ''' other two parameters.
    ''' </summary>
    Public Shared Sub InsertDTAFile(ByVal Verordnung As String, ByVal FileURL As String, ByVal RechngsNr As String)
        Dim SqlCmd As String
        SqlCmd = "INSERT INTO  [DALDEMEX].[dbo].[DTAFile] (Verordnung,PathFile,RechngsNr) VALUES ( '" + EscapeSql(Verordnung) + "','" + EscapeSql(FileURL) + "','" + EscapeSql(RechngsNr.ToString) + "')"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub
    ''' <summary>
    ''' Returns the PathFile of the first matching row, or " " when there is none.
    ''' </summary>
    Public Shared Function ReadDTAFile(ByVal Verordnung As String) As String
        Dim DBIx As String
        Dim SqlCmd As String
        SqlCmd = "SELECT [PathFile] FROM [DALDEMEX].[dbo].[DTAFile] WHERE [Verordnung] = '" + EscapeSql(Verordnung) + "'"
        DBIx = runSelectAtomicSql(DefaultConnection, SqlCmd)
        Return DBIx
    End Function
    ''' <summary>
    ''' Deletes every path row of the Verordnung.
    ''' </summary>
    Public Shared Sub DeleteDTAFile(ByVal Verordnung As String)
        Dim SqlCmd As String
        SqlCmd = "DELETE FROM  [DALDEMEX].[dbo].[DTAFile] WHERE [Verordnung] = '" + EscapeSql(Verordnung) + "'"
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub
#End Region

#Region "benutzerdaten"
    ''' <summary>
    ''' Returns Vorname, Strasse, PLZ and Ort of the first Benutzer row with that BerIK, plus a
    ''' fifth Nothing entry; every entry is Nothing when none matches.
    ''' </summary>
    Public Shared Function LoadUserDataFromIK(ByVal ik As String) As String()
        Dim SqlCmd As String
        Dim BenutzerDaten As String(,)
        SqlCmd = "SELECT Vorname,Strasse,PLZ,Ort  FROM [DALDEMEX].[dbo].[Benutzer] WHERE BerIK = '" + EscapeSql(ik) + "'"
        BenutzerDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 4)
        Return getDatensatz(BenutzerDaten, 0)
    End Function

    ''' <summary>
    ''' Returns Anrede, Kassenname, Strasse, Plz and Ort for the Kassennr, plus a sixth Nothing
    ''' entry.
    ''' </summary>
    Public Shared Function LoadKasseDataFromIK(ByVal ik As String) As String()
        Dim SqlCmd As String
        Dim KasseDaten As String(,)
        SqlCmd = "SELECT Anrede,Kassenname,Strasse,Plz,Ort FROM [DALDEMEX].[dbo].[Krankenkassen] where Kassennr = '" + EscapeSql(ik) + "'"
        KasseDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 5)
        Return getDatensatz(KasseDaten, 0)
    End Function

    ''' <summary>
    ''' Maps a Kurzbez to its Kassennr text, or " " if unknown.
    ''' </summary>
    Public Shared Function LoadKasseDataFromKurzbez(ByVal kk As String) As String
        Dim SqlCmd As String
        SqlCmd = "SELECT Kassennr FROM [DALDEMEX].[dbo].[Krankenkassen] where Kurzbez = '" + EscapeSql(kk) + "'"

        Return runSelectAtomicSql("ERGO_32", SqlCmd)
    End Function

    ''' <summary>
    ''' Reads the first 16 columns of SELECT *; the returned array has 17 entries.
    ''' </summary>
    Public Shared Function LoadDatenstelleDataFromIK(ByVal ik As String) As String()
        Dim SqlCmd As String
        Dim DSDaten As String(,)
        SqlCmd = "SELECT * FROM [DALDEMEX].[dbo].[Datenannahmestellen] where IKDatenstelle =  '" + EscapeSql(ik) + "'"
        DSDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 16)
        Return getDatensatz(DSDaten, 0)
    End Function


    ''' <summary>
    ''' Returns Anrede, Nachname, Vorname and geboren as text, plus a fifth Nothing entry.
    ''' </summary>
    Public Shared Function LoadPatientFromID(id As Integer) As String()
        Dim SqlCmd As String
        Dim PatiDaten As String(,)
        SqlCmd = "SELECT  [Anrede],[Nachname],[Vorname],[geboren] FROM [DALDEMEX].[dbo].[Patienten] where Satz_Nr = " + id.ToString
        PatiDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 4)
        Return getDatensatz(PatiDaten, 0)
    End Function
    ''' <summary>
    ''' First 38 columns of the Patienten row, returned in a 39-entry array.
    ''' </summary>
    Public Shared Function LoadPatientFullRowFromID(id As Integer) As String()
        Dim SqlCmd As String
        Dim PatiDaten As String(,)
        SqlCmd = "SELECT * FROM [DALDEMEX].[dbo].[Patienten] where Satz_Nr = " + id.ToString
        PatiDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 38)
        Return getDatensatz(PatiDaten, 0)
    End Function
    ''' <summary>
    ''' Returns patient data from Patienten table by id.
    ''' </summary>
    ''' <param name="id">Versichertennummer</param>
    Public Shared Function LoadPatientFromVersNummer(id As String) As String()
        Dim SqlCmd As String
        Dim PatiDaten As String(,)
        ' Mitgliedsnr may match several rows; only the first row read is returned, with Satz_Nr in
        ' entry 4.
        SqlCmd = "SELECT  [Anrede],[Nachname],[Vorname],[geboren],[Satz_Nr] FROM [DALDEMEX].[dbo].[Patienten] where Mitgliedsnr = '" + EscapeSql(id) + "'"
        PatiDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 5)
        Return getDatensatz(PatiDaten, 0)
    End Function
    ''' <summary>
    ''' Returns patient data from Patienten table by id. 
    ''' We do not test for valid input, so if no patient exists a empty patient shuld be returned,
    ''' </summary>
    ''' <param name="id">datenbankid to select by</param>
    Public Shared Function LoadPatientFromID(id As String) As String()
        Dim SqlCmd As String
        Dim PatiDaten As String(,)
        ' The id text is compared as a quoted literal, so the server converts between it and
        ' Satz_Nr.
        SqlCmd = "SELECT  [Anrede],[Nachname],[Vorname],[geboren] FROM [DALDEMEX].[dbo].[Patienten] where Satz_Nr = '" + EscapeSql(id) + "'"
        PatiDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 4)
        Return getDatensatz(PatiDaten, 0)
    End Function

    ''' <summary>
    ''' Returns "Vorname Nachname". When no patient matches, both entries are Nothing and the result
    ''' is a single space.
    ''' </summary>
    Public Shared Function LoadPatientVornameNachnameFromID(ByVal id As String) As String
        Dim SqlCmd As String
        Dim PatNamen() As String
        Dim PatiDaten As String(,)
        SqlCmd = "SELECT  [Vorname],[Nachname] FROM [DALDEMEX].[dbo].[Patienten] where Satz_Nr = '" + EscapeSql(id) + "'"
        PatiDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 2)
        PatNamen = getDatensatz(PatiDaten, 0)
        Return PatNamen(0) + " " + PatNamen(1)
    End Function

    ''' <summary>
    ''' First 37 columns, returned in a 38-entry array.
    ''' </summary>
    Public Shared Function LoadPatientEverythingFromID(id As String) As String()
        Dim SqlCmd As String
        Dim PatiDaten As String(,)
        SqlCmd = "SELECT * FROM [DALDEMEX].[dbo].[Patienten] where Satz_Nr = '" + EscapeSql(id) + "'"
        PatiDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 37)
        Return getDatensatz(PatiDaten, 0)
    End Function

    ''' <summary>
    ''' Integer overload of the same query, with id pasted unquoted.
    ''' </summary>
    Public Shared Function LoadPatientEverythingFromID(id As Integer) As String()
        Dim SqlCmd As String
        Dim PatiDaten As String(,)
        SqlCmd = "SELECT * FROM [DALDEMEX].[dbo].[Patienten] where Satz_Nr = " + id.ToString
        PatiDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 37)
        Return getDatensatz(PatiDaten, 0)
    End Function

    ''' <summary>
    ''' First 27 columns of the Aerzteverzeichnis row whose satzzaehler equals id.
    ''' </summary>
    Public Shared Function LoadArztFromID(id As Integer) As String()
        Dim SqlCmd As String
        Dim ArztDaten As String(,)
        SqlCmd = "SELECT *  FROM [DALDEMEX].[dbo].[Aerzteverzeichnis] where satzzaehler = " + id.ToString
        ArztDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 27)
        Return getDatensatz(ArztDaten, 0)
    End Function
    Public Shared Function LoadArztFromID(ByVal id As String) As String()
        Dim SqlCmd As String
        Dim ArztDaten As String(,)
        SqlCmd = "SELECT *  FROM [DALDEMEX].[dbo].[Aerzteverzeichnis] where satzzaehler = '" + EscapeSql(id) + "'"
        ArztDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 27)
        Return getDatensatz(ArztDaten, 0)
    End Function

    ''' <summary>
    ''' Matches the LANR argument against the IKArzt column.
    ''' </summary>
    Public Shared Function LoadArztFromLANR(ByVal LANR As String) As String()
        Dim SqlCmd As String
        Dim ArztDaten As String(,)
        SqlCmd = "SELECT *  FROM [DALDEMEX].[dbo].[Aerzteverzeichnis] where IKArzt = '" + EscapeSql(LANR) + "'"
        ArztDaten = runSelectMultiColSql("ERGO_32", SqlCmd, 27)
        Return getDatensatz(ArztDaten, 0)
    End Function
    ''' <summary>
    ''' Returns BLOBPath from the first DB_Version row with surrounding spaces trimmed and one
    ''' backslash appended, e.g. "X " gives "X\". With no row the " " result trims to "" and only
    ''' "\" is returned. Without an As clause the String is returned as Object.
    ''' </summary>
    Public Shared Function GetBLOBPath()
        Dim SqlCmd As String

        SqlCmd = "SELECT [BLOBPath]  FROM [DALDEMEX].[dbo].[DB_Version]"
        Return runSelectAtomicSql("ERGO_32", SqlCmd).Trim(" "c) + "\"
    End Function
#End Region

#Region "Termine"
    ''' <summary>
    ''' Inserts one appointment and returns its identity, or 0 on failure. datum goes to Datum and
    ''' datumEnde to Uhrzeit, both formatted as yyyy-MM-dd HH:mm:ss and parsed with CONVERT style
    ''' 120; Behandlung_2 is always 0. therapeut, BehaIDX and cat are sent as quoted text for the
    ''' server to convert. Patient and Zugeordnet are not set here.
    ''' </summary>
    Public Shared Function InsertTermin(ByVal therapeut As Integer, ByVal datum As Date, ByVal datumEnde As Date, ByVal BehaIDX As Integer, ByVal bemerkung As String, ByVal subject As String, ByVal text As String, ByVal cat As Integer, ByVal standort As Integer, ByVal resource As Integer) As Integer 'liefer zurück die nummer des Termins
        Dim val As String
        Dim SqlCmd As String

        ' Each piece ends with the separator and opening quote the next value needs, so any change
        ' must keep the quote pairs balanced.
        val = "'"
        val = val + therapeut.ToString + "',"
        val = val + "CONVERT(DATETIME,'" + datum.ToString("yyyy-MM-dd HH:mm:ss") + "', 120),"
        val = val + "CONVERT(DATETIME,'" + datumEnde.ToString("yyyy-MM-dd HH:mm:ss") + "', 120),'"
        val = val + BehaIDX.ToString + "','"
        val = val + "0','"
        val = val + EscapeSql(bemerkung) + "','"
        val = val + EscapeSql(subject) + "','"
        val = val + EscapeSql(text) + "','"
        val = val + cat.ToString + "',"
        val = val + standort.ToString + ","
        val = val + resource.ToString

        SqlCmd = "INSERT INTO  [DALDEMEX].[dbo].[Termin] "
        SqlCmd = SqlCmd + " (Therapeut,Datum,Uhrzeit,Behandlung_IDX,Behandlung_2,Bemerkung,Subject,Text,Kategorie,Standort,Resource) "
        SqlCmd = SqlCmd + "VALUES (" + val + " )"
        InsertTermin = runUpdateAtomicSqlGetIDentity(DefaultConnection, SqlCmd)

    End Function

    ''' <summary>
    ''' Deletes the row outright, whereas ClearTermin only empties its times.
    ''' </summary>
    Public Shared Sub RemoveTermin(ByVal id As Integer)
        Dim SqlCmd As String

        SqlCmd = "DELETE FROM  [DALDEMEX].[dbo].[Termin] WHERE IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)

    End Sub
    ''' <summary>
    ''' Rewrites therapist, start (Datum), end (Uhrzeit), Standort and Resource in one UPDATE.
    ''' </summary>
    Public Shared Sub UpdateTermin(ByVal id As Integer, therapeut As Integer, datum As Date, datumEnde As Date, standort As Integer, resource As Integer)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET Therapeut = " + therapeut.ToString + ", " +
            "Datum = CONVERT(DATETIME,'" + datum.ToString("yyyy-MM-dd HH:mm:ss") + "', 120), " +
            "Uhrzeit =CONVERT(DATETIME,'" + datumEnde.ToString("yyyy-MM-dd HH:mm:ss") + "', 120) " +
            ",Standort = " + standort.ToString + " " +
            ",Resource = " + resource.ToString + " " +
            "Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    ''' <summary>
    ''' Same as above, except that Standort and Resource keep their values.
    ''' </summary>
    Public Shared Sub UpdateTermin(ByVal id As Integer, therapeut As Integer, datum As Date, datumEnde As Date)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET Therapeut = " + therapeut.ToString + ", " +
            "Datum = CONVERT(DATETIME,'" + datum.ToString("yyyy-MM-dd HH:mm:ss") + "', 120), " +
            "Uhrzeit =CONVERT(DATETIME,'" + datumEnde.ToString("yyyy-MM-dd HH:mm:ss") + "', 120) " +
            "Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    ''' <summary>
    ''' Also sets Kategorie to Klasse.
    ''' </summary>
    Public Shared Sub UpdateTermin(ByVal id As Integer, therapeut As Integer, datum As Date, datumEnde As Date, Klasse As Integer)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET Therapeut = " + therapeut.ToString + ", " +
            "Datum = CONVERT(DATETIME,'" + datum.ToString("yyyy-MM-dd HH:mm:ss") + "', 120), " +
            "Uhrzeit =CONVERT(DATETIME,'" + datumEnde.ToString("yyyy-MM-dd HH:mm:ss") + "', 120) " +
            " " +
            ", Kategorie = " + Klasse.ToString + " " +
            "Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    ''' <summary>
    ''' Changes only the start and end times.
    ''' </summary>
    Public Shared Sub UpdateTermin(ByVal id As Integer, datum As Date, ende As Date)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET " +
            "Datum = CONVERT(DATETIME,'" + datum.ToString("yyyy-MM-dd HH:mm:ss") + "', 120), " +
            "Uhrzeit =CONVERT(DATETIME,'" + ende.ToString("yyyy-MM-dd HH:mm:ss") + "', 120) " +
            "Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    ''' <summary>
    ''' Sets Datum and Uhrzeit to NULL but keeps the row. The date-window queries then no longer
    ''' match it, because comparisons with NULL are never true.
    ''' </summary>
    Public Shared Sub ClearTermin(ByVal id As Integer)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET " +
            "Datum = NULL, " +
            "Uhrzeit = NULL " +
            "Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    Public Shared Sub UpdateTerminKategorie(ByVal id As Integer, ByVal cat As Integer)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET Kategorie = " + cat.ToString + " " +
            "Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    ''' <summary>
    ''' Returns Kategorie, or 0 when the row is missing, NULL or non-numeric, because CInt of " " or
    ''' "" throws.
    ''' </summary>
    Public Shared Function GetTerminKategorie(ByVal id As Integer) As Integer
        Dim SqlCmd As String
        Dim Result As String
        Dim I As Integer

        SqlCmd = "SELECT [Kategorie] FROM [DALDEMEX].[dbo].[Termin] Where IDX = " + id.ToString
        Try
            Result = runSelectAtomicSql(DefaultConnection, SqlCmd)
            I = CInt(Result)
        Catch ex As Exception
            I = 0
        End Try

        Return I
    End Function
    Public Shared Sub UpdateTerminDescription(ByVal id As Integer, ByVal subject As String, ByVal text As String)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET Subject = '" + EscapeSql(subject) + "', " +
            "text = '" + EscapeSql(text) + "' Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub


    ''' <summary>
    ''' standort arrives as text and is written quoted, unlike the Integer Standort that
    ''' UpdateTermin writes.
    ''' </summary>
    Public Shared Sub UpdateTerminStandort(ByVal id As Integer, ByVal standort As String)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET Standort = '" + EscapeSql(standort) + "' " +
            " Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    Public Shared Sub UpdateTerminResource(ByVal id As Integer, ByVal resource As String)
        Dim SqlCmd As String
        SqlCmd = "UPDATE [DALDEMEX].[dbo].[Termin] SET Resource = '" + EscapeSql(resource) + "' " +
            " Where IDX = " + id.ToString
        runUpdateAtomicSql(DefaultConnection, SqlCmd)
    End Sub

    ''' <summary>
    ''' Returns the 15 columns of one appointment, in the same order as the dated LoadTermineForUser
    ''' overloads, plus a 16th Nothing entry; every entry is Nothing when IDX is unknown.
    ''' </summary>
    Public Shared Function GetTerminFromIDX(ByVal id As Integer) As String()
        Dim SqlCmd As String
        Dim TerminDaten As String(,)
        SqlCmd = "SELECT [IDX],[Therapeut],[Datum],[Uhrzeit],[Behandlung_IDX],[Behandlung_2],[Bemerkung],[Zugeordnet],[Patient],[Subject],[Text],[Kategorie],[Standort],[Resource],[HMVTyp] FROM [DALDEMEX].[dbo].[Termin] WHERE IDX = " + id.ToString
        TerminDaten = runSelectMultiColSql(DefaultConnection, SqlCmd, 15)
        Return getDatensatz(TerminDaten, 0)
    End Function


    ''' <summary>
    ''' Collects the Datum text of each appointment on any Heilmittel of the case. It first reads
    ''' the case's Heilmittel IDX values, then each remedy's Termin rows, appended in remedy order.
    ''' Returns an empty array, not Nothing, when the case has no remedy or no appointment.
    ''' </summary>
    Public Shared Function LoadTermine(ByVal IbehandlIdx As Integer) As String()
        'Lade alle Termine
        Dim SqlCmd As String
        Dim IHeilmittelIdx1() As String = {}
        Dim iTermine As String() = {}
        Dim lTermine As String()
        Dim anzahl As Integer = 0
        Dim itermin As Integer

        SqlCmd = "SELECT IDX FROM Heilmittel WHERE  Behandlung_IDX = " + Convert.ToString(IbehandlIdx)
        Try
            IHeilmittelIdx1 = runSelectSql("BEHANDLUNG_64", SqlCmd)
        Catch ex As Exception
            log("LoadTermine1", ex.ToString)
        End Try

        ' anzahl der behandlungen termine holen
        If (IHeilmittelIdx1 IsNot Nothing) Then ' Heilmittel da, ganz sauber wäre zu prüfen ob Anzahl >0
            ' The IDX values are strings and are pasted unquoted into the next two queries.
            For itermin = 0 To (IHeilmittelIdx1.Length - 1)
                SqlCmd = "SELECT Anzahl FROM Heilmittel WHERE IDX = " + IHeilmittelIdx1(itermin)
                Try
                    anzahl = anzahl + Convert.ToInt32(runSelectAtomicSql("BEHANDLUNG_64", SqlCmd))
                Catch ex As Exception
                    log("LoadTermine2", ex.ToString)
                End Try
                SqlCmd = "SELECT Datum FROM Termin WHERE  Behandlung_IDX = " + IHeilmittelIdx1(itermin)
                Try
                    lTermine = runSelectSql("BEHANDLUNG_64", SqlCmd)
                    If lTermine IsNot Nothing Then
                        ' Grows iTermine by lTermine.Length and copies the new dates into the
                        ' tail: 2 existing and 3 new give upper bound 4, five slots, filled from
                        ' index 2.
                        ReDim Preserve iTermine(iTermine.Length + (lTermine.Length - 1))
                        Array.Copy(lTermine, 0, iTermine, iTermine.Length - lTermine.Length, lTermine.Length)
                    End If
                Catch ex As Exception
                    log("LoadTermine3", ex.ToString) ' bei lediglich datum einträgen geht es schief provisorisch exceptiom
                End Try
            Next
        End If
        Return iTermine
    End Function
    ''' <summary>
    ''' Same as LoadTermine, except that the Termin query keeps only rows with Kategorie = 2.
    ''' </summary>
    Public Shared Function LoadTermineWahrgenommen(ByVal IbehandlIdx As Integer) As String()
        'Lade nur wahrgenommene (als zweiten Termin) Termine
        Dim SqlCmd As String
        Dim IHeilmittelIdx1() As String = {}
        Dim iTermine As String() = {}
        Dim lTermine As String()
        Dim anzahl As Integer = 0
        Dim itermin As Integer

        SqlCmd = "SELECT IDX FROM Heilmittel WHERE  Behandlung_IDX = " + Convert.ToString(IbehandlIdx)
        Try
            IHeilmittelIdx1 = runSelectSql("BEHANDLUNG_64", SqlCmd)
        Catch ex As Exception
            log("LoadTermine1", ex.ToString)
        End Try

        ' anzahl der behandlungen termine holen
        If (IHeilmittelIdx1 IsNot Nothing) Then ' Heilmittel da, ganz sauber wäre zu prüfen ob Anzahl >0
            For itermin = 0 To (IHeilmittelIdx1.Length - 1)
                SqlCmd = "SELECT Anzahl FROM Heilmittel WHERE IDX = " + IHeilmittelIdx1(itermin)
                Try
                    anzahl = anzahl + Convert.ToInt32(runSelectAtomicSql("BEHANDLUNG_64", SqlCmd))
                Catch ex As Exception
                    log("LoadTermine2", ex.ToString)
                End Try
                SqlCmd = "SELECT Datum FROM Termin WHERE Kategorie = 2 and Behandlung_IDX = " + IHeilmittelIdx1(itermin)
                Try
                    lTermine = runSelectSql("BEHANDLUNG_64", SqlCmd)
                    If lTermine IsNot Nothing Then
                        ReDim Preserve iTermine(iTermine.Length + (lTermine.Length - 1))
                        Array.Copy(lTermine, 0, iTermine, iTermine.Length - lTermine.Length, lTermine.Length)
                    End If
                Catch ex As Exception
                    log("LoadTermine3", ex.ToString) ' bei lediglich datum einträgen geht es schief provisorisch exceptiom
                End Try
            Next
        End If
        Return iTermine
    End Function

    Public Shared Function LoadTermineFuerPrimaeresHM(ByVal IbehandlIdx As Integer) As String(,)
        'Lade termine eines behandlungsfalls nur für primäres Heilmittel 
        Dim IHeilmittelIdx As String = ""
        Dim SqlCmd As String
        Dim iTermine(,) As String = Nothing

        ' lade das ID des primär HM mit entsprechendem type
        ' The primary remedy has HMType 0. If several rows match, the first one read is used.
        SqlCmd = "SELECT IDX FROM Heilmittel WHERE  Behandlung_IDX = " + Convert.ToString(IbehandlIdx) + " and HMType = 0"
        Try
            IHeilmittelIdx = runSelectAtomicSql("BEHANDLUNG_64", SqlCmd)
        Catch ex As Exception
            log("LoadTermine1", ex.ToString)
        End Try
        ' runSelectAtomicSql signals no match with " ", so all three checks must pass before the
        ' IDX is pasted into SQL. Without a primary remedy the method returns Nothing.
        If IHeilmittelIdx IsNot Nothing And IHeilmittelIdx <> "" And IHeilmittelIdx <> " " Then

            ' anzahl der behandlungen termine holen
            SqlCmd = "SELECT Datum, Kategorie,IDX,Therapeut FROM Termin WHERE  Behandlung_IDX = " + IHeilmittelIdx + " order by Datum"
            ' Column-major result: index 0 holds Datum, 1 Kategorie, 2 IDX and 3 Therapeut, with
            ' appointments sorted by Datum along the second index.
            iTermine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 4)
        End If
        Return iTermine
    End Function
    ''' <summary>
    ''' Same as LoadTermineFuerPrimaeresHM, but only appointments with Kategorie = 2 are loaded.
    ''' </summary>
    Public Shared Function LoadWTermineFuerPrimaeresHM(ByVal IbehandlIdx As Integer) As String(,)
        'Lade termine eines behandlungsfalls nur für primäres Heilmittel 
        Dim IHeilmittelIdx As String = ""
        Dim SqlCmd As String
        Dim iTermine(,) As String = Nothing

        ' lade das ID des primär HM mit entsprechendem type
        SqlCmd = "SELECT IDX FROM Heilmittel WHERE  Behandlung_IDX = " + Convert.ToString(IbehandlIdx) + " and HMType = 0"
        Try
            IHeilmittelIdx = runSelectAtomicSql("BEHANDLUNG_64", SqlCmd)
        Catch ex As Exception
            log("LoadTermine1", ex.ToString)
        End Try
        If IHeilmittelIdx IsNot Nothing And IHeilmittelIdx <> "" And IHeilmittelIdx <> " " Then

            ' anzahl der behandlungen termine holen
            SqlCmd = "SELECT Datum, Kategorie,IDX,Therapeut FROM Termin WHERE  Kategorie = 2 and Behandlung_IDX = " + IHeilmittelIdx + " order by Datum"
            iTermine = runSelectMultiColSql("BEHANDLUNG_64", SqlCmd, 4)
        End If
        Return iTermine
    End Function
    ''' <summary>
    ''' Returns the 12-column matrix of all appointments for one Heilmittel IDX. Without an As
    ''' clause the String(,) is returned as Object.
    ''' </summary>
    Public Shared Function GetTermineFromHeilmittelIDX(ByVal Heilmittel_IDX As Integer)
        Dim SqlCmd As String

        SqlCmd = "SELECT [IDX],[Therapeut],[Datum],[Uhrzeit],[Behandlung_IDX],[Behandlung_2],[Bemerkung],[Zugeordnet],[Patient],[Subject],[Text],[Kategorie] " _
                + " FROM [DALDEMEX].[dbo].[Termin] where Behandlung_IDX = " + Heilmittel_IDX.ToString
        Return runSelectMultiColSql("ERGO_32", SqlCmd, 12)
    End Function

#End Region
#Region "Heilmittel"
    ''' <summary>
    ''' Returns 0 for case 0 without running a query. Otherwise it returns the first Heilmittel IDX
    ''' of the case; a case with no Heilmittel gives " ", and Convert.ToInt32 then throws
    ''' FormatException to the caller.
    ''' </summary>
    Public Shared Function GetHeilmittelIDX(ByVal Behandlung_IDX As Integer) As Integer
        Dim SqlCmd As String

        If Behandlung_IDX = 0 Then ' kein Fall
            Return 0
        End If
        SqlCmd = "SELECT [IDX] FROM [DALDEMEX].[dbo].[Heilmittel] Where Behandlung_IDX = " + Behandlung_IDX.ToString
        Return Convert.ToInt32(runSelectAtomicSql("ERGO_32", SqlCmd))

    End Function
    ''' <summary>
    ''' The first index selects the field (IDX, Behandlung_IDX, Anzahl, Leistung, Beschreibung,
    ''' EPreis, GPreis, Zuzahlg, HMType) and the second the remedy, one slot per Heilmittel row of
    ''' the case.
    ''' </summary>
    Public Shared Function GetHeilmittelData(ByVal Behandlung_IDX As Integer) As String(,)
        Dim SqlCmd As String
        SqlCmd = "SELECT [IDX],[Behandlung_IDX],[Anzahl],[Leistung],[Beschreibung],[EPreis],[GPreis],[Zuzahlg],[HMType] FROM [DALDEMEX].[dbo].[Heilmittel] Where Behandlung_IDX = " + Behandlung_IDX.ToString
        Return runSelectMultiColSql("ERGO_32", SqlCmd, 9)
    End Function

#End Region

#Region "Standorte"
    ''' <summary>
    ''' Returns " " when IDX is unknown; getResourceDescrFromIDX below works the same way on
    ''' Resource.
    ''' </summary>
    Public Shared Function getStandortDescrFromIDX(ByVal IDX As Integer) As String
        Dim SqlCmd As String

        SqlCmd = "SELECT [Beschreibung] FROM [DALDEMEX].[dbo].[Standorte] Where IDX = " + IDX.ToString
        Return runSelectAtomicSql(DefaultConnection, SqlCmd)
    End Function


#End Region
#Region "Resource"
    Public Shared Function getResourceDescrFromIDX(ByVal IDX As Integer) As String
        Dim SqlCmd As String

        SqlCmd = "SELECT [Beschreibung] FROM [DALDEMEX].[dbo].[Resource] Where IDX = " + IDX.ToString
        Return runSelectAtomicSql(DefaultConnection, SqlCmd)
    End Function


#End Region
    ''' <summary>
    ''' Hands out the PrivRechnungNummer counter: iResult receives the stored value and the row is
    ''' set to that value plus one, so a stored 17 gives iResult 17 and leaves 18. Returns False
    ''' with iResult 0 when the value is missing or not an integer, and False with iResult already
    ''' set when the update fails. The read and the update run as two statements on two connections.
    ''' </summary>
    Public Shared Function getNextRechnungsnummer(ByRef iResult As Integer) As Boolean
        Dim DBIx As String
        Dim SqlCmd As String

        SqlCmd = "SELECT [Parameter_Value] " _
        + "FROM [DALDEMEX].[dbo].[Startparameter] where Parameter_Name = 'PrivRechnungNummer'"
        DBIx = runSelectAtomicSql(DefaultConnection, SqlCmd)
        Try
            iResult = Convert.ToInt32(DBIx)
        Catch ex As Exception
            iResult = 0
            Return False
        End Try
        Try
            SqlCmd = "UPDATE [DALDEMEX].[dbo].[Startparameter] SET Parameter_Value = " _
                    + (iResult + 1).ToString + "WHERE Parameter_Name = 'PrivRechnungNummer'"
            If Not runUpdateAtomicSql(DefaultConnection, SqlCmd) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#Region "Standorte"
    'Standortmanagement
    'Primär nur vorläufig es muss dazu einen separten Dialog (un Datenbankeintrag geben
    'mit einer Tabellen und die kenntnis welche standorte für wen sichtbar sind..)

    Public Shared Function LoadStandorte() As String(,)
        ' The result is column-major: index 0 holds IDX and index 1 Beschreibung, one slot per
        ' location. With no locations a single empty slot is returned, which getAnzahlDatensaetze
        ' counts as 0.
        Dim SqlCmd As String
        Dim undef(,) As String
        SqlCmd = "SELECT [IDX],[Beschreibung]  FROM [DALDEMEX].[dbo].[Standorte]"
        undef = runSelectMultiColSql("ERGO_32", SqlCmd, 2)
        Return undef
    End Function
    ''' <summary>
    ''' Returns the IDX of the first location with that Beschreibung as text, or " " if none
    ''' matches.
    ''' </summary>
    Public Shared Function LoadIDXForStandort(ByVal standort As String) As String
        Dim SqlCmd As String
        SqlCmd = "SELECT [IDX] FROM [DALDEMEX].[dbo].[Standorte] where Beschreibung = '" + EscapeSql(standort) + "'"
        Return runSelectAtomicSql("ERGO_32", SqlCmd)
    End Function

#End Region
#End Region

End Class
