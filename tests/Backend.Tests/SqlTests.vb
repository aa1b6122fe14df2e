Imports sql

''' <summary>The sql library's public calls on a database made from daldemex.sql.</summary>
Public Class SqlTests
    ''' <summary>
    ''' xUnit builds a new instance for every fact, so each test gets its own database file seeded
    ''' by the constructor. Parallel runs are disabled for the assembly, which matters because
    ''' sql.SQL keeps its connection settings and events in shared state.
    ''' </summary>
    Private ReadOnly db As String = NewDatabase()
    Private ReadOnly errors As New List(Of ErrorEventArgs)
    ''' <summary>
    ''' Kept in a field because RemoveHandler only detaches the same delegate instance that
    ''' AddHandler attached; a fresh lambda would not match.
    ''' </summary>
    Private ReadOnly onError As sql.SQL.DBErrorEventHandler = Sub(s, e) errors.Add(e)

    Public Sub New()
        ' The German culture is set before any call, so dates come back as "16.12.2026 10:00:00"
        ' and decimals as "30,5" in the assertions below.
        UseGermanCulture()
        ' Registers the connection string under the name "Ergosoft64" that every call uses. The
        ' co-payment tests call Init again with True to select the per-appointment-date mode.
        sql.SQL.Init("Data Source=" & db, False)
        ' Seed rows the facts rely on. Patient 5 is exempt from 01.03.2026, and patient 6 is
        ' always ten years old relative to today. Prescription 20 is not exempt while 21 is.
        ' Remedy 30 has HMType 0 and 31 has HMType 1. User 2 has a name with an apostrophe and a
        ' NULL skonto. The rows are written with plain SQLite outside the library, so no DBError
        ' can come from them.
        Exec(db, "INSERT INTO Benutzer (lfdnr, Vorname, BerIK, Strasse, PLZ, Ort, Firmenname1, skonto) VALUES
            (1, 'Anna', '123456789', 'Weg 1', '12345', 'Stadt', 'anna@localhost', '10:3;30:2'), (2, 'O''Neil', '987654321', '', '', '', '', NULL);
          INSERT INTO smtpProfile VALUES (1, 1, 'anna', 'pw', 'smtp.local', 2525, 'anna@localhost');
          INSERT INTO Patienten (Satz_Nr, Anrede, Nachname, Vorname, geboren, Frei, Kasse, Mitgliedsnr, befreit_ab) VALUES
            (5, 'Frau', 'Muster', 'Erika', '1980-05-01 00:00:00', 1, '101', 'A123', '2026-03-01 00:00:00'),
            (6, 'Herr', 'Klein', 'Max', '" & Iso(Date.Today.AddYears(-10)) & "', 0, '101', 'B456', '2026-01-01 00:00:00');
          INSERT INTO Aerzteverzeichnis (satzzaehler, Nachname, IKArzt) VALUES (7, 'Doktor', '999');
          INSERT INTO Krankenkassen VALUES ('101', 'AOK', 'An die', 'AOK Test', 'Kassenweg 1', '11111', 'Kassel', 3);
          INSERT INTO Datenannahmestellen (IKDatenstelle, Name1) VALUES ('555', 'DAV');
          INSERT INTO Verguetungssaetze_Neu (Position, Leistung, Wertstellung, Selbstbeteiligung, AOK) VALUES
            ('54102', 'Ergotherapie', 0, 'J', 30.5), ('54103', 'Befundung', 1, 'J ', 20);
          INSERT INTO Standorte VALUES (1, 'Praxis Mitte'), (2, 'Filiale');
          INSERT INTO Resource VALUES (1, 'Raum 1');
          INSERT INTO Behandlungen_ERGO_64 (IDX, Patient, Arzt, Rezept_Datum, Indikationsschluessel, Anzahl, HMVTyp, Eigentuemer, Zuzahlungsbefreit, Status) VALUES
            (20, 5, 7, '2026-12-01 00:00:00', 'SB1', 6, 'E', 1, 0, 'offen'), (21, 5, 7, '2026-12-01 00:00:00', 'SB2', 6, 'E', 1, 1, 'neu');
          INSERT INTO Heilmittel (IDX, Behandlung_IDX, Anzahl, Leistung, EPreis, HMType) VALUES (30, 20, 6, '54102', 30, 0), (31, 20, 6, '54103', 20, 1);")
        ' Attached only after seeding and Init, so the list holds just the errors raised by the
        ' test's own library calls.
        AddHandler sql.SQL.DBError, onError
    End Sub

    ''' <summary>
    ''' Inserts an appointment row directly, 10:00 to 10:30 on the given ISO date for therapist 1.
    ''' The first argument is a remedy IDX stored in Behandlung_IDX. The category decides which
    ''' lookups count the row: category 2 rows are the ones the "Wahrgenommen" queries return.
    ''' </summary>
    Private Sub Termin(ByVal heilmittel As Integer, ByVal datum As String, ByVal kategorie As Integer)
        Exec(db, "INSERT INTO Termin (Therapeut, Datum, Uhrzeit, Behandlung_IDX, Kategorie) VALUES (1, '" & datum & " 10:00:00', '" & datum & " 10:30:00', " & heilmittel & ", " & kategorie & ")")
    End Sub

    ''' <summary>
    ''' Detaches before asserting, so the shared event stops feeding this instance's list even when
    ''' the assertion fails.
    ''' </summary>
    Private Sub NoDBError()
        RemoveHandler sql.SQL.DBError, onError
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub GenericHelpers()
        Dim rowsLoaded As New List(Of Integer)
        ' LoadEvent passes a row index per loaded row. Over the calls below only 0, 1 and 2
        ' arrive, one per row of the three-row result.
        Dim onLoad As sql.SQL.LoadEventEventHandler = Sub(s, e, n) rowsLoaded.Add(n)
        AddHandler sql.SQL.LoadEvent, onLoad
        Assert.Equal("Data Source=" & db, sql.SQL.getConnectionString("Ergosoft64"))
        ' An unregistered name yields the literal text "NOTHING", not an empty string or Nothing.
        Assert.Equal("NOTHING", sql.SQL.getConnectionString("unbekannt"))
        ' Values go in already quoted, and the bracketed database.schema.table name is accepted
        ' against the SQLite file. The return value is the new IDX: 3, after the two seeded sites.
        Assert.Equal(3, sql.SQL.insertIntoSql("Ergosoft64", "[DALDEMEX].[dbo].[Standorte]", {"Beschreibung"}, {"'Praxis Süd'"}))
        Assert.Equal("Praxis Süd", sql.SQL.runSelectAtomicSql("Ergosoft64", "SELECT Beschreibung FROM Standorte WHERE IDX = 3"))
        Assert.Equal({"Praxis Mitte", "Filiale", "Praxis Süd"}, sql.SQL.runSelectSql("Ergosoft64", "SELECT Beschreibung FROM Standorte ORDER BY IDX"))
        ' The result is indexed (column, row). getDatensatz returns one row with a trailing
        ' Nothing slot beyond the two requested columns.
        Dim multi As String(,) = sql.SQL.runSelectMultiColSql("Ergosoft64", "SELECT IDX, Beschreibung FROM Standorte", 2)
        Assert.Equal(3, sql.SQL.getAnzahlDatensaetze(multi))
        Assert.Equal({"2", "Filiale", Nothing}, sql.SQL.getDatensatz(multi, 1))
        Assert.Equal({0, 1, 2}, rowsLoaded)
        ' With the fourth argument set to 3, the third row is still read in full.
        Dim sized As String(,) = sql.SQL.runSelectMultiColSql("Ergosoft64", "SELECT IDX, Beschreibung FROM Standorte", 2, 3)
        Assert.Equal("Praxis Süd", sql.SQL.getDatensatz(sized, 2)(1))
        RemoveHandler sql.SQL.LoadEvent, onLoad
        sql.SQL.runUpdateAtomicSql("Ergosoft64", "UPDATE Standorte SET Beschreibung = 'Zentrum' WHERE IDX = 1")
        Assert.Equal("Zentrum", sql.SQL.getStandortDescrFromIDX(1))
        ' Returns the identity of the inserted row: 2, since one resource is seeded.
        Assert.Equal(2, sql.SQL.runUpdateAtomicSqlGetIDentity("Ergosoft64", "INSERT INTO Resource (Beschreibung) VALUES ('Raum 2')"))
        ' Pairs elements by position and joins each pair with a space; arrays of different lengths
        ' give Nothing.
        Assert.Equal({"a x", "b y"}, sql.SQL.arrayMerge({"a", "b"}, {"x", "y"}))
        Assert.Null(sql.SQL.arrayMerge({"a"}, {"x", "y"}))
        Assert.Equal("377", sql.SQL.sqlReadBDVersion())
        Assert.Equal("", sql.SQL.sqlReadBDBuildscript())
        ' GetBLOBPath trims the surrounding spaces and appends a backslash, so " /daten/blob "
        ' becomes "/daten/blob\".
        sql.SQL.runUpdateAtomicSql("Ergosoft64", "UPDATE DB_Version SET BLOBPath = ' /daten/blob '")
        Assert.Equal("/daten/blob\", sql.SQL.GetBLOBPath())
        NoDBError()
    End Sub

    <Fact>
    Public Sub DBErrorCodesAndEmptyResults()
        Dim logged As New List(Of LogEventArgs)
        Dim onLog As sql.SQL.logEventEventHandler = Sub(s, e) logged.Add(e)
        AddHandler sql.SQL.logEvent, onLog
        ' A malformed statement yields a single space instead of throwing. It raises exactly one
        ' DBError with code 11, carrying the function name and the SQL text; the second log
        ' message is the label that precedes the command.
        Assert.Equal(" ", sql.SQL.runSelectAtomicSql("Ergosoft64", "SELEC Vorname FROM Benutzer"))
        Assert.Equal(11, errors.Single().ErrCode)
        Assert.Equal("runSelectAtomicSql", errors(0).funName)
        Assert.Equal("SELEC Vorname FROM Benutzer", errors(0).sqlCommand)
        Assert.Equal("sql-Information sqlCommand:", logged(1).msg)
        RemoveHandler sql.SQL.logEvent, onLog

        ' With no matching rows the array still has one row slot (upper bound 0), yet both
        ' counters report zero. runSelectSql returns Nothing rather than an empty array.
        Dim none As String(,) = sql.SQL.runSelectMultiColSql("Ergosoft64", "SELECT Vorname, Ort FROM Benutzer WHERE lfdnr = 99", 2)
        Assert.Equal(0, none.GetUpperBound(1))
        Assert.Equal(0, sql.SQL.getAnzahlDatensaetze(none))
        Assert.Equal(0, sql.SQL.checkSingleDataset(none))
        Assert.Null(sql.SQL.runSelectSql("Ergosoft64", "SELECT Vorname FROM Benutzer WHERE lfdnr = 99"))

        ' Requesting two columns from a one-column query raises code 1. The first row keeps the
        ' value read before the failure, and the rest stays Nothing.
        Dim tooWide As String(,) = sql.SQL.runSelectMultiColSql("Ergosoft64", "SELECT Vorname FROM Benutzer ORDER BY lfdnr", 2)
        Assert.Equal(1, errors(1).ErrCode)
        Assert.Equal({"Anna", Nothing, Nothing}, sql.SQL.getDatensatz(tooWide, 0))
        ' A read that ends in an error leaves its reader open; the next write still goes through.
        sql.SQL.runSelectMultiColSql("Ergosoft64", "SELECT IDX FROM Standorte", 1, 0)
        Assert.Equal(1, errors(2).ErrCode)
        sql.SQL.runUpdateAtomicSql("Ergosoft64", "UPDATE Standorte SET Beschreibung = 'Zentrum' WHERE IDX = 1")
        Assert.Equal("Zentrum", sql.SQL.getStandortDescrFromIDX(1))

        ' Points the library at a file inside a folder that does not exist. runSelectSql then
        ' returns Nothing and reports code 12, the fourth error of this test.
        sql.SQL.Init("Data Source=" & Path.Combine(db & ".fehlt", "daldemex.db"))
        Assert.Null(sql.SQL.runSelectSql("Ergosoft64", "SELECT Vorname FROM Benutzer"))
        Assert.Equal(12, errors(3).ErrCode)
        ' Detached directly rather than through NoDBError, because this test expects errors in the
        ' list.
        RemoveHandler sql.SQL.DBError, onError
    End Sub

    <Fact>
    Public Sub AppointmentsInsertUpdateRemove()
        ' Returns the new IDX. GetTerminFromIDX gives 16 slots: the first argument lands in slot
        ' 1, category, Standort and resource in slots 11 to 13, times come in German format, and a
        ' trailing Nothing ends the array.
        Dim id As Integer = sql.SQL.InsertTermin(1, #12/16/2026 10:00#, #12/16/2026 10:30#, 30, "Bem", "Ergo", "Text", 2, 1, 1)
        Assert.Equal({"1", "1", "16.12.2026 10:00:00", "16.12.2026 10:30:00", "30", "0", "Bem", "", "", "Ergo", "Text", "2", "1", "1", "", Nothing}, sql.SQL.GetTerminFromIDX(id))
        ' The six-argument overload rewrites slot 1 and both times.
        sql.SQL.UpdateTermin(id, 2, #12/17/2026 9:00#, #12/17/2026 9:45#, 2, 1)
        Assert.Equal({"2", "17.12.2026 09:00:00", "17.12.2026 09:45:00"}, sql.SQL.GetTerminFromIDX(id).Skip(1).Take(3))
        ' Two more overloads follow, without and with a category; only the latter's 5 is checked.
        sql.SQL.UpdateTermin(id, 1, #12/18/2026 9:00#, #12/18/2026 9:45#)
        sql.SQL.UpdateTermin(id, 1, #12/18/2026 9:00#, #12/18/2026 9:45#, 5)
        Assert.Equal(5, sql.SQL.GetTerminKategorie(id))
        ' The overload without a leading number changes only the times, so slot 1 keeps the "1"
        ' set above.
        sql.SQL.UpdateTermin(id, #12/19/2026 8:00#, #12/19/2026 8:30#)
        sql.SQL.UpdateTerminKategorie(id, 6)
        ' Text with an apostrophe is stored intact.
        sql.SQL.UpdateTerminDescription(id, "Neu", "O'Text")
        sql.SQL.UpdateTerminStandort(id, "2")
        sql.SQL.UpdateTerminResource(id, "1")
        Assert.Equal({"1", "19.12.2026 08:00:00", "19.12.2026 08:30:00", "30", "0", "Bem", "", "", "Neu", "O'Text", "6", "2", "1"}, sql.SQL.GetTerminFromIDX(id).Skip(1).Take(13))
        Assert.False(sql.SQL.isTerminZugeordnet(id))
        ' Zugeordnet is set by plain SQL, since no call in this test sets it.
        sql.SQL.runUpdateAtomicSql("Ergosoft64", "UPDATE Termin SET Zugeordnet = 1 WHERE IDX = " & id)
        Assert.True(sql.SQL.isTerminZugeordnet(id))
        ' ClearTermin empties both time slots while the row remains, so RemoveTermin is still
        ' needed to delete it.
        sql.SQL.ClearTermin(id)
        Assert.Equal({"", ""}, sql.SQL.GetTerminFromIDX(id).Skip(2).Take(2))
        sql.SQL.RemoveTermin(id)
        ' For a removed IDX the lookup still returns an array, with Nothing in slot 0, and the
        ' category lookup returns 0.
        Assert.Null(sql.SQL.GetTerminFromIDX(id)(0))
        Assert.Equal(0, sql.SQL.GetTerminKategorie(id))
        NoDBError()
    End Sub

    <Fact>
    Public Sub AppointmentsOfUserAndPatient()
        ' Three appointments go to user 1, one of them with Standort 2 and one on 20.12. One more
        ' goes to user 2, which no user-1 query may return.
        sql.SQL.InsertTermin(1, #12/16/2026 10:00#, #12/16/2026 10:30#, 30, "", "Erster", "", 2, 1, 1)
        sql.SQL.InsertTermin(1, #12/16/2026 11:00#, #12/16/2026 11:30#, 30, "", "Zweiter", "", 2, 2, 1)
        sql.SQL.InsertTermin(1, #12/20/2026 11:00#, #12/20/2026 11:30#, 30, "", "Später", "", 2, 1, 1)
        sql.SQL.InsertTermin(2, #12/16/2026 12:00#, #12/16/2026 12:30#, 30, "", "Andere", "", 2, 1, 1)
        ' Patient is set by SQL, linking the first and third appointments to patient 5.
        sql.SQL.runUpdateAtomicSql("Ergosoft64", "UPDATE Termin SET Patient = 5 WHERE IDX IN (1, 3)")
        Dim all As String(,) = sql.SQL.LoadTermineForUser("Anna")
        ' Column 9 holds the description text, and the three rows come in date order.
        Assert.Equal({"Erster", "Zweiter", "Später"}, {0, 1, 2}.Select(Function(i) all(9, i)))
        Dim day As String(,) = sql.SQL.LoadTermineForUser("Anna", #12/16/2026#, #12/17/2026#)
        ' The end date 17.12. excludes the appointment on 20.12.; the third slot exists but is
        ' Nothing.
        Assert.Equal({"Erster", "Zweiter", Nothing}, {0, 1, 2}.Select(Function(i) day(9, i)))
        Dim site As String(,) = sql.SQL.LoadTermineForUser("Anna", #12/16/2026#, #12/17/2026#, 2)
        ' Adding Standort 2 narrows the day to the second appointment.
        Assert.Equal({"Zweiter", Nothing}, {0, 1}.Select(Function(i) site(9, i)))
        Dim byId As String(,) = sql.SQL.LoadTermineForUser(1, #12/16/2026#, #12/17/2026#)
        Assert.Equal(2, sql.SQL.getAnzahlDatensaetze(byId))
        Assert.Equal({"Erster", "Zweiter"}, {0, 1}.Select(Function(i) byId(9, i)))
        ' Takes the bounds as German-format strings. Column 12 holds the Standort given at insert,
        ' 1 and 2.
        Dim time As String(,) = sql.SQL.LoadTermineForUserTime(1, "16.12.2026 00:00:00", "17.12.2026 00:00:00")
        Assert.Equal({"1", "2"}, {0, 1}.Select(Function(i) time(12, i)))
        ' Only appointments 1 and 3 carry patient 5, and both fall inside December.
        Dim patient As String(,) = sql.SQL.LoadTermineForPatient(5, #12/1/2026#, #12/31/2026#)
        Assert.Equal({"Erster", "Später"}, {0, 1}.Select(Function(i) patient(9, i)))
        NoDBError()
    End Sub

    <Fact>
    Public Sub AppointmentsOfRemedies()
        ' Remedy 30 gets two appointments inserted out of date order and remedy 31 gets one; all
        ' three belong to prescription 20.
        Termin(30, "2026-12-03", 1)
        Termin(30, "2026-12-02", 2)
        Termin(31, "2026-12-04", 2)
        Assert.Equal(2, sql.SQL.getAnzahlDatensaetze(sql.SQL.GetTermineFromHeilmittelIDX(30)))
        ' Looked up by prescription IDX, all three appointments come back in insertion order
        ' rather than by date.
        Assert.Equal({"03.12.2026 10:00:00", "02.12.2026 10:00:00", "04.12.2026 10:00:00"}, sql.SQL.LoadTermine(20))
        ' Only the category 2 appointments are returned.
        Assert.Equal({"02.12.2026 10:00:00", "04.12.2026 10:00:00"}, sql.SQL.LoadTermineWahrgenommen(20))
        ' Restricted to remedy 30 (HMType 0) and sorted by date, so the 02.12. row comes first and
        ' the 03.12. one second.
        Dim primary As String(,) = sql.SQL.LoadTermineFuerPrimaeresHM(20)
        Assert.Equal({"02.12.2026 10:00:00", "2", "2", "1", Nothing}, sql.SQL.getDatensatz(primary, 0))
        Assert.Equal("03.12.2026 10:00:00", primary(0, 1))
        ' The W variant keeps only the category 2 row of remedy 30.
        Assert.Equal(1, sql.SQL.getAnzahlDatensaetze(sql.SQL.LoadWTermineFuerPrimaeresHM(20)))
        ' An unknown prescription gives Nothing from the array call but an empty result from
        ' LoadTermine.
        Assert.Null(sql.SQL.LoadTermineFuerPrimaeresHM(99))
        Assert.Empty(sql.SQL.LoadTermine(99))
        ' Goes from remedy 30 through prescription 20 to patient 5 and returns the first name,
        ' then the last name.
        Assert.Equal("Erika Muster", sql.SQL.LoadPatientNameForTerminBehaIDX(30))
        NoDBError()
    End Sub

    <Fact>
    Public Sub UsersAndProfiles()
        Assert.Equal("Anna", sql.SQL.LoadUserFromIDX(1))
        ' The full row is indexed by the rows.eUserTableFullRow enumeration; in the seed,
        ' Firmenname1 holds the mail address.
        Assert.Equal("anna@localhost", sql.SQL.LoadUserDataFromIDX(1)(rows.eUserTableFullRow.Firmenname1))
        ' Looked up by IK, the result is name, street, postcode and town, then a trailing Nothing.
        Assert.Equal({"Anna", "Weg 1", "12345", "Stadt", Nothing}, sql.SQL.LoadUserDataFromIK("123456789"))
        ' Names with an apostrophe are passed unescaped and still match, here and below.
        Assert.Equal({"Anna", "O'Neil"}, user.LoadAllUsers())
        Assert.Equal("987654321", user.LoadIKForUser("O'Neil"))
        Assert.Equal("123456789", user.LoadIKForUser(1))
        Assert.Equal("O'Neil", user.LoadNameForUser(2))
        Assert.Equal("Anna", user.LoadNameForUser("123456789"))
        Assert.Equal("2", user.LoadIDForUser("O'Neil"))
        Assert.Equal("987654321", user.LoadDataForUser("O'Neil")(rows.eUserTableFullRow.BerIK))
        Assert.Equal("Weg 1", user.LoadDataForUser(1)(rows.eUserTableFullRow.Strasse))
        Assert.Equal("smtp.local", user.getEmailProfileForUser(1)(rows.eEmailProfileTableFullRow.Host))
        ' User 2 has no mail profile, so the returned array has Nothing in slot 0.
        Assert.Null(user.getEmailProfileForUser(2)(0))
        ' The skonto text "10:3;30:2" is split into day/percent pairs.
        Dim skonto As tools.skonto.sSkonto() = user.getSkontoForUser(1)
        Assert.Equal({10, 30}, skonto.Select(Function(s) s.Tage))
        Assert.Equal({3.0, 2.0}, skonto.Select(Function(s) s.Prozent))
        ' A NULL skonto column and an unknown user both yield an empty array.
        Assert.Empty(user.getSkontoForUser(2))
        Assert.Empty(user.getSkontoForUser(99))
        NoDBError()
    End Sub

    <Fact>
    Public Sub PatientsAndDoctors()
        Assert.Equal({"Frau", "Muster", "Erika", "01.05.1980 00:00:00", Nothing}, sql.SQL.LoadPatientFromID(5))
        ' The String overload returns the same fields as the Integer one.
        Assert.Equal({"Frau", "Muster", "Erika", "01.05.1980 00:00:00", Nothing}, sql.SQL.LoadPatientFromID("5"))
        Assert.Equal("01.03.2026 00:00:00", sql.SQL.LoadPatientFullRowFromID(5)(rows.ePatientTableFullRow.befreit_ab))
        ' Slot 4 carries the Satz_Nr of the match.
        Assert.Equal("5", sql.SQL.LoadPatientFromVersNummer("A123")(4))
        Assert.Equal("Erika Muster", sql.SQL.LoadPatientVornameNachnameFromID("5"))
        ' An unknown patient gives a single space, the separator between two empty names.
        Assert.Equal(" ", sql.SQL.LoadPatientVornameNachnameFromID("99"))
        ' Boolean columns come back as "True"/"False" text.
        Assert.Equal("True", sql.SQL.LoadPatientEverythingFromID(5)(rows.ePatientTableFullRow.Frei))
        Assert.Equal("Max", sql.SQL.LoadPatientEverythingFromID("6")(rows.ePatientTableFullRow.Vorname))
        Assert.Equal("Doktor", sql.SQL.LoadArztFromID(7)(rows.eAerzteTableFullRow.Nachname))
        Assert.Equal("999", sql.SQL.LoadArztFromID("7")(rows.eAerzteTableFullRow.IKArzt))
        ' The seed stores "999" only in IKArzt, so the LANR lookup matches on that column.
        Assert.Equal("7", sql.SQL.LoadArztFromLANR("999")(rows.eAerzteTableFullRow.satzzaehler))
        NoDBError()
    End Sub

    <Fact>
    Public Sub InsurersTariffsAndLocations()
        Assert.Equal({"An die", "AOK Test", "Kassenweg 1", "11111", "Kassel", Nothing}, sql.SQL.LoadKasseDataFromIK("101"))
        Assert.Equal("101", sql.SQL.LoadKasseDataFromKurzbez("AOK"))
        Assert.Equal("DAV", sql.SQL.LoadDatenstelleDataFromIK("555")(1))
        Assert.Equal(2, sql.SQL.LoadVSatzForPatientNo(5))
        ' An unknown patient gives 0.
        Assert.Equal(0, sql.SQL.LoadVSatzForPatientNo(99))
        ' Amounts use a German decimal comma. Unset tariff columns come back as empty strings,
        ' followed by a trailing Nothing.
        Assert.Equal({"30,5", "", "", "", "", "", "", "", Nothing}, sql.SQL.LoadAbrechnungssatz("54102"))
        Assert.Equal("J", sql.SQL.LoadSelbstbeteiligung("54102"))
        Assert.Equal("Ergotherapie", sql.SQL.LoadAbrechnungssatzLeitungsbeschreibung("54102"))
        Dim sites As String(,) = sql.SQL.LoadStandorte()
        Assert.Equal({"Praxis Mitte", "Filiale"}, {0, 1}.Select(Function(i) sites(1, i)))
        Assert.Equal("2", sql.SQL.LoadIDXForStandort("Filiale"))
        ' An unknown site gives a single space, the same empty marker runSelectAtomicSql returns.
        Assert.Equal(" ", sql.SQL.LoadIDXForStandort("Nirgendwo"))
        Assert.Equal("Raum 1", sql.SQL.getResourceDescrFromIDX(1))
        NoDBError()
    End Sub

    <Fact>
    Public Sub PrescriptionsAndRemedies()
        Assert.Equal(1, verordnung.LoadEigentuemerForVerordnung(20))
        Assert.Equal("E", verordnung.LoadVerordnungDataFullRowFromID(20)(rows.eVerordnungTableFullRow.HMVTyp))
        Assert.Equal({"5", "7", "01.12.2026 00:00:00", "SB1"}, verordnung.LoadVerordnungDataFromID(20).Take(4))
        ' Read from the Zuzahlungsbefreit column, which is 0 on prescription 20 and 1 on 21.
        Assert.False(verordnung.LoadZuzahlstatusVerordnungFromID(20))
        Assert.True(verordnung.LoadZuzahlstatusVerordnungFromID(21))
        Dim ofPatient As String(,) = verordnung.LoadVerordnungDataFromPatientID(5)
        Assert.Equal({"20", "21"}, {0, 1}.Select(Function(i) ofPatient(0, i)))
        Assert.Equal("offen", verordnung.LoadVerordnungStatusFromID(20))
        ' Matching on patient, doctor, prescription date and HMV type returns both seeded
        ' prescriptions.
        Dim pdf417 As String(,) = verordnung.LoadVerordnungDataFromPDF417(5, 7, #12/1/2026#, "E")
        Assert.Equal(2, sql.SQL.getAnzahlDatensaetze(pdf417))
        Assert.Equal({"20", "21"}, {0, 1}.Select(Function(i) pdf417(0, i)))
        Assert.Equal(30, sql.SQL.GetHeilmittelIDX(20))
        ' Prescription 20 maps to remedy 30, while IDX 0 matches nothing and gives 0.
        Assert.Equal(0, sql.SQL.GetHeilmittelIDX(0))
        Dim remedies As String(,) = sql.SQL.GetHeilmittelData(20)
        ' Row 1 is remedy 31: EPreis reads "20", unset columns are empty strings, and HMType is
        ' "1".
        Assert.Equal({"31", "20", "6", "54103", "", "20", "", "", "1", Nothing}, sql.SQL.getDatensatz(remedies, 1))
        NoDBError()
    End Sub

    <Fact>
    Public Sub BillingNumbersAndFiles()
        ' With no stored reference the value reads as zero, padded to five digits; 42 later reads
        ' "00042".
        Assert.Equal("00000", sql.SQL.GetDatenaustauschreferenz("IK1", "IK2"))
        sql.SQL.SetDatenaustauschreferenz("IK1", "IK2", 42)
        Assert.Equal("00042", sql.SQL.GetDatenaustauschreferenz("IK1", "IK2"))
        sql.SQL.DeleteDatenaustauschreferenz("IK1", "IK2")
        ' The delete removes the row for the IK pair, leaving the table empty.
        Assert.Equal("0", sql.SQL.runSelectAtomicSql("Ergosoft64", "SELECT COUNT(*) FROM Datenaustausch"))
        sql.SQL.SetFileID(7)
        Assert.Equal(7, sql.SQL.GetFileID())
        sql.SQL.ResetFileID()
        Assert.Equal(0, sql.SQL.GetFileID())
        sql.SQL.SetBelegID(9)
        Assert.Equal(9, sql.SQL.GetBelegID())
        sql.SQL.ResetBelegID()
        Assert.Equal(0, sql.SQL.GetBelegID())
        Dim number As Integer
        ' Each call advances the stored PrivRechnungNummer start parameter and returns it through
        ' the ByRef argument: 1, then 2.
        Assert.True(sql.SQL.getNextRechnungsnummer(number))
        Assert.Equal(1, number)
        Assert.True(sql.SQL.getNextRechnungsnummer(number))
        Assert.Equal(2, number)
        sql.SQL.InsertDTAFile("V1", "/dta/a.dta")
        ' The optional third argument fills RechngsNr.
        sql.SQL.InsertDTAFile("V2", "/dta/b.dta", "R-7")
        Assert.Equal("/dta/a.dta", sql.SQL.ReadDTAFile("V1"))
        Assert.Equal("R-7", sql.SQL.runSelectAtomicSql("Ergosoft64", "SELECT RechngsNr FROM DTAFile WHERE Verordnung = 'V2'"))
        sql.SQL.DeleteDTAFile("V1")
        ' A deleted entry reads as a single space.
        Assert.Equal(" ", sql.SQL.ReadDTAFile("V1"))
        Dim bs As New sql.SQL.sBegleitschein
        bs.IK_Kasse = "101"
        bs.Name_LE = "O'Neil"
        bs.DTAPath = "/dta"
        bs.Rechnungsdatum = "16.12.2026"
        bs.Erzeugt = "16.12.2026 10:00"
        sql.SQL.InsertBegleitschein(bs)
        ' SQLite's || yields NULL if any operand is NULL. The empty field between the double bars
        ' therefore shows that the unset Vorname_LE is stored as an empty string.
        Assert.Equal("101|O'Neil||/dta|16.12.2026|16.12.2026 10:00", sql.SQL.runSelectAtomicSql("Ergosoft64", "SELECT IK_Kasse || '|' || Name_LE || '|' || Vorname_LE || '|' || DTAPath || '|' || Rechnungsdatum || '|' || Erzeugt FROM Begleitschein"))
        sql.SQL.runUpdateAtomicSql("Ergosoft64", "DELETE FROM Startparameter WHERE Parameter_Name = 'PrivRechnungNummer'")
        ' Without the start parameter the call returns False and resets the number to 0.
        Assert.False(sql.SQL.getNextRechnungsnummer(number))
        Assert.Equal(0, number)
        NoDBError()
    End Sub

    <Fact>
    Public Sub CoPaymentOfPrescription()
        ' Appointments of remedy 30: 10.02. comes before befreit_ab, 10.03. after it, and
        ' 05.01.2027 in the next year, all in category 2. The 11.03. appointment is in category 1
        ' and is not charged in either mode.
        Termin(30, "2026-02-10", 2)
        Termin(30, "2026-03-10", 2)
        Termin(30, "2027-01-05", 2)
        Termin(30, "2026-03-11", 1)
        ' Per appointment date: 10.02. before befreit_ab and 05.01.2027 after New Year are charged
        ' 3.00 each (Behandlungstage), the first day is charged 6 x 2.00 (ersterBehandlungstag), plus 10.00.
        sql.SQL.Init("Data Source=" & db, True)
        Dim total As Double
        Assert.True(zuzahlung.calcZuzahlungVerordnung(5, 20, total))
        Assert.Equal(28.0, total)
        ' By the prescription's own flag (not exempt): three appointments are charged.
        sql.SQL.ReInitZuzahlung(False)
        zuzahlung.calcZuzahlungVerordnung(5, 20, total)
        ' Three charged days at 3.00, the 6 x 2.00 first day and 10.00 give 9 + 12 + 10 = 31.
        Assert.Equal(31.0, total)
        ' Once the prescription is flagged exempt, the flag mode charges nothing.
        sql.SQL.runUpdateAtomicSql("Ergosoft64", "UPDATE Behandlungen_ERGO_64 SET Zuzahlungsbefreit = 1 WHERE IDX = 20")
        zuzahlung.calcZuzahlungVerordnung(5, 20, total)
        Assert.Equal(0.0, total)
        sql.SQL.ReInitZuzahlung(True)
        ' Back in date mode, patient 6 is always under 18 and pays nothing.
        zuzahlung.calcZuzahlungVerordnung(6, 20, total)
        Assert.Equal(0.0, total)
        ' For a single appointment, remedy 54102 at price 30.0 costs 3.0 before the exemption date
        ' and 0 after it; 54103 costs 0 on the same date.
        Assert.Equal(3.0, zuzahlung.calcZuzahlungTermin("54102", 30.0, "10.02.2026", 5))
        Assert.Equal(0.0, zuzahlung.calcZuzahlungTermin("54102", 30.0, "10.03.2026", 5))
        Assert.Equal(0.0, zuzahlung.calcZuzahlungTermin("54103", 30.0, "10.02.2026", 5))
        NoDBError()
    End Sub

    <Fact>
    Public Sub CoPaymentExemptionRules()
        Dim valid As Boolean
        sql.SQL.Init("Data Source=" & db, True)
        ' The arguments are birth date, patient flag, exemption start, appointment date,
        ' prescription flag, and a ByRef validity result. Within the start year and on or after
        ' the start date, the patient is exempt.
        Assert.True(zuzahlung.isZuzahlungsbefreit(#5/1/1980#, True, "01.03.2026", "31.12.2026", False, valid))
        Assert.True(valid)
        Assert.False(zuzahlung.isZuzahlungsbefreit(#5/1/1980#, True, "01.03.2026", "28.02.2026", False, valid))
        ' Exemption does not carry into the next calendar year.
        Assert.False(zuzahlung.isZuzahlungsbefreit(#5/1/1980#, True, "01.03.2026", "01.01.2027", False, valid))
        ' In date mode, the prescription flag alone does not exempt a patient whose own flag is
        ' False.
        Assert.False(zuzahlung.isZuzahlungsbefreit(#5/1/1980#, False, "01.03.2026", "10.03.2026", True, valid))
        ' Born 16.12.2008, the patient is still 17 on 15.12.2026 and therefore exempt.
        Assert.True(zuzahlung.isZuzahlungsbefreit(#12/16/2008#, False, "01.01.2026", "15.12.2026", False, valid))
        ' An unparseable start date gives False and sets valid to False.
        Assert.False(zuzahlung.isZuzahlungsbefreit(#5/1/1980#, True, "kein Datum", "10.03.2026", True, valid))
        Assert.False(valid)
        sql.SQL.ReInitZuzahlung(False)
        ' In flag mode, the prescription flag exempts the patient even with empty dates.
        Assert.True(zuzahlung.isZuzahlungsbefreit(#5/1/1980#, False, "", "", True, valid))
        ' Turning 18 on the day counts as older than 18; a birth date one day later does not.
        Assert.True(zuzahlung.aelterAls18(#12/15/2008#, #12/15/2026#))
        Assert.False(zuzahlung.aelterAls18(#12/16/2008#, #12/15/2026#))
        ' Halves round away from zero, so 1.25 gives 1.3 and -1.25 gives -1.3, whereas
        ' Math.Round's default to-even rule would give 1.2.
        Assert.Equal(1.3, zuzahlung.RoundCorrect(1.25, 1))
        Assert.Equal(-1.3, zuzahlung.RoundCorrect(-1.25, 1))
        NoDBError()
    End Sub
End Class
