''' <summary>
''' Zero-based column positions for whole rows read with SELECT * from several tables. Each member
''' indexes the string array that getDatensatz returns for one row. Each __Length value is the
''' column count handed to runSelectMultiColSql, so the result grid gets one slot per column. The
''' positions follow the column order the query returns, so adding or reordering a database column
''' shifts every later index and the __Length.
''' </summary>
Public Module rows
    'alle Tabellen namens Konstanten
    'alle Tabellen Attribute namens Konstanten
    Public Enum eAerzteTableFullRow
        Anrede = 0
        Titel = 1
        Nachname = 2
        Vorname = 3
        IKArzt = 4
        Strasse = 5
        PLZ = 6
        Ort = 7
        Telefon = 8
        Fax = 9
        Fachrichtung = 10
        satzzaehler = 11
        BetrNr = 12
        Zahnartzt = 13
        Land = 14
        Geschlecht = 15
        Anrede_Brief = 16
        Geburtsdatum = 17
        Telefon_gesch = 18
        Telefon_priv = 19
        Mobil_gesch = 20
        Mobil_priv = 21
        Fax_gesch = 22
        Fax_priv = 23
        Email_gesch = 24
        Email_priv = 25
        Web = 26
        ''' <summary>
        ''' __Length is not a column: it is one past the last index, here 27 for Web = 26, and
        ''' serves as the column count.
        ''' </summary>
        __Length = 27
    End Enum
    Public Enum ePatientTableFullRow
        Satz_Nr = 0
        Anrede = 1
        Nachname = 2
        Vorname = 3
        geboren = 4
        Strasse = 5
        PLZ = 6
        Ort = 7
        Telefon = 8
        Handy = 9
        Status = 10
        Frei = 11
        Kasse = 12
        Bemerkung = 13
        Mitgliedsnr = 14
        Therapeut = 15
        Rg_Empf = 16
        Anrede_2 = 17
        Nachname_2 = 18
        Vorname_2 = 19
        Strasse_2 = 20
        PLZ_2 = 21
        Ort_2 = 22
        Angehoer = 23
        Ost_West = 24
        IKKostentr = 25
        befreit_ab = 26
        befreit_lfd = 27
        Indikation = 28
        DiagSchl = 29
        Geschlecht = 30
        Anschreiben = 31
        Anschreiben_2 = 32
        Telefon_2 = 33
        Handy_2 = 34
        EMail = 35
        EMail_2 = 36
        Privatpatient = 37
        ''' <summary>
        ''' calcZuzahlungVerordnung reads geboren with CDate, Frei with CBool and befreit_ab as a
        ''' date string, so those columns must hold text those conversions accept.
        ''' </summary>
        __Length = 38
    End Enum
    ''' <summary>
    ''' Seventeen positions, 0 to 16, so __Length is 17.
    ''' </summary>
    Public Enum eTermineTableFullRow
        IDX = 0
        Therapeut = 1
        StartDate = 2
        EndDate = 3
        Behandlung_IDX = 4
        Behandlung_2 = 5
        Bemerkung = 6
        Zugeordnet = 7
        Patient = 8
        Subject = 9
        Text = 10
        Kategorie = 11
        Standort = 12
        Resource = 13
        HMVTyp = 14
        Reminder = 15
        Alarm = 16
        __Length = 17
    End Enum
    ''' <summary>
    ''' LoadDataForUser passes this __Length, 26, to runSelectMultiColSql for SELECT * on Benutzer.
    ''' </summary>
    Public Enum eUserTableFullRow
        IDX = 0
        BenTyp = 1
        BenName1 = 2
        BenName2 = 3
        BerIK = 4
        Vorname = 5
        Geboren = 6
        Strasse = 7
        PLZ = 8
        Ort = 9
        Telefon = 10
        Schluessel = 11
        Bemerkung = 12
        Passwort = 13
        Anzeige = 14
        Berechtigungen = 15
        Zusatzoption = 16
        BenStatus = 17
        Aktiv = 18
        Pause = 19
        Firmenname1 = 20
        Firmenname2 = 21
        skonto = 22
        Befreiung = 23
        Servicedate = 24
        PWMD5 = 25
        __Length = 26
    End Enum
    ''' <summary>
    ''' Full-row layout used by LoadVerordnungDataFullRowFromID; LoadVerordnungDataFromID selects
    ''' only eight columns, so its array does not follow these indices.
    ''' </summary>
    Public Enum eVerordnungTableFullRow
        IDX = 0
        Patient = 1
        Arzt = 2
        Rezept_Datum = 3
        Rezept_Link = 4
        Soziale_Einrichtung = 5
        Arztbericht = 6
        Arztbericht_Link = 7
        Indikationsschluessel = 8
        ICD = 9
        Diagnose = 10
        Anzahl = 11
        Hausbesuch = 12
        Entfernung = 13
        Erstverordnung = 14
        Befund = 15
        Behandl_1_Schl = 16
        Behandl_2_Schl = 17
        Hausbesuch_Schl = 18
        freigegeben = 19
        abgerechnet = 20
        selbstzahler = 21
        auserhalbRegelfall = 22
        Behandlungsbegin = 23
        Gruppentherapie = 24
        Unfall = 25
        BVG = 26
        HMVTyp = 27
        Eigentuemer = 28
        Zuzahlungsbefreit = 29
        Status = 30
        __Length = 31
    End Enum
    ''' <summary>
    ''' calcZuzahlungVerordnung reads Anzahl, Leistung and EPreis from each row of GetHeilmittelData
    ''' through these positions.
    ''' </summary>
    Public Enum eHeilmittelTableFullRow
        IDX = 0
        Behandlung_IDX = 1
        Anzahl = 2
        Leistung = 3
        Beschreibung = 4
        EPreis = 5
        GPreis = 6
        Zuzahlg = 7
        HMType = 8
        __Length = 9
    End Enum
    ''' <summary>
    ''' Layout of the smtpProfile row that getEmailProfileForUser returns.
    ''' </summary>
    Public Enum eEmailProfileTableFullRow
        IDX = 0
        User_IDX = 1
        UserName = 2
        Passwort = 3
        Host = 4
        Port = 5
        Absender = 6
        __Length = 7
    End Enum
End Module
