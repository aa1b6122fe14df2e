''' <summary>
''' Loads data for one prescription row of Behandlungen_ERGO_64 keyed by IDX, or lists a patient's
''' rows or rows that match a doctor, patient, type and date. Each function builds a SELECT on
''' DefaultConnection. Single values go through runSelectAtomicSql and the tools casts, and rows go
''' through runSelectMultiColSql, with getDatensatz picking row 0 where one row is expected.
''' calcZuzahlungVerordnung reads the Zuzahlungsbefreit flag from here.
''' </summary>
Public Module verordnung
    ''' <summary>
    ''' The Eigentuemer text is converted by saveCastToInteger.
    ''' </summary>
    Public Function LoadEigentuemerForVerordnung(id As Integer) As Integer
        Dim sSQL As String = "SELECT [Eigentuemer]  FROM [DALDEMEX].[dbo].[Behandlungen_ERGO_64] WHERE IDX = " & id.ToString
        Return tools.tools.saveCastToInteger(runSelectAtomicSql(DefaultConnection, sSQL))
    End Function

    Public Function LoadVerordnungDataFullRowFromID(id As Integer) As String()
        Dim sSQL As String

        sSQL = "SELECT * FROM [DALDEMEX].[dbo].[Behandlungen_ERGO_64] where IDX = " & id.ToString
        Return getDatensatz(runSelectMultiColSql(DefaultConnection, sSQL, rows.eVerordnungTableFullRow.__Length), 0)

    End Function

    ''' <summary>
    ''' The count 8 matches the eight selected columns; extending the select list requires raising
    ''' it.
    ''' </summary>
    Public Function LoadVerordnungDataFromID(id As Integer) As String()
        Dim sSQL As String

        sSQL = "SELECT [Patient],[Arzt],[Rezept_Datum],[Indikationsschluessel],[ICD],[Diagnose],[Befund],[Behandlungsbegin] FROM [DALDEMEX].[dbo].[Behandlungen_ERGO_64] where IDX = " & id.ToString
        Return getDatensatz(runSelectMultiColSql(DefaultConnection, sSQL, 8), 0)
        'Patient , Arzt , Rezept_Datum, Indikationsschluessel, ICD, Diagnose, Befund, Behandlungsbegin 
        '     0         1  	     2                  3              4                5          6          7


    End Function

    ''' <summary>
    ''' Converts Zuzahlungsbefreit with saveCastToBoolean; in the simple mode this is the only
    ''' exemption input.
    ''' </summary>
    Public Function LoadZuzahlstatusVerordnungFromID(id As Integer) As Boolean
        Dim sSQL As String

        sSQL = "SELECT [Zuzahlungsbefreit] FROM [DALDEMEX].[dbo].[Behandlungen_ERGO_64] where IDX = " & id.ToString
        Return tools.tools.saveCastToBoolean(runSelectAtomicSql(DefaultConnection, sSQL))

    End Function

    ''' <summary>
    ''' Returns every prescription of the patient, one row each, with IDX at column 0 and
    ''' abgerechnet at column 10.
    ''' </summary>
    Public Function LoadVerordnungDataFromPatientID(id As Integer) As String(,)
        Dim sSQL As String

        sSQL = "SELECT [IDX],[Patient],[Arzt],[Rezept_Datum],[Indikationsschluessel],[ICD],[Diagnose],[Befund],[Behandlungsbegin],[HMVTyp],[abgerechnet] FROM [DALDEMEX].[dbo].[Behandlungen_ERGO_64] where Patient = " & id.ToString
        Return runSelectMultiColSql(DefaultConnection, sSQL, 11)

    End Function


    ''' <summary>
    ''' Returns the Status text without conversion.
    ''' </summary>
    Function LoadVerordnungStatusFromID(ByVal id As Integer) As String
        Dim sSQL As String
        Dim retval As String

        sSQL = "SELECT [Status] FROM [DALDEMEX].[dbo].[Behandlungen_ERGO_64] where IDX = " & id.ToString
        retval = runSelectAtomicSql(DefaultConnection, sSQL)
        Return retval
    End Function

    ''' <summary>
    ''' The date is compared as text produced by ToShortDateString, which follows the current
    ''' culture; up to 1000 matching IDX values come back in a one-column grid.
    ''' </summary>
    Function LoadVerordnungDataFromPDF417(Patientid As Integer, ArztID As Integer, Datum As Date, HMVType As String) As String(,)
        Dim sSQL As String

        sSQL = "SELECT TOP 1000 [IDX] FROM [DALDEMEX].[dbo].[Behandlungen_ERGO_64] where Arzt = " & ArztID.ToString & " and Patient = " & Patientid.ToString & " and HMVTyp = '" & Replace(HMVType, "'", "''") & "' and Rezept_Datum = '" & Datum.ToShortDateString & "'"
        Return runSelectMultiColSql(DefaultConnection, sSQL, 1)

    End Function


End Module
