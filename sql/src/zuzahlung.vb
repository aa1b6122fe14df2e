''' <summary>
''' Computes the amount charged to the patient (Zuzahlung) for a prescription or for a single
''' appointment. For each service, getBerechnungsdOptionenFuerLeistung reads from
''' Verguetungssaetze_Neu whether a share is charged and how it is dated. The exemption checks then
''' decide per date whether the patient pays, and the share is prozentsatz of the unit price.
''' isZuzahlungsbefreit picks between the date-exact check and the prescription's stored flag
''' according to SQL.zuzahlungTermingenau.
''' </summary>
Public Module zuzahlung

    ''' <summary>
    ''' Flat fee added once per prescription by calcZuzahlungVerordnung when the first appointment
    ''' is not exempt.
    ''' </summary>
    Private rezeptgebuehr As Double = 10.0
    ''' <summary>
    ''' Share of the unit price the patient pays per treatment, so 10 percent of 35.50 gives 3.55.
    ''' </summary>
    Private prozentsatz As Double = 0.1
    Public kmPauschale As Double = 0.3
    Public mehrwertsteuer As Double = 0.1899999999999999 '19,00%

    ''' <summary>
    ''' Rounds half away from zero. The sign is split off, the magnitude is scaled by 10^decimals,
    ''' 0.5 is added, the result is floored and scaled back, then the sign is restored. Example:
    ''' 0.125 with 2 decimals gives 12.5 + 0.5 = 13, so 0.13, and -0.125 gives -0.13, whereas
    ''' Math.Round's default would give 0.12.
    ''' </summary>
    Public Function RoundCorrect(value As Double, decimals As Integer) As Double

        Dim sign As Integer = Math.Sign(value)
        value = Math.Abs(value)

        'Multiply by 10 to the power of (number of decimals to be kept)
        value *= 10 ^ decimals

        'Add 0.5 to round up/down
        value += 0.5

        'Math.Floor (to get only the integer part of the result)

        value = Math.Floor(value) / (10 ^ decimals)

        Return sign * value

    End Function

    ''' <summary>
    ''' True from the 18th birthday onward, compared against the given date and not the current
    ''' clock; per Date.AddYears, a 29 February birth date maps to 28 February in non-leap years.
    ''' </summary>
    Public Function aelterAls18(gebDatum As Date, today As DateTime) As Boolean
        If today < gebDatum.AddYears(18) Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Two queries on Verguetungssaetze_Neu for the same Position. Wertstellung is cast to an
    ''' integer that callers compare with eWertstellung. Selbstbeteiligung counts as true only when
    ''' it equals "J" after trailing spaces are trimmed.
    ''' </summary>
    Sub getBerechnungsdOptionenFuerLeistung(ByVal __leistung As String, ByRef __selbstbeteiligung As Boolean, ByRef __wertstellung As Integer)
        Dim sSQL As String
        Dim retval As String

        sSQL = "SELECT [Wertstellung] FROM [DALDEMEX].[dbo].[Verguetungssaetze_Neu] where Position = '" & Replace(__leistung, "'", "''") & "'"
        retval = runSelectAtomicSql(DefaultConnection, sSQL)

        __wertstellung = tools.tools.saveCastToInteger(retval)

        sSQL = "SELECT Selbstbeteiligung FROM [DALDEMEX].[dbo].[Verguetungssaetze_Neu] where Position = '" & Replace(__leistung, "'", "''") & "'"
        retval = runSelectAtomicSql(DefaultConnection, sSQL)

        If retval.TrimEnd(" ") = "J" Then
            __selbstbeteiligung = True
        Else
            __selbstbeteiligung = False
        End If

    End Sub

    ''' <summary>
    ''' If either date string fails to parse, valid is set to False and the result is False, so the
    ''' caller charges as if not exempt. A patient under 18 on the appointment date is always
    ''' exempt. An adult is exempt only with the flag set, the appointment not before befreitAb, and
    ''' the appointment not after 31 December of befreitAb's year. For example, an exemption from
    ''' March ends with the next January.
    ''' </summary>
    Public Function isZuzahlStatusBefreitTermingenau(ByVal gebDatum As Date, ByVal befreit As Boolean, ByVal befreitAb As String, ByVal Datum As String, ByRef valid As Boolean) As Boolean
        Dim terminDatum, befreitAbDatum As Date

        Try
            terminDatum = DateTime.Parse(Datum)
            valid = True
        Catch ex As Exception
            valid = False
            Return False
        End Try

        Try
            befreitAbDatum = DateTime.Parse(befreitAb)
            valid = True
        Catch ex As Exception
            valid = False
            Return False
        End Try

        If aelterAls18(gebDatum, terminDatum) = True Then
            If befreit = True Then
                If terminDatum < befreitAb Then                    'herausgefunden Zuzahlung gezahlt
                    Return False
                Else
                    If terminDatum.Date > (New DateTime(befreitAbDatum.Year, 12, 31)) Then
                        Return False            ' neue Saison Silvester zuzahlung erneut
                    Else
                        Return True
                    End If
                End If
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Enum ZuzahlStatus As Integer
        pflichtig
        befreit
        befreitJahreswechsel
    End Enum

    ''' <summary>
    ''' Simple mode: the prescription's stored flag decides, and valid is left untouched.
    ''' </summary>
    Public Function isZuzahlStatusBefreitEinfach(ByVal befreit As Boolean) As Boolean
        Return befreit
    End Function

    ''' <summary>
    ''' Ordinals 0, 1 and 2 are matched against the integer Wertstellung column.
    ''' </summary>
    Public Enum eWertstellung
        Behandlungstage
        ersterBehandlungstag
        Rezeptdatum
    End Enum

    ''' <summary>
    ''' Only the date-exact path writes valid.
    ''' </summary>
    Public Function isZuzahlungsbefreit(ByVal gebDatum As Date, ByVal befreit As Boolean, ByVal befreitAb As String, ByVal Datum As String, ByVal befreitVerordnung As Boolean, ByRef valid As Boolean) As Boolean

        If SQL.zuzahlungTermingenau = True Then
            Return isZuzahlStatusBefreitTermingenau(gebDatum, befreit, befreitAb, Datum, valid)
        Else
            Return isZuzahlStatusBefreitEinfach(befreitVerordnung)
        End If

    End Function


    ''' <summary>
    ''' Sums the patient's amount for a whole prescription into gpreisHM and returns valid from the
    ''' last exemption check. For each remedy row with a share, Behandlungstage charges the rounded
    ''' share for every non-exempt appointment. ersterBehandlungstag charges Anzahl times the share
    ''' once, judged by the first appointment. Rezeptdatum adds nothing. Example: EPreis 35.50,
    ''' Anzahl 10, ersterBehandlungstag, not exempt gives 3.55 * 10 = 35.50, plus the 10.00 fee =
    ''' 45.50.
    ''' </summary>
    Function calcZuzahlungVerordnung(ByVal patientIDX As Integer, ByVal verordngIDX As Integer, ByRef gpreisHM As Double) As Boolean
        Dim patdata As String()
        Dim HMdata(,) As String
        Dim punktzaehl, k As Integer
        Dim anzahl As Double
        Dim termindata(,) As String
        Dim epreis As Double
        Dim leistung As String
        Dim selbst As Boolean = False
        Dim bVerordnungBefreit As Boolean
        Dim valid As Boolean = False
        Dim wertstellung As Integer

        gpreisHM = 0.0

        patdata = LoadPatientEverythingFromID(patientIDX)
        verordnung.LoadVerordnungDataFromID(verordngIDX)

        HMdata = GetHeilmittelData(verordngIDX)
        termindata = LoadWTermineFuerPrimaeresHM(verordngIDX)
        bVerordnungBefreit = verordnung.LoadZuzahlstatusVerordnungFromID(verordngIDX)

        ' selbst and wertstellung are overwritten for each remedy row before use.
        For punktzaehl = 0 To getAnzahlDatensaetze(HMdata) - 1
            Dim HMPunkt As String() = getDatensatz(HMdata, punktzaehl)
            anzahl = tools.tools.saveCastToInteger(HMPunkt(rows.eHeilmittelTableFullRow.Anzahl))
            leistung = HMPunkt(rows.eHeilmittelTableFullRow.Leistung)
            epreis = tools.tools.saveCastToDouble(HMPunkt(rows.eHeilmittelTableFullRow.EPreis))
            getBerechnungsdOptionenFuerLeistung(leistung, selbst, wertstellung)

            Select Case wertstellung
                Case eWertstellung.Behandlungstage
                    For k = 0 To getAnzahlDatensaetze(termindata) - 1
                        Dim termin() As String = getDatensatz(termindata, k)
                        ' termin(0), the first column of an appointment row, is passed as the date
                        ' string.
                        If isZuzahlungsbefreit(CDate(patdata(rows.ePatientTableFullRow.geboren)), CBool(patdata(rows.ePatientTableFullRow.Frei)), patdata(rows.ePatientTableFullRow.befreit_ab), termin(0), bVerordnungBefreit, valid) = True Then
                            gpreisHM = gpreisHM + 0.0
                        Else
                            If selbst = True Then
                                Dim selbstbeteiligung As Double = RoundCorrect(epreis * prozentsatz, 2)
                                gpreisHM = gpreisHM + selbstbeteiligung
                            Else
                                gpreisHM = gpreisHM + 0.0
                            End If
                        End If
                    Next
                Case eWertstellung.ersterBehandlungstag
                    ' Only the first appointment row decides for the whole Anzahl.
                    Dim termin() As String = getDatensatz(termindata, 0)
                    If isZuzahlungsbefreit(CDate(patdata(rows.ePatientTableFullRow.geboren)), CBool(patdata(rows.ePatientTableFullRow.Frei)), patdata(rows.ePatientTableFullRow.befreit_ab), termin(0), bVerordnungBefreit, valid) = True Then
                        gpreisHM = gpreisHM + 0.0
                    Else
                        If selbst = True Then
                            Dim selbstbeteiligung As Double = RoundCorrect(epreis * prozentsatz, 2)
                            gpreisHM = gpreisHM + anzahl * selbstbeteiligung
                        Else
                            gpreisHM = gpreisHM + 0.0
                        End If
                    End If
                Case eWertstellung.Rezeptdatum

            End Select

        Next

        ' The flat fee also follows the first appointment's exemption, independent of any remedy
        ' row.
        Dim ersterTermin() As String = getDatensatz(termindata, 0)
        If isZuzahlungsbefreit(CDate(patdata(rows.ePatientTableFullRow.geboren)), CBool(patdata(rows.ePatientTableFullRow.Frei)), patdata(rows.ePatientTableFullRow.befreit_ab), ersterTermin(0), bVerordnungBefreit, valid) = False Then
            gpreisHM = gpreisHM + rezeptgebuehr
        End If

        ' The sum is rounded to cents once more, since the per-appointment shares are already
        ' rounded.
        gpreisHM = RoundCorrect(gpreisHM, 2)
        Return valid

    End Function


    ''' <summary>
    ''' Returns the share for one appointment. It always uses the date-exact check, whatever
    ''' SQL.zuzahlungTermingenau says. Only Behandlungstage can yield a charge; the other
    ''' Wertstellung values return 0. Example: Epreis 35.50 for a non-exempt adult gives 3.55.
    ''' </summary>
    Public Function calcZuzahlungTermin(Leistung As String, Epreis As Double, termin As String, patientIDX As Integer) As Double
        Dim selbst As Boolean
        Dim wertstellung As Integer
        Dim valid As Boolean = False
        Dim gpreis As Double
        Dim patdata() As String

        gpreis = 0.0
        getBerechnungsdOptionenFuerLeistung(Leistung, selbst, wertstellung)
        patdata = SQL.LoadPatientEverythingFromID(patientIDX)
        Select Case wertstellung
            Case eWertstellung.Behandlungstage
                If isZuzahlStatusBefreitTermingenau(CDate(patdata(rows.ePatientTableFullRow.geboren)), CBool(patdata(rows.ePatientTableFullRow.Frei)), patdata(rows.ePatientTableFullRow.befreit_ab), termin, valid) Then
                    gpreis = gpreis + 0.0
                Else
                    If selbst = True Then
                        gpreis = Epreis * prozentsatz
                    Else
                        gpreis = 0.0
                    End If
                End If

            Case eWertstellung.ersterBehandlungstag

            Case eWertstellung.Rezeptdatum

        End Select
        ' Math.Round defaults to banker's rounding, so 0.125 becomes 0.12 here, unlike
        ' RoundCorrect.
        Return Math.Round(gpreis, 2)
    End Function

End Module
