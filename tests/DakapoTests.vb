Imports System
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports Xunit

' Each test calls Dakapo.Transfer as the service does, on a database made anew from src/Dakapo.sql.
Public Class DakapoTests
    ''' <summary>
    ''' The default user for requests, matching the seeded employee 1 (office AB, login anna,
    ''' password geheim).
    ''' </summary>
    Private Const Anna As String = "<Benutzer Login=""anna"" Passwort=""geheim""/>"
    ''' <summary>
    ''' Format slots: {0} is the Vorlaeufig flag, {1} the employee number, {2} the site name and {3}
    ''' the observation records. Project 7 and group Aves are fixed.
    ''' </summary>
    Private Const Sheet As String = "<Datensatz Vorlaeufig=""{0}"" Mitarbeiter=""{1}"" Projekt=""7"" Datum=""2026-05-01"" Fundort=""{2}"" Gruppe=""Aves"" Bemerkung=""""><Daten Typ=""Beobachtung"">{3}</Daten></Datensatz>"
    ''' <summary>
    ''' Format slots: {0} is the employee number and {1} the ArtID. The other attributes are fixed
    ''' and include the provisional site "am Bach" with description "Erle".
    ''' </summary>
    Private Const Observation As String = "<Datensatz Mitarbeiter=""{0}"" Projekt=""7"" ArtID=""{1}"" SE=""Greife"" Stadium=""adult"" Verhalten=""kreisend"" Anzahl=""2"" Datum=""2026-05-01"" Gruppe=""Aves"" VorFundort=""am Bach"" VorBeschreibung=""Erle""/>"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a freshly seeded
    ''' database and empty log folders.
    ''' </summary>
    Public Sub New()
        File.Delete("Dakapo-Test.db")
        If Directory.Exists("Log") Then Directory.Delete("Log", True)
        ' The four log folders are created empty so that tests can count the files the service
        ' writes into them.
        For Each strDir As String In {"Fehler", "In", "Out", "Beobachtung"}
            Directory.CreateDirectory(Path.Combine("Log", strDir))
        Next
        ' The schema script is read from the test output folder and the seed rows are appended to
        ' it. Project 7 has the site K0 'keiner', and office AB already owns sheet 4, which the
        ' numbering and project tests depend on.
        Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dakapo.sql")) & "
            INSERT INTO TR_Büro_Mitarbeiter VALUES (1, 'AB', 'Anna', 'Berg', 'anna', 'geheim'), (2, 'CD', 'Carl', 'Dorn', 'carl', 'pw');
            INSERT INTO TE_Projekt VALUES (7, 'Moor'), (3, 'Heide');
            INSERT INTO TE_Gruppe VALUES ('Aves'), ('Odonata');
            INSERT INTO TR_Projekt_Karte_Ort VALUES (7, 'K1', 'Teich'), (7, 'K2', 'Wiese'), (7, 'K0', 'keiner'), (3, 'K3', 'Sand');
            INSERT INTO TR_Gruppe_SE VALUES ('Aves', 'Singvögel'), ('Aves', 'Greife'), ('Odonata', 'Libellen');
            INSERT INTO TR_SE_Arten VALUES ('Singvögel', 'Turdus merula'), ('Greife', 'Buteo buteo'), ('Libellen', 'Anax imperator');
            INSERT INTO TE_Art VALUES (10, 'Turdus merula', 'Amsel'), (11, 'Buteo buteo', 'Mäusebussard'), (12, 'Anax imperator', 'Große Königslibelle');
            INSERT INTO TR_SE_Stadien_Verhalten VALUES ('Singvögel', 'adult', 'singend'), ('Greife', 'juvenil', 'kreisend'), ('Libellen', 'Larve', 'schwimmend');
            INSERT INTO TE_Synonymtyp VALUES ('dt'), ('en');
            INSERT INTO TR_Art_Synonym VALUES ('Turdus merula', 'en', 'Blackbird'), ('Buteo buteo', 'en', 'Buzzard'), ('Anax imperator', 'en', 'Emperor');
            INSERT INTO TE_Bogenkopf VALUES (4, 'AB', 7, 'Aves', '2026-04-01', 1, '');")
    End Sub

    Private Shared Function Open() As OleDbConnection
        ' The Jet form of the connection string is kept, and Data Source names the file that the
        ' constructor deletes.
        Dim objConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=Dakapo-Test.db")
        objConn.Open()
        Return objConn
    End Function

    Private Shared Sub Execute(ByVal strSQL As String)
        ' Each helper opens and closes its own connection, so only data already written to the
        ' file is visible between calls.
        Dim objConn As OleDbConnection = Open()
        Call New OleDbCommand(strSQL, objConn).ExecuteNonQuery()
        objConn.Close()
    End Sub

    ' Each row of the query as its values joined by "|"
    Private Shared Function Rows(ByVal strSQL As String) As String()
        ' Only the column aliased Zeile is read, so every query passed in must build that column
        ' itself, joining its values with ||.
        Dim objConn As OleDbConnection = Open()
        Dim objRead As OleDbDataReader = New OleDbCommand(strSQL, objConn).ExecuteReader()
        Dim colRows As New List(Of String)
        While objRead.Read()
            colRows.Add(objRead("Zeile") & "")
        End While
        objRead.Close()
        objConn.Close()
        Return colRows.ToArray()
    End Function

    ''' <summary>
    ''' The user element and the request are wrapped in &lt;Dakapo&gt; with an empty
    ''' &lt;Antwort/&gt; for the service to fill. The reply string is parsed back, so a reply that
    ''' is not XML makes LoadXml throw.
    ''' </summary>
    Private Shared Function Transfer(ByVal strAnfrage As String, Optional ByVal strBenutzer As String = Anna) As XmlDocument
        Dim objXML As New XmlDocument
        objXML.LoadXml(New Dakapo().Transfer("<Dakapo>" & strBenutzer & strAnfrage & "<Antwort/></Dakapo>"))
        Return objXML
    End Function

    Private Shared Function Download(ByVal strDaten As String, Optional ByVal strBenutzer As String = Anna) As XmlDocument
        Return Transfer("<Anfrage Typ=""Download"">" & strDaten & "</Anfrage>", strBenutzer)
    End Function

    Private Shared Function Upload(ByVal ParamArray arrSheets() As String) As XmlDocument
        ' All sheets are concatenated into one Kartierbogen data block and always sent as Anna.
        Return Transfer("<Anfrage Typ=""Upload""><Daten Typ=""Kartierbogen"">" & String.Concat(arrSheets) & "</Daten></Anfrage>")
    End Function

    Private Shared Function Values(ByVal objXML As XmlDocument, ByVal strXPath As String) As String()
        ' Returns the values of the matched nodes in document order. The XPath is expected to
        ' select attributes.
        Return objXML.SelectNodes(strXPath).Cast(Of XmlNode)().Select(Function(n) n.Value).ToArray()
    End Function

    Private Shared Function Status(ByVal objXML As XmlDocument) As String
        ' If the answer has no Status attribute, SelectSingleNode returns Nothing and reading
        ' .Value throws.
        Return objXML.SelectSingleNode("Dakapo/Antwort/@Status").Value
    End Function

    <Fact>
    Public Sub UserListIsAnsweredWithoutLogin()
        ' An empty <Benutzer/> element carries no credentials, yet the user list is still expected
        ' to succeed.
        Dim objXML As XmlDocument = Download("<Daten Typ=""Benutzer""/>", "<Benutzer/>")
        Assert.Equal("Erfolgreich", Status(objXML))
        Assert.Equal({"anna", "carl"}, Values(objXML, "//Antwort/Daten[@Typ='Benutzer']/Datensatz/@Login"))
    End Sub

    <Fact>
    Public Sub UnknownLoginIsRefused()
        ' A wrong password must fail and leave <Antwort> without any child elements.
        Dim objXML As XmlDocument = Download("<Daten Typ=""Projektliste""/>", "<Benutzer Login=""anna"" Passwort=""falsch""/>")
        Assert.Equal("Fehlgeschlagen", Status(objXML))
        Assert.Empty(objXML.SelectNodes("//Antwort/*"))
        ' With no <Benutzer> the check throws, and the answer still comes back
        Assert.Equal("Fehlgeschlagen", Status(Download("<Daten Typ=""Projektliste""/>", "")))
    End Sub

    <Fact>
    Public Sub ProjectListIsOrderedByNumber()
        ' Projects 3 (Heide) and 7 (Moor) are expected in number order.
        Dim objXML As XmlDocument = Download("<Daten Typ=""Projektliste""/>")
        Assert.Equal("Erfolgreich", Status(objXML))
        Assert.Equal({"Heide", "Moor"}, Values(objXML, "//Antwort/Daten[@Typ='Projekte']/Datensatz/@Text"))
    End Sub

    <Fact>
    Public Sub ProjectHasTitleAndSitesWithoutKeiner()
        ' Of project 7's three sites, K0 'keiner' is expected to be left out. OrderBy makes the
        ' test ignore the order of the sites.
        Dim objXML As XmlDocument = Download("<Daten Typ=""Projekt""><Datensatz Nr=""7""/></Daten>")
        Assert.Equal("Moor", objXML.SelectSingleNode("//Antwort/Daten[@Typ='Projekt']/@Title").Value)
        Assert.Equal({"Teich", "Wiese"}, Values(objXML, "//Antwort//Daten[@Typ='Fundort']/Datensatz/@Ort").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub GroupListHasAllGroups()
        Dim objXML As XmlDocument = Download("<Daten Typ=""Gruppenliste""/>")
        Assert.Equal({"Aves", "Odonata"}, Values(objXML, "//Antwort/Daten[@Typ='Gruppe']/Datensatz/@Name"))
    End Sub

    <Fact>
    Public Sub GroupHasItsSixBlocks()
        ' Only the Aves data is expected: Odonata's Libellen, Anax imperator and the synonym
        ' Emperor must not appear. Hence there are exactly two synonyms, Blackbird and Buzzard.
        Dim objXML As XmlDocument = Download("<Daten Typ=""Gruppe""><Datensatz Name=""Aves""/></Daten>")
        Assert.Equal("Erfolgreich", Status(objXML))
        Assert.Equal({"Gruppe", "SE", "Stadium_Verhalten", "Art", "Synonymtyp", "Synonym"}, Values(objXML, "Dakapo/Antwort/Daten/@Typ"))
        Assert.Equal({"Greife", "Singvögel"}, Values(objXML, "//Daten[@Typ='SE']/Datensatz/@Name").OrderBy(Function(s) s))
        Assert.Equal({"kreisend", "singend"}, Values(objXML, "//Daten[@Typ='Stadium_Verhalten']/Datensatz/@Verhalten").OrderBy(Function(s) s))
        Assert.Equal({"Amsel", "Mäusebussard"}, Values(objXML, "//Daten[@Typ='Art']/Datensatz/@NameDeutsch").OrderBy(Function(s) s))
        Assert.Equal({"dt", "en"}, Values(objXML, "//Daten[@Typ='Synonymtyp']/Datensatz/@Name"))
        Assert.Equal({"Blackbird"}, Values(objXML, "//Daten[@Typ='Synonym']/Datensatz[@ArtID='10']/@Synonym"))
        Assert.Equal(2, objXML.SelectNodes("//Daten[@Typ='Synonym']/Datensatz").Count)
    End Sub

    <Fact>
    Public Sub FinalSheetsAreNumberedPerProjectAndOffice()
        ' Three final sheets are uploaded: two by employee 1 (office AB) and one by employee 2
        ' (CD). AB already has sheet 4, so it is expected to get 5 and 6, while CD starts at 1.
        ' The site "Neuer Ort" is unknown in project 7.
        Dim objXML As XmlDocument = Upload(
            String.Format(Sheet, 0, 1, "Teich", String.Format(Observation, 1, 10) & String.Format(Observation, 1, -1)),
            String.Format(Sheet, 0, 1, "Neuer Ort", ""),
            String.Format(Sheet, 0, 2, "Teich", ""))
        Assert.Equal("Erfolgreich", Status(objXML))
        Assert.Equal({"4|AB", "5|AB", "6|AB", "1|CD"}, Rows("SELECT Nummer || '|' || Büro AS Zeile FROM TE_Bogenkopf ORDER BY Büro, Nummer"))
        ' The unknown site is expected to be stored on map 'keine', both for the sheet and as a
        ' new project site.
        Assert.Equal({"5|AB|K1|Teich", "6|AB|keine|Neuer Ort", "1|CD|K1|Teich"}, Rows("SELECT Bogen_Nr || '|' || Büro || '|' || Karte || '|' || Ort AS Zeile FROM TR_Projekt_Bogen_Ort ORDER BY Büro, Bogen_Nr"))
        Assert.Equal({"keine"}, Rows("SELECT Karte AS Zeile FROM TR_Projekt_Karte_Ort WHERE Ort = 'Neuer Ort'"))
        ' The observation with ArtID -1 is expected under the name '[keine]'. ORDER BY 1 sorts the
        ' joined text, and 'T' sorts before '[', so Turdus merula comes first.
        Assert.Equal({"5|AB|Turdus merula", "5|AB|[keine]"}, Rows("SELECT Bogenkopf_Nr || '|' || Büro || '|' || [Artname (lat)] AS Zeile FROM TR_Art_Beobachtungen ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub ProvisionalSheetGoesToTempTables()
        ' A provisional sheet (flag 1) by employee 2 is uploaded. It is expected only in the temp
        ' tables, with map 'keine', site 'kein' and the provisional site and description kept.
        Dim objXML As XmlDocument = Upload(String.Format(Sheet, 1, 2, "am Bach", String.Format(Observation, 2, 11)))
        Assert.Equal("Erfolgreich", Status(objXML))
        Assert.Equal({"7|2|am Bach"}, Rows("SELECT Projekt_Nr || '|' || Kartierer || '|' || Vorläufiger_Fundort AS Zeile FROM Temp_Kartierboegen"))
        Assert.Equal({"CD|keine|kein|am Bach|Erle|Buteo buteo"}, Rows("SELECT Büro || '|' || Karte || '|' || Ort || '|' || Vorläufiger_Fundort || '|' || Vorläufiger_Beschreibung || '|' || [Artname (lat)] AS Zeile FROM Temp_Beobachtungen"))
        ' The seeded sheet 4 must remain the only sheet header.
        Assert.Equal(1, Rows("SELECT Nummer AS Zeile FROM TE_Bogenkopf").Length)
    End Sub

    <Fact>
    Public Sub RequestIsLoggedWithPasswordMasked()
        Download("<Daten Typ=""Projektliste""/>")
        ' Exactly one incoming log is expected, with the password replaced by *** and the plain
        ' password absent.
        Dim strLog As String = File.ReadAllText(Directory.GetFiles(Path.Combine("Log", "In")).Single())
        Assert.Contains("Passwort=""***""", strLog)
        Assert.DoesNotContain("geheim", strLog)
        Assert.Single(Directory.GetFiles(Path.Combine("Log", "Out")))
    End Sub

    <Fact>
    Public Sub EncryptionDecodesWhatItEncodes()
        Dim objCE As New ClassEncryption("Schlüssel")
        Dim strEncoded As String = objCE.Encode("Turdus merula, 3 adult")
        Assert.NotEqual("Turdus merula, 3 adult", strEncoded)
        Assert.Equal("Turdus merula, 3 adult", objCE.Decode(strEncoded))
    End Sub

    <Fact>
    Public Sub MalformedXmlIsRefusedAndSaved()
        ' Dakapo is called directly here because the truncated request gets a plain-text reply,
        ' which the Transfer helper could not parse. One file is expected in Log/Fehler.
        Assert.Equal("Anfrage fehlerhaft.", New Dakapo().Transfer("<Dakapo><Benutzer"))
        Assert.Single(Directory.GetFiles(Path.Combine("Log", "Fehler")))
    End Sub

    <Theory>
    <InlineData("Download", "Unbekannt")>
    <InlineData("Upload", "Unbekannt")>
    <InlineData("Loeschen", "Benutzer")>
    Public Sub UnknownRequestOrDataTypeFails(ByVal strAnfrage As String, ByVal strDaten As String)
        Dim objXML As XmlDocument = Transfer("<Anfrage Typ=""" & strAnfrage & """><Daten Typ=""" & strDaten & """/></Anfrage>")
        Assert.Equal("Fehlgeschlagen", Status(objXML))
    End Sub

    <Fact>
    Public Sub BadSheetRollsBackTheWholeUpload()
        ' The second sheet has Vorlaeufig=2, which is neither 0 nor 1. The whole upload is
        ' expected to fail and roll back, so the first sheet's header, sites and observations must
        ' not remain.
        Dim objXML As XmlDocument = Upload(String.Format(Sheet, 0, 1, "Teich", String.Format(Observation, 1, 10)), String.Format(Sheet, 2, 1, "Teich", ""))
        Assert.Equal("Fehlgeschlagen", Status(objXML))
        Assert.Equal({"4"}, Rows("SELECT Nummer AS Zeile FROM TE_Bogenkopf"))
        Assert.Empty(Rows("SELECT Bogen_Nr AS Zeile FROM TR_Projekt_Bogen_Ort UNION ALL SELECT Bogenkopf_Nr FROM TR_Art_Beobachtungen"))
    End Sub

End Class
