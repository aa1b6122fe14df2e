' Reads fields of the Benutzer table and a user's smtpProfile row through the shared query
' helpers. A user is looked up by Vorname, by the numeric lfdnr or by BerIK. Text keys are
' embedded in the SQL with single quotes doubled, and integer keys are appended as their decimal
' string. Single values come from runSelectAtomicSql, and whole rows come from
' runSelectMultiColSql followed by getDatensatz on row 0.
Imports System.Data.SqlClient

Public Module user

    ''' <summary>
    ''' Returns the Vorname column of every Benutzer row through runSelectSql on the Ergosoft32
    ''' connection name.
    ''' </summary>
    Function LoadAllUsers() As String()
        Dim sSQL As String = "SELECT Vorname FROM Benutzer"
        Return runSelectSql("Ergosoft32", sSQL)
    End Function

    ''' <summary>
    ''' Doubling each apostrophe keeps a name that contains one inside the SQL string literal; if
    ''' several users share the Vorname, which row's BerIK comes back depends on runSelectAtomicSql.
    ''' </summary>
    Public Function LoadIKForUser(user As String) As String
        Dim sSQL As String = "SELECT  [BerIK]  FROM [DALDEMEX].[dbo].[Benutzer] Where Vorname = '" & Replace(user, "'", "''") & "'"
        Return runSelectAtomicSql("Ergosoft32", sSQL)
    End Function

    Public Function LoadIKForUser(userID As Integer) As String
        Dim sSQL As String = "SELECT  [BerIK]  FROM [DALDEMEX].[dbo].[Benutzer] Where lfdnr = " & userID.ToString
        Return runSelectAtomicSql("Ergosoft32", sSQL)
    End Function

    Public Function LoadNameForUser(userID As Integer) As String
        Dim sSQL As String = "SELECT  [Vorname]  FROM [DALDEMEX].[dbo].[Benutzer] Where lfdnr = " & userID.ToString
        Return runSelectAtomicSql("Ergosoft32", sSQL)
    End Function

    Public Function LoadNameForUser(IK As String) As String
        Dim sSQL As String = "SELECT  [Vorname]  FROM [DALDEMEX].[dbo].[Benutzer] Where BerIK = '" & Replace(IK, "'", "''") & "'"
        Return runSelectAtomicSql("Ergosoft32", sSQL)
    End Function

    ''' <summary>
    ''' Returns lfdnr as text, the same key the Integer overloads take.
    ''' </summary>
    Public Function LoadIDForUser(user As String) As String
        Dim sSQL As String = "SELECT  [lfdnr]  FROM [DALDEMEX].[dbo].[Benutzer] Where Vorname = '" & Replace(user, "'", "''") & "'"
        Return runSelectAtomicSql("Ergosoft32", sSQL)
    End Function

    ''' <summary>
    ''' Only row 0 of the result is returned, and this overload queries through the ERGO_32
    ''' connection name while the single-value lookups use Ergosoft32.
    ''' </summary>
    Public Function LoadDataForUser(user As String) As String()
        Dim sSQL As String = "SELECT * FROM [DALDEMEX].[dbo].[Benutzer] Where Vorname = '" & Replace(user, "'", "''") & "'"
        Return getDatensatz(runSelectMultiColSql("ERGO_32", sSQL, rows.eUserTableFullRow.__Length), 0)
    End Function

    Public Function LoadDataForUser(userID As Integer) As String()
        Dim sSQL As String = "SELECT * FROM [DALDEMEX].[dbo].[Benutzer] Where lfdnr = " & userID.ToString
        Return getDatensatz(runSelectMultiColSql("ERGO_32", sSQL, rows.eUserTableFullRow.__Length), 0)
    End Function

    ''' <summary>
    ''' The raw skonto text is parsed by tools.skonto.getSkonto into an array of sSkonto entries.
    ''' </summary>
    Public Function getSkontoForUser(userIDX As Integer) As tools.skonto.sSkonto()
        Dim sSQL As String = "SELECT [skonto]  FROM [DALDEMEX].[dbo].[Benutzer] where lfdnr = " & userIDX.ToString
        Return tools.skonto.getSkonto(runSelectAtomicSql("Ergosoft32", sSQL))
    End Function

    ''' <summary>
    ''' Uses DefaultConnection; index the returned row with eEmailProfileTableFullRow.
    ''' </summary>
    Public Function getEmailProfileForUser(userIDX As Integer) As String()
        Dim sSQL As String = "SELECT * FROM [DALDEMEX].[dbo].[smtpProfile] where User_IDX = " & userIDX.ToString
        Return getDatensatz(runSelectMultiColSql(DefaultConnection, sSQL, rows.eEmailProfileTableFullRow.__Length), 0)
    End Function


End Module
