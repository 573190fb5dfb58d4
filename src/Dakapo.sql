-- Schema of the Dakapo database, as the SQL in Dakapo.asmx.vb names it. No rows of data.
CREATE TABLE TR_Büro_Mitarbeiter (Mitarbeiter INTEGER PRIMARY KEY, Büro TEXT, Vorname TEXT, Nachname TEXT, Login TEXT, Passwort TEXT);
CREATE TABLE TE_Projekt (Nr INTEGER PRIMARY KEY, Titel TEXT);
CREATE TABLE TE_Gruppe ([Name (lat)] TEXT PRIMARY KEY);
CREATE TABLE TR_Projekt_Karte_Ort (Projekt_Nr INTEGER, Karte TEXT, Ort TEXT);
CREATE TABLE TR_Gruppe_SE (Gruppen_Name TEXT, SE_Name TEXT);
CREATE TABLE TR_SE_Arten (SE_Name TEXT, [Artname (lat)] TEXT);
CREATE TABLE TE_Art (ArtID INTEGER PRIMARY KEY, [Artname (lat)] TEXT, [Artname (dt)] TEXT);
CREATE TABLE TR_SE_Stadien_Verhalten (SE_Name TEXT, Stadium TEXT, Verhalten TEXT);
CREATE TABLE TE_Synonymtyp (Synonymtyp TEXT PRIMARY KEY);
CREATE TABLE TR_Art_Synonym (Artname TEXT, Synonymtyp TEXT, Synonym TEXT);
CREATE TABLE TE_Bogenkopf (Nummer INTEGER, Büro TEXT, Originalprojekt INTEGER, Gruppen_Name TEXT, Datum TEXT, Kartierer INTEGER, Kommentar TEXT, PRIMARY KEY (Nummer, Büro, Originalprojekt));
CREATE TABLE TR_Projekt_Bogen_Ort (Projekt_Nr INTEGER, Karte TEXT, Ort TEXT, Bogen_Nr INTEGER, Büro TEXT, Originalprojekt INTEGER);
CREATE TABLE TR_Art_Beobachtungen (Bogenkopf_Nr INTEGER, Büro TEXT, Originalprojekt INTEGER, [Artname (lat)] TEXT, Stadium TEXT, Verhalten TEXT, SE_Name TEXT, Anzahl INTEGER);
CREATE TABLE Temp_Kartierboegen (Projekt_Nr INTEGER, Kartierer INTEGER, Datum TEXT, Vorläufiger_Fundort TEXT, Bemerkung TEXT);
CREATE TABLE Temp_Beobachtungen (Projekt_Nr INTEGER, Gruppen_Name TEXT, SE_Name TEXT, Büro TEXT, Kartierer INTEGER, Datum TEXT, Karte TEXT, Ort TEXT, Vorläufiger_Fundort TEXT, Vorläufiger_Beschreibung TEXT, [Artname (lat)] TEXT, Stadium TEXT, Verhalten TEXT, Anzahl INTEGER);
