-- The database of the sql library and DaldemexCRON in SQLite: sqlite3 daldemex.db < daldemex.sql
-- Tables read with SELECT * keep the column order of the enums in src/rows.vb.
CREATE TABLE Benutzer (lfdnr INTEGER PRIMARY KEY, BenTyp INTEGER, BenName1 TEXT, BenName2 TEXT, BerIK TEXT,
  Vorname TEXT, Geboren DATETIME, Strasse TEXT, PLZ TEXT, Ort TEXT, Telefon TEXT, Schluessel TEXT, Bemerkung TEXT,
  Passwort TEXT, Anzeige TEXT, Berechtigungen TEXT, Zusatzoption TEXT, BenStatus TEXT, Aktiv BIT, Pause BIT,
  Firmenname1 TEXT, Firmenname2 TEXT, skonto TEXT, Befreiung TEXT, Servicedate DATETIME, PWMD5 TEXT,
  Tagesupdate BIT, UpdateUhrzeit INTEGER);
CREATE TABLE Termin (IDX INTEGER PRIMARY KEY, Therapeut INTEGER, Datum DATETIME, Uhrzeit DATETIME,
  Behandlung_IDX INTEGER, Behandlung_2 INTEGER, Bemerkung TEXT, Zugeordnet BIT, Patient INTEGER, Subject TEXT,
  Text TEXT, Kategorie INTEGER, Standort INTEGER, Resource INTEGER, HMVTyp TEXT, Reminder TEXT, Alarm INTEGER);
CREATE TABLE smtpProfile (IDX INTEGER PRIMARY KEY, User_IDX INTEGER, UserName TEXT, Passwort TEXT, Host TEXT,
  Port INTEGER, Absender TEXT);
CREATE TABLE PKartei (IDX INTEGER PRIMARY KEY, Datum DATETIME, IDX_Patient INTEGER, Inhalt TEXT);
CREATE TABLE DB_Version (DB_Version TEXT, DB_Buildscript TEXT, BLOBPath TEXT);
CREATE TABLE Startparameter (Parameter_Name TEXT, Parameter_Value TEXT);
CREATE TABLE Patienten (Satz_Nr INTEGER PRIMARY KEY, Anrede TEXT, Nachname TEXT, Vorname TEXT, geboren DATETIME,
  Strasse TEXT, PLZ TEXT, Ort TEXT, Telefon TEXT, Handy TEXT, Status TEXT, Frei BIT, Kasse TEXT, Bemerkung TEXT,
  Mitgliedsnr TEXT, Therapeut INTEGER, Rg_Empf TEXT, Anrede_2 TEXT, Nachname_2 TEXT, Vorname_2 TEXT, Strasse_2 TEXT,
  PLZ_2 TEXT, Ort_2 TEXT, Angehoer TEXT, Ost_West TEXT, IKKostentr TEXT, befreit_ab DATETIME, befreit_lfd TEXT,
  Indikation TEXT, DiagSchl TEXT, Geschlecht TEXT, Anschreiben TEXT, Anschreiben_2 TEXT, Telefon_2 TEXT,
  Handy_2 TEXT, EMail TEXT, EMail_2 TEXT, Privatpatient BIT);
CREATE TABLE Aerzteverzeichnis (Anrede TEXT, Titel TEXT, Nachname TEXT, Vorname TEXT, IKArzt TEXT, Strasse TEXT,
  PLZ TEXT, Ort TEXT, Telefon TEXT, Fax TEXT, Fachrichtung TEXT, satzzaehler INTEGER PRIMARY KEY, BetrNr TEXT,
  Zahnartzt BIT, Land TEXT, Geschlecht TEXT, Anrede_Brief TEXT, Geburtsdatum DATETIME, Telefon_gesch TEXT,
  Telefon_priv TEXT, Mobil_gesch TEXT, Mobil_priv TEXT, Fax_gesch TEXT, Fax_priv TEXT, Email_gesch TEXT,
  Email_priv TEXT, Web TEXT);
CREATE TABLE Behandlungen_ERGO_64 (IDX INTEGER PRIMARY KEY, Patient INTEGER, Arzt INTEGER, Rezept_Datum DATETIME,
  Rezept_Link TEXT, Soziale_Einrichtung TEXT, Arztbericht TEXT, Arztbericht_Link TEXT, Indikationsschluessel TEXT,
  ICD TEXT, Diagnose TEXT, Anzahl INTEGER, Hausbesuch BIT, Entfernung TEXT, Erstverordnung BIT, Befund TEXT,
  Behandl_1_Schl TEXT, Behandl_2_Schl TEXT, Hausbesuch_Schl TEXT, freigegeben BIT, abgerechnet BIT,
  selbstzahler BIT, auserhalbRegelfall BIT, Behandlungsbegin DATETIME, Gruppentherapie BIT, Unfall BIT, BVG BIT,
  HMVTyp TEXT, Eigentuemer INTEGER, Zuzahlungsbefreit BIT, Status TEXT);
CREATE TABLE Heilmittel (IDX INTEGER PRIMARY KEY, Behandlung_IDX INTEGER, Anzahl INTEGER, Leistung TEXT,
  Beschreibung TEXT, EPreis REAL, GPreis REAL, Zuzahlg REAL, HMType INTEGER);
CREATE TABLE Verguetungssaetze_Neu (Position TEXT, Leistung TEXT, Wertstellung INTEGER, Selbstbeteiligung TEXT,
  AOK REAL, VDAK REAL, Sonstige REAL, Sonstige_1 REAL, Sonstige_2 REAL, Sonstige_3 REAL, Privat_1 REAL, Privat_2 REAL);
CREATE TABLE Krankenkassen (Kassennr TEXT, Kurzbez TEXT, Anrede TEXT, Kassenname TEXT, Strasse TEXT, Plz TEXT,
  Ort TEXT, Saetze INTEGER);
CREATE TABLE Datenannahmestellen (IKDatenstelle TEXT, Name1 TEXT, Name2 TEXT, Strasse TEXT, PLZ TEXT, Ort TEXT,
  Postfach TEXT, PLZ_Postfach TEXT, Telefon TEXT, Fax TEXT, EMail TEXT, Ansprechpartner TEXT,
  Uebertragungsweg TEXT, Zeichensatz TEXT, Verschluesselung TEXT, Bemerkung TEXT);
CREATE TABLE Datenaustausch (Absender TEXT, Empfaenger TEXT, Datenaustauschreferenz INTEGER);
CREATE TABLE DTAFile (Verordnung TEXT, PathFile TEXT, RechngsNr TEXT);
CREATE TABLE Begleitschein (IK_Kasse TEXT, Name_Kasse TEXT, Name_LE TEXT, Vorname_LE TEXT, PLZ_LE TEXT, Ort_LE TEXT,
  Strasse_LE TEXT, IK_LE TEXT, Rechnungsnummer TEXT, Rechnungsdatum TEXT, Anzahl_Anlagen TEXT, Anrede_Adresse TEXT,
  Name_Adresse TEXT, Name2_Adresse TEXT, Strasse_Adresse TEXT, PLZ_Adresse TEXT, Ort_Adresse TEXT, Erzeugt TEXT,
  PLZ_Postfach TEXT, Nummer_Postfach TEXT, DTAFile TEXT, DTAPath TEXT);
CREATE TABLE Standorte (IDX INTEGER PRIMARY KEY, Beschreibung TEXT);
CREATE TABLE Resource (IDX INTEGER PRIMARY KEY, Beschreibung TEXT);

INSERT INTO DB_Version VALUES ('377', '', '');
INSERT INTO Startparameter VALUES ('PrivRechnungNummer', '1'), ('File_ID', '0'), ('Beleg_ID', '0');
