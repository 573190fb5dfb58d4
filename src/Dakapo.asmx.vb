Imports System.Web.Services
Imports System.Diagnostics
Imports System.Xml
Imports System.Data.OleDb

''' <summary>
''' Web service with a single entry point, Transfer. Transfer takes a request XML, checks the
''' caller, and fills an Antwort element inside that same document. It then returns the whole
''' document, request and answer together, as a string. Every database step opens its own OleDb
''' connection from mConnString.
''' </summary>
<WebService(Namespace:="http://tempuri.org/dorverex/Dakapo")> _
Public Class Dakapo
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Written as the Karte value when a project has no map row for a location yet. Also written as
    ''' the Karte of every preliminary observation.
    ''' </summary>
    Private Const cnstKeineKarte As String = "keine"
    ''' <summary>
    ''' Written as the Ort column of every preliminary observation in Temp_Beobachtungen.
    ''' </summary>
    Private Const cnstKeinFundort As String = "kein"
    Private Const cnstKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    ''' <summary>
    ''' OleDb connection string read from the ConnString app setting. Each data method builds a
    ''' fresh connection from it rather than sharing one.
    ''' </summary>
    Private mConnString As String
    Private objCE As ClassEncryption

    ''' <summary>
    ''' Runs for every instance, so the connection string is read from configuration each time the
    ''' service object is created. A missing ConnString key leaves mConnString as Nothing, and the
    ''' failure only shows up when a connection is opened.
    ''' </summary>
    Public Sub New()
        Me.objCE = New ClassEncryption(cnstKey)
        Me.InitializeComponent()
        ' Read after InitializeComponent, but nothing in between depends on it. Only the database
        ' methods use this value.
        Me.mConnString = System.Configuration.ConfigurationSettings.AppSettings("ConnString")
    End Sub

#Region " Component-Designer-generierter Code "

    'Erforderlich für den Webdienst-Designer
    Private components As System.ComponentModel.IContainer

    'HINWEIS: Die folgende Prozedur ist für den Webdienst-Designer erforderlich
    'Sie kann mit dem Webdienst-Designer modifiziert werden
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Designer disposal: releases the component container before the base web service cleans up.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: Diese Methode ist für den Webdienst-Designer erforderlich
        'Nicht mit dem Code-Editor bearbeiten.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Answers in place: handlers append Daten elements under Dakapo/Antwort of the request
    ''' document itself and set its Status attribute. The request must therefore already contain an
    ''' empty Dakapo/Antwort element. Without it, neither answer data nor status can be written.
    ''' Unparseable input is logged to the error folder and answered with a plain message instead of
    ''' XML.
    ''' </summary>
    <WebMethod()> Public Function Transfer(ByVal strXML As String) As String
        Dim strReturn As String
        Dim objXML As XmlDocument = New XmlDocument

        ' Keine externen Entitäten auflösen
        objXML.XmlResolver = Nothing

        ' LoadXml throws on malformed text. That is the only case that returns the fixed string
        ' rather than the document.
        Try
            objXML.LoadXml(strXML)
        Catch
            ' The raw text is saved because no XmlDocument exists to pass to SaveXML.
            SaveString(strXML, "Fehlerhaft", "ERROR")
            Return "Anfrage fehlerhaft."
        End Try

        ' Logged before any handler changes the document, so the IN folder holds the request as
        ' received, with passwords masked by SaveXML.
        SaveXML(objXML, "Anfrage", "IN")

        Try
            ' VB's And does not short-circuit, so all four lookups always run. A request missing
            ' Benutzer or either Typ attribute throws here and lands in the catch below. When
            ' Benutzer carries neither Login nor Passwort and the request asks to download
            ' Benutzer, the user list is returned without calling AuthPerson. Any other request
            ' goes through the login check.
            If Not CType(objXML.SelectSingleNode("Dakapo/Benutzer"), XmlElement).HasAttribute("Login") And _
                    Not CType(objXML.SelectSingleNode("Dakapo/Benutzer"), XmlElement).HasAttribute("Passwort") And _
                    objXML.SelectSingleNode("Dakapo/Anfrage/@Typ").Value = "Download" And _
                    objXML.SelectSingleNode("Dakapo/Anfrage/Daten/@Typ").Value = "Benutzer" Then
                GetUser(objXML)
                SetStatusOK(objXML)
            ElseIf Not AuthPerson(CType(objXML.SelectSingleNode("Dakapo/Benutzer"), XmlElement)) Then
                SetStatusERR(objXML)
            Else
                ' The outer Typ selects the direction, the inner Daten/@Typ selects the data set.
                ' Unknown values at either level end with status Fehlgeschlagen.
                Select Case objXML.SelectSingleNode("Dakapo/Anfrage/@Typ").Value
                    Case "Download"
                        ' Success is set before the handler runs. A failing handler is overwritten
                        ' by SetStatusERR in the catch, and an unknown Daten type by the Case Else
                        ' below.
                        SetStatusOK(objXML)
                        Select Case objXML.SelectSingleNode("Dakapo/Anfrage/Daten/@Typ").Value
                            Case "Benutzer"
                                GetUser(objXML)
                            Case "Projektliste"
                                GetProjektliste(objXML)
                            Case "Projekt"
                                GetProjekt(objXML)
                            Case "Gruppenliste"
                                GetGruppenliste(objXML)
                            Case "Gruppe"
                                ' Order matters for the reply layout. The copy of the request
                                ' Daten comes first, then the SE, Stadium_Verhalten, Art,
                                ' Synonymtyp and Synonym blocks, in that order. Each of these
                                ' reads Datensatz/@Name from the request, which stays untouched
                                ' during download.
                                CloneGruppe(objXML)
                                GetSE(objXML)
                                GetStadiumVerhalten(objXML)
                                GetArten(objXML)
                                GetSynonymtyp(objXML)
                                GetSynonyme(objXML)
                            Case Else
                                SetStatusERR(objXML)
                        End Select
                    Case "Upload"
                        ' Upload sets no status here: PutBeobachtungen sets Erfolgreich or
                        ' Fehlgeschlagen itself, depending on whether its transaction committed.
                        Select Case objXML.SelectSingleNode("Dakapo/Anfrage/Daten/@Typ").Value
                            Case "Kartierbogen"
                                PutBeobachtungen(objXML)
                            Case Else
                                SetStatusERR(objXML)
                        End Select
                    Case Else
                        SetStatusERR(objXML)
                End Select
            End If

            ' Logged after the handlers so the OUT folder shows the final answer, including
            ' status, with Passwort attributes masked.
            SaveXML(objXML, "Antwort", "OUT")

            ' OuterXml returns the whole document, so the client gets its own request back
            ' together with the filled Antwort.
            strReturn = objXML.OuterXml
        Catch exp As Exception
            ' Exception details go into a separate XML file under the general save path. The
            ' caller only sees status Fehlgeschlagen, and SetStatusERR still needs Dakapo/Antwort
            ' to exist.
            SaveXML(GetErrorXML(exp, "Transfer"), "Exception")
            SetStatusERR(objXML)
            strReturn = objXML.OuterXml
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' Succeeds when at least one TR_Büro_Mitarbeiter row matches both values exactly as given.
    ''' Missing attributes come through GetAttribute as empty strings and are compared like any
    ''' other value.
    ''' </summary>
    Private Function AuthPerson(ByVal xmlelem As XmlElement) As Boolean
        Dim strSQL As String = "select * from TR_Büro_Mitarbeiter where " _
            & "Login=?" _
            & " and Passwort=?"

        Dim objConn As OleDbConnection = New OleDbConnection(mConnString)

        Dim objCmd As OleDbCommand = New OleDbCommand(strSQL, objConn)
        ' OleDb binds ? markers by position, not by name. Login must be added before Passwort to
        ' match the order in the SQL text.
        objCmd.Parameters.Add(New OleDbParameter("Login", xmlelem.GetAttribute("Login")))
        objCmd.Parameters.Add(New OleDbParameter("Passwort", xmlelem.GetAttribute("Passwort")))

        objConn.Open()

        Dim objRead As OleDbDataReader = objCmd.ExecuteReader()
        ' Only row existence matters; no column is read, so duplicate matching rows still yield
        ' True.
        Dim blnFound As Boolean = objRead.HasRows()

        objRead.Close()
        objConn.Close()

        Return blnFound
    End Function

    Private Sub CloneGruppe(ByVal xmldoc As XmlDocument)
        Dim xmlNodeDaten As XmlNode

        xmlNodeDaten = xmldoc.SelectSingleNode("Dakapo/Anfrage/Daten").CloneNode(True)
        xmldoc.SelectSingleNode("Dakapo/Antwort").AppendChild(xmlNodeDaten)
    End Sub

    ''' <summary>
    ''' Lists the species of a group: joins group to SE, SE to species, and species to TE_Art,
    ''' filtered by the requested group name. DISTINCT removes repeats only when ArtID, both names
    ''' and SE all agree. A species that belongs to two SEs of the group therefore appears once per
    ''' SE.
    ''' </summary>
    Private Sub GetArten(ByVal xmldoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        Dim strSql As String
        ' Für die Auswahl
        Dim strName As String

        ' Die Namen für die Kriterien festlegen
        strName = xmldoc.SelectSingleNode("Dakapo/Anfrage/Daten/Datensatz/@Name").Value
        ' Das Statement erstellen
        strSql = "SELECT DISTINCT ArtID, TE_Art.[Artname (lat)] AS ArtLatein, TE_Art.[Artname (dt)] AS ArtDeutsch, TR_SE_Arten.SE_Name AS SE " & _
            "FROM (TR_Gruppe_SE INNER JOIN TR_SE_Arten  ON TR_Gruppe_SE.SE_Name = TR_SE_Arten.SE_Name)  INNER JOIN TE_Art ON TR_SE_Arten.[Artname (lat)] = TE_Art.[Artname (lat)]  " & _
            "WHERE (((TR_Gruppe_SE.Gruppen_Name)=?))"

        ' Same layout as the other list methods: one Daten element typed Art under Antwort,
        ' holding one Datensatz element per row.
        xmlNodeAntwort = xmldoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmldoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "Art")
        ' AppendChild returns the appended Daten node, so xmlNodeDatensatz refers to the container
        ' that receives the rows despite its name.
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmldoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)
        ' Group name passed as the single positional parameter for the ? in the WHERE clause.
        objCmd.Parameters.Add(New OleDbParameter("Gruppen_Name", strName))

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        ' Each row fills the pending element, appends it, then creates a new one. The last element
        ' created after the final row is never appended. With no rows the Daten element stays
        ' empty but is still present.
        While objRead.Read()
            ' Concatenating with an empty string turns DBNull and Nothing into "" so SetAttribute
            ' always gets a string.
            xmlNodeDaten.SetAttribute("ArtID", objRead("ArtID") & "")
            xmlNodeDaten.SetAttribute("NameLatein", objRead("ArtLatein") & "")
            xmlNodeDaten.SetAttribute("NameDeutsch", objRead("ArtDeutsch") & "")
            xmlNodeDaten.SetAttribute("SE", objRead("SE") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmldoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Builds a standalone document with Class, Message and full ToString of the exception. This
    ''' gives SaveXML the same file format for errors as for requests.
    ''' </summary>
    Private Function GetErrorXML(ByVal objException As Exception, Optional ByVal strLocation As String = Nothing) As XmlDocument
        Dim objElem As XmlElement
        Dim objXml As XmlDocument = New XmlDocument
        Dim objRoot As XmlElement = objXml.CreateElement("Exception")

        objXml.AppendChild(objRoot)

        objElem = objXml.CreateElement("Class")
        objElem.SetAttribute("Name", objException.GetType.ToString)
        objRoot.AppendChild(objElem)

        objElem = objXml.CreateElement("Message")
        objElem.SetAttribute("Value", objException.Message)
        objRoot.AppendChild(objElem)

        objElem = objXml.CreateElement("ToString")
        objElem.SetAttribute("Value", objException.ToString)
        objRoot.AppendChild(objElem)

        ' Location is optional: the element is written only when the caller passes a location
        ' text.
        If Not IsNothing(strLocation) Then
            objElem = objXml.CreateElement("Location")
            objElem.SetAttribute("Value", strLocation)
            objRoot.AppendChild(objElem)
        End If

        Return objXml
    End Function

    ''' <summary>
    ''' Returns every group in TE_Gruppe as Daten Typ Gruppe, one Datensatz per row, with the Latin
    ''' name column as Name. The order is whatever the database returns, since the query has no
    ''' ORDER BY.
    ''' </summary>
    Private Sub GetGruppenliste(ByVal xmlDoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        Dim strSql As String

        strSql = "select * from TE_Gruppe"

        xmlNodeAntwort = xmlDoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmlDoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "Gruppe")
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmlDoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        While objRead.Read()
            ' The column name contains a space and parentheses, so it is read by its exact name
            ' string.
            xmlNodeDaten.SetAttribute("Name", objRead("Name (lat)") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmlDoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Returns all projects as Daten Typ Projekte with Nr and Text attributes. The list is sorted
    ''' by number, with the title as a tiebreak.
    ''' </summary>
    Private Sub GetProjektliste(ByVal xmlDoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        Dim strSql As String

        ' Sort order example: projects numbered 2 and 10 come out as 2 then 10 if Nr is a numeric
        ' column.
        strSql = "select * from TE_Projekt order by Nr ASC, Titel ASC"

        xmlNodeAntwort = xmlDoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmlDoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "Projekte")
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmlDoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        While objRead.Read()
            xmlNodeDaten.SetAttribute("Nr", objRead("Nr") & "")
            xmlNodeDaten.SetAttribute("Text", objRead("Titel") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmlDoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Answers a single project: copies the request Daten into Antwort, adds the project title as
    ''' attribute Title on that copy, and nests a Daten Typ Fundort block with one Datensatz per
    ''' location inside the copy's first Datensatz. Both queries share one connection and run one
    ''' after the other.
    ''' </summary>
    Private Sub GetProjekt(ByVal xmlDoc As XmlDocument)
        ' Eine SELECT Command erzeugen
        Dim objCmd As OleDbCommand
        ' Verbindung herstellen
        Dim objConn As OleDbConnection = New OleDbConnection(mConnString)
        ' Ein DataReader ist schneller und verbraucht weniger Ressourcen
        Dim objRead As OleDbDataReader
        Dim objCmdTitle As OleDbCommand
        Dim objReaderTitle As OleDbDataReader
        ' Aktuelles Projekt und SQL
        Dim strProjekt As String = SQLNumber(xmlDoc.SelectSingleNode("Dakapo/Anfrage/Daten/Datensatz/@Nr").Value)
        ' The number is checked by SQLNumber before it is placed into both SQL texts. A
        ' non-numeric Nr throws there, before any XML is changed.
        Dim strSql As String = "select distinct ort from TR_Projekt_Karte_Ort where Projekt_Nr = " & strProjekt
        Dim strTitle As String = "SELECT Titel FROM TE_Projekt WHERE (Nr = " & strProjekt & ")"
        Dim xmlElem As XmlElement
        Dim xmlKnoten As XmlNode
        Dim xmlNodeDatensatz As XmlNode
        Dim xmlNodeDaten As XmlNode

        ' Der Projekt Knoten der Antwort und eine Kopie der Anfrage
        xmlNodeDaten = xmlDoc.SelectSingleNode("Dakapo/Anfrage/Daten").CloneNode(True)

        ' Fundorte abholen und in die Datei übertragen
        xmlKnoten = xmlDoc.SelectSingleNode("Dakapo/Antwort")
        ' From here on the copy, not the request, is filled, so the request part of the reply
        ' stays as the client sent it.
        xmlNodeDatensatz = xmlKnoten.AppendChild(xmlNodeDaten)

        ' The locations hang under the copied Datensatz, not directly under Antwort.
        xmlKnoten = xmlNodeDatensatz.SelectSingleNode("Datensatz")
        xmlElem = xmlDoc.CreateElement("Daten")
        xmlElem.SetAttribute("Typ", "Fundort")
        ' xmlNodeDatensatz now points to the new Fundort container that the read loop fills.
        xmlNodeDatensatz = xmlKnoten.AppendChild(xmlElem)

        ' Den Titel abholen
        objConn.Open()
        ' The title is fetched on the already open connection. The reader is closed before the
        ' location query runs on the same connection.
        objCmdTitle = New OleDbCommand(strTitle, objConn)
        objReaderTitle = objCmdTitle.ExecuteReader()

        ' If the project number does not exist, no Title attribute is added, and the location list
        ' is simply empty.
        If objReaderTitle.Read() Then
            CType(xmlNodeDaten, XmlElement).SetAttribute("Title", objReaderTitle.GetString(0))
        End If

        ' Must close before the next ExecuteReader, because only one open reader per connection is
        ' used here.
        objReaderTitle.Close()

        ' Datenbank öffnen
        objCmd = New OleDbCommand(strSql, objConn)
        objRead = objCmd.ExecuteReader()

        ' Alle auslesen und weitergeben
        While objRead.Read()
            ' Locations named KEINER, in any letter case, are left out of the reply. For example,
            ' "keiner" is skipped while "Keine" is kept.
            If Not CStr(objRead("Ort")).ToUpper.Equals("KEINER") Then
                xmlElem = xmlDoc.CreateElement("Datensatz")
                xmlElem.SetAttribute("Ort", objRead("Ort") & "")
                xmlNodeDatensatz.AppendChild(xmlElem)
            End If
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Returns the SEs of the requested group as Daten Typ SE. Each Datensatz holds the SE name and
    ''' the group name as stored in TR_Gruppe_SE.
    ''' </summary>
    Private Sub GetSE(ByVal xmldoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        ' Für die Auswahl
        Dim strName As String
        Dim strSql As String

        strName = xmldoc.SelectSingleNode("Dakapo/Anfrage/Daten/Datensatz/@Name").Value
        ' The name comes from the request's first Datensatz; a request without that attribute
        ' throws on .Value above.
        strSql = "select * from TR_Gruppe_SE where Gruppen_name = ?"

        xmlNodeAntwort = xmldoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmldoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "SE")
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmldoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)
        objCmd.Parameters.Add(New OleDbParameter("Gruppen_name", strName))

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        While objRead.Read()
            ' Gruppe is taken from the database row, so it shows the stored spelling even where it
            ' differs from the requested name.
            xmlNodeDaten.SetAttribute("Name", objRead("SE_Name") & "")
            xmlNodeDaten.SetAttribute("Gruppe", objRead("Gruppen_Name") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmldoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Returns the stage and behaviour combinations allowed for each SE of the requested group, as
    ''' Daten Typ Stadium_Verhalten. DISTINCT collapses identical SE/Stadium/Verhalten triples that
    ''' the join would otherwise repeat.
    ''' </summary>
    Private Sub GetStadiumVerhalten(ByVal xmldoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        ' Für die Auswahl
        Dim strName As String
        Dim strSql As String

        strName = xmldoc.SelectSingleNode("Dakapo/Anfrage/Daten/Datensatz/@Name").Value
        ' The join to TR_Gruppe_SE limits the rows to SEs that belong to the requested group.
        strSql = "SELECT distinct TR_SE_Stadien_Verhalten.SE_Name AS SE, " & _
            " Stadium, Verhalten" & _
            " FROM TR_SE_Stadien_Verhalten " & _
            " INNER JOIN TR_Gruppe_SE ON TR_SE_Stadien_Verhalten.SE_Name = TR_Gruppe_SE.SE_Name" & _
            " WHERE (((TR_Gruppe_SE.Gruppen_Name)=?))"

        xmlNodeAntwort = xmldoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmldoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "Stadium_Verhalten")
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmldoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)
        objCmd.Parameters.Add(New OleDbParameter("Gruppen_Name", strName))

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        While objRead.Read()
            xmlNodeDaten.SetAttribute("SE", objRead("SE") & "")
            xmlNodeDaten.SetAttribute("Stadium", objRead("Stadium") & "")
            xmlNodeDaten.SetAttribute("Verhalten", objRead("Verhalten") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmldoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Returns every synonym type in TE_Synonymtyp as Daten Typ Synonymtyp. No filter is applied,
    ''' so all groups get the same list.
    ''' </summary>
    Private Sub GetSynonymtyp(ByVal xmldoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        Dim strSql As String

        strSql = "select * from TE_Synonymtyp"

        xmlNodeAntwort = xmldoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmldoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "Synonymtyp")
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmldoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        While objRead.Read()
            xmlNodeDaten.SetAttribute("Name", objRead("Synonymtyp") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmldoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Returns the synonyms of all species in the requested group as Daten Typ Synonym. The rows
    ''' are keyed by ArtID, so the client can match them to the Art block sent just before.
    ''' </summary>
    Private Sub GetSynonyme(ByVal xmldoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        ' Für die Auswahl
        Dim strName As String
        Dim strSql As String

        strName = xmldoc.SelectSingleNode("Dakapo/Anfrage/Daten/Datensatz/@Name").Value
        ' Synonyms are joined by Latin species name. TE_Art is joined only to obtain ArtID, so a
        ' species missing from TE_Art yields no synonym rows.
        strSql = " SELECT DISTINCT ArtID, TR_Art_Synonym.Synonymtyp, TR_Art_Synonym.Synonym " & _
            " FROM ((TR_Gruppe_SE " & _
            " INNER JOIN TR_SE_Arten ON TR_Gruppe_SE.SE_Name = TR_SE_Arten.SE_Name) " & _
            " INNER JOIN TR_Art_Synonym ON TR_SE_Arten.[Artname (lat)] = TR_Art_Synonym.Artname) " & _
            " INNER JOIN TE_Art ON TR_SE_Arten.[Artname (lat)] = TE_Art.[Artname (lat)]" & _
            " WHERE (((TR_Gruppe_SE.Gruppen_Name)=?))"

        xmlNodeAntwort = xmldoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmldoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "Synonym")
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmldoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)
        objCmd.Parameters.Add(New OleDbParameter("Gruppen_Name", strName))

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        While objRead.Read()
            xmlNodeDaten.SetAttribute("ArtID", objRead("ArtID") & "")
            xmlNodeDaten.SetAttribute("Synonymtyp", objRead("Synonymtyp") & "")
            xmlNodeDaten.SetAttribute("Synonym", objRead("Synonym") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmldoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Returns every row of TR_Büro_Mitarbeiter as Daten Typ Benutzer, including the Login and
    ''' Passwort columns. Passwort attributes appear in the returned string; only the copies written
    ''' by SaveXML are masked.
    ''' </summary>
    Private Sub GetUser(ByVal xmlDoc As XmlDocument)
        Dim xmlNodeAntwort As XmlNode
        Dim xmlNodeDaten As XmlElement
        Dim xmlNodeDatensatz As XmlNode

        Dim objCmd As OleDbCommand
        Dim objConn As OleDbConnection
        Dim objRead As OleDbDataReader
        Dim strSql As String

        strSql = "select * from TR_Büro_Mitarbeiter"

        xmlNodeAntwort = xmlDoc.SelectSingleNode("Dakapo/Antwort")
        xmlNodeDaten = xmlDoc.CreateElement("Daten")
        xmlNodeDaten.SetAttribute("Typ", "Benutzer")
        xmlNodeDatensatz = xmlNodeAntwort.AppendChild(xmlNodeDaten)

        ' Erstes Datum anlegen
        xmlNodeDaten = xmlDoc.CreateElement("Datensatz")

        ' Verbindung herstellen
        objConn = New OleDbConnection(mConnString)
        ' Kommando erzeugen
        objCmd = New OleDbCommand(strSql, objConn)

        objConn.Open()
        objRead = objCmd.ExecuteReader()

        ' The attribute names differ from the column names (MitarbeiterID from Mitarbeiter, Buero
        ' from Büro). Changing either side means changing the client too.
        While objRead.Read()
            xmlNodeDaten.SetAttribute("MitarbeiterID", objRead("Mitarbeiter") & "")
            xmlNodeDaten.SetAttribute("Buero", objRead("Büro") & "")
            xmlNodeDaten.SetAttribute("Vorname", objRead("Vorname") & "")
            xmlNodeDaten.SetAttribute("Nachname", objRead("Nachname") & "")
            xmlNodeDaten.SetAttribute("Login", objRead("Login") & "")
            xmlNodeDaten.SetAttribute("Passwort", objRead("Passwort") & "")

            xmlNodeDatensatz.AppendChild(xmlNodeDaten)

            ' Neues Datum anlegen
            xmlNodeDaten = xmlDoc.CreateElement("Datensatz")
        End While

        objRead.Close()
        objConn.Close()
    End Sub

    ''' <summary>
    ''' Stores uploaded mapping sheets. Each child of the Kartierbogen Daten element is one sheet
    ''' with its own Daten Typ Beobachtung list. Final sheets (Vorlaeufig 0) get a running number
    ''' and go into TE_Bogenkopf, TR_Projekt_Bogen_Ort and TR_Art_Beobachtungen. Preliminary sheets
    ''' (Vorlaeufig 1) go into Temp_Kartierboegen and Temp_Beobachtungen. All inserts run in one
    ''' transaction, so one bad sheet discards the whole upload.
    ''' </summary>
    Private Sub PutBeobachtungen(ByVal xmldoc As XmlDocument)
        ' Für die Namen
        Dim objHash As Hashtable
        ' Die laufende Nummer
        Dim intLfdNr As Integer
        ' Wieder der Connection Array mit dem String zusammen basteln
        Dim objCmd As OleDbCommand = New OleDbCommand
        ' One connection and one command are reused for every query and insert. The command gets
        ' the transaction once, and all later statements run inside it.
        Dim objConn As OleDbConnection = New OleDbConnection(mConnString)
        ' Jetzt benöglichen wir einen DataReader um die Fehler auszulesen.
        Dim objReader As OleDbDataReader
        ' Für die Transaktion, die zum Einfügen verwendet werden kann
        Dim objTran As OleDbTransaction

        Dim strSQL As String

        Dim strAnzahl As String
        Dim strArtName As String
        Dim strBemerkung As String
        Dim strBogenkopfNr As String
        Dim strBüro As String
        Dim strDatum As String
        Dim strFundort As String
        Dim strGruppenName As String
        Dim strKartierer As String
        Dim strKarte As String
        Dim strLfdNr As String
        Dim strOrt As String
        Dim strProjekt As String
        Dim strSE As String
        Dim strStadium As String
        Dim strVerhalten As String
        Dim strVorBeschreibung As String
        Dim strVorFundort As String

        Dim xmlKartierbogen As XmlElement

        Try
            ' Die Verbindung öffnen
            objConn.Open()
            ' Everything up to BeginTransaction, the open and the Büro lookup, fails into the
            ' outer catch. Later failures are handled by the inner catch with rollback.
            objCmd.Connection = objConn

            ' Zuerst brauchen wir eine Aufstellung der Bürokürzel und deren Mitarbeiternummern
            objHash = New Hashtable
            ' Die Abfrage machen
            objCmd.CommandText = "SELECT Mitarbeiter, Büro FROM TR_Büro_Mitarbeiter"
            ' Die Daten besorgen
            objReader = objCmd.ExecuteReader()
            ' Jetzt einlesen
            While objReader.Read()
                ' Maps employee number to office code, used for each Büro column below. A
                ' duplicate Mitarbeiter value makes Add throw, and the upload ends in the outer
                ' catch before any insert.
                objHash.Add(CInt(objReader("Mitarbeiter")), CStr(objReader("Büro")))
            End While
            ' Reader wieder schließen
            objReader.Close()

            ' Wir starten eine lokale Transaktion (einfacher geht es nicht dort brauchen wir keine Angst zu haben
            ' das etwas veloren geht.
            objTran = objConn.BeginTransaction()
            ' Diese Transaktion weisen wir unserem Command zu
            objCmd.Transaction = objTran

            ' Any exception inside this block, including conversion errors on attributes, rolls
            ' back every sheet of the request.
            Try
                ' Alle Beobachtungen bearbeiten
                xmlKartierbogen = CType(xmldoc.SelectSingleNode("/*/Anfrage/Daten[@Typ='Kartierbogen']"), XmlElement)
                ' Every child of the Kartierbogen element must be an element: a comment or text
                ' child fails the cast and rolls back the upload.
                For Each xmlKartierer As XmlElement In xmlKartierbogen.ChildNodes
                    ' CDbl accepts "0" and "1" but also forms like "0.0". Text that is not a
                    ' number throws and causes a rollback.
                    If CDbl(xmlKartierer.GetAttribute("Vorlaeufig")) = 0 Then
                        ' Eine vorläufige Nummer von der Oberfläche ist "0"
                        ' Den Bogenkopf ausfüllen und in die richtige Tabelle speichern
                        If SQLDataString(xmlKartierer.GetAttribute("Bemerkung")).Length = 0 Then
                            ' An empty or missing comment is stored as one space rather than an
                            ' empty string.
                            strBemerkung = "' '"
                        Else
                            strBemerkung = "'" & SQLDataString(xmlKartierer.GetAttribute("Bemerkung")) & "'"
                        End If
                        ' An employee number missing from the lookup table returns Nothing, which
                        ' concatenates to the empty literal ''. A non-numeric number makes
                        ' Int32.Parse throw.
                        strBüro = "'" & objHash(Int32.Parse(xmlKartierer.GetAttribute("Mitarbeiter"))) & "'"
                        strDatum = "'" & SQLDataString(xmlKartierer.GetAttribute("Datum")) & "'"
                        strFundort = "'" & SQLDataString(xmlKartierer.GetAttribute("Fundort")) & "'"
                        strGruppenName = "'" & SQLDataString(xmlKartierer.GetAttribute("Gruppe")) & "'"
                        strKartierer = xmlKartierer.GetAttribute("Mitarbeiter")

                        ' Die Lfd. Nr nachschauen
                        objCmd.CommandText = "SELECT MAX(Nummer) AS MaxNr FROM TE_Bogenkopf WHERE (Originalprojekt=" & SQLNumber(xmlKartierer.GetAttribute("Projekt")) & ") AND (Büro=" & strBüro & ")"
                        ' The highest sheet number already used for this project and office is
                        ' read inside the transaction. A second sheet for the same pair in the
                        ' same upload therefore sees the first one's insert.
                        objReader = objCmd.ExecuteReader()
                        objReader.Read()
                        ' MAX over no rows returns one row holding NULL, so Read always finds a
                        ' row and the first sheet of a project/office pair gets number 1.
                        If objReader("MaxNr") Is Convert.DBNull Then
                            ' Wenn kein Projekt da ist gleich 1. ODER noch keine Bögen für unserere Büro und unser Projekt da sind
                            intLfdNr = 1
                        Else
                            ' Example: existing numbers 3 and 7 give MaxNr 7, so this sheet
                            ' becomes 8. A second sheet in the same request for the same pair then
                            ' becomes 9.
                            intLfdNr = CInt(objReader("MaxNr") + 1)
                        End If
                        objReader.Close()

                        strLfdNr = intLfdNr.ToString

                        ' Die Projekt Nr schonmal zwischenspeichern
                        strProjekt = SQLNumber(xmlKartierer.GetAttribute("Projekt"))

                        ' Jetzt können wir endlich das Teil in den Bogenkopf einfügen
                        strSQL = "INSERT INTO TE_Bogenkopf"
                        strSQL += " (Nummer, Büro, Originalprojekt, Gruppen_Name, Datum, Kartierer, Kommentar)"
                        ' The sheet number, office and project written here form the key that the
                        ' location link and the observation rows below repeat.
                        strSQL += " VALUES(" & strLfdNr & ", " & strBüro & ", " & strProjekt & ", " & strGruppenName & ", " & strDatum & ", " & strKartierer & ", " & strBemerkung & ")"

                        objCmd.CommandText = strSQL
                        objCmd.ExecuteNonQuery()

                        ' Nun die Karte und den Ort in die entsprechenden Tabellen eintragen
                        ' Den Wert tragen wir in die Karte ein
                        objCmd.CommandText = "SELECT Karte FROM TR_Projekt_Karte_Ort WHERE (Projekt_Nr=" & strProjekt & ") AND (Ort=" & strFundort & ")"
                        ' Looks up the map assigned to this location in the project, so the sheet
                        ' is linked to the same map as earlier sheets at that place.
                        objReader = objCmd.ExecuteReader()
                        ' The reader is closed in both branches before the next command runs on
                        ' the shared connection.
                        If objReader.Read Then
                            strKarte = "'" & SQLDataString(CStr(objReader("Karte"))) & "'"
                            objReader.Close()
                        Else
                            objReader.Close()
                            ' A location not yet known for this project is registered with the
                            ' keine map. A second sheet for the same location in the same upload
                            ' then finds this row.
                            strKarte = "'" & SQLDataString(cnstKeineKarte) & "'"
                            ' Erst anlegen in der Originaltabelle
                            objCmd.CommandText = "INSERT INTO TR_Projekt_Karte_Ort (Projekt_Nr, Karte, Ort) VALUES(" & strProjekt & ", " & strKarte & ", " & strFundort & ")"
                            objCmd.ExecuteNonQuery()
                        End If

                        ' Jetzt in die Bogen Tabelle schreiben
                        strSQL = "INSERT INTO TR_Projekt_Bogen_Ort"
                        ' Projekt_Nr and Originalprojekt both get the sheet's project number.
                        strSQL += " (Projekt_Nr, Karte, Ort, Bogen_Nr, Büro, Originalprojekt)"
                        strSQL += " VALUES(" & strProjekt & ", " & strKarte & ", " & strFundort & ", " & strLfdNr & ", " & strBüro & ", " & strProjekt & ")"

                        objCmd.CommandText = strSQL
                        objCmd.ExecuteNonQuery()

                        ' Die Beobachtungen anklicken
                        For Each xmlBeobachtung As XmlElement In xmlKartierer.SelectSingleNode("Daten[@Typ='Beobachtung']").ChildNodes
                            ' Daten auslesen
                            strAnzahl = SQLNumber(xmlBeobachtung.GetAttribute("Anzahl"))
                            ' ArtID -1 stands for an observation without a species and is stored
                            ' under the literal name [keine] without a lookup.
                            If xmlBeobachtung.GetAttribute("ArtID").Equals("-1") Then
                                ' Der Name des fehlenden Wertes
                                strArtName = "'[keine]'"
                            Else
                                ' Den Namen aus der ID ermitteln
                                objCmd.CommandText = "SELECT [Artname (lat)] as ArtName FROM TE_Art WHERE (ArtID=" & SQLNumber(xmlBeobachtung.GetAttribute("ArtID")) & ")"
                                ' If no TE_Art row has this ArtID, Read returns False and reading
                                ' the column throws, which rolls back the upload.
                                objReader = objCmd.ExecuteReader()
                                objReader.Read()
                                strArtName = "'" & SQLDataString(CStr(objReader("ArtName"))) & "'"
                                objReader.Close()
                            End If
                            ' Observations carry the sheet's running number. Office and project,
                            ' however, are taken from the observation's own attributes below, not
                            ' from the sheet.
                            strBogenkopfNr = strLfdNr
                            ' Overwrites the sheet's office value, so the observation's
                            ' Mitarbeiter decides the Büro column of this row.
                            strBüro = "'" & SQLDataString(objHash(Int32.Parse(xmlBeobachtung.GetAttribute("Mitarbeiter")))) & "'"
                            strProjekt = SQLNumber(xmlBeobachtung.GetAttribute("Projekt"))
                            strSE = "'" & SQLDataString(xmlBeobachtung.GetAttribute("SE")) & "'"
                            strStadium = "'" & SQLDataString(xmlBeobachtung.GetAttribute("Stadium")) & "'"
                            strVerhalten = "'" & SQLDataString(xmlBeobachtung.GetAttribute("Verhalten")) & "'"

                            ' Eintragen
                            strSQL = "INSERT INTO TR_Art_Beobachtungen"
                            strSQL += " (Bogenkopf_Nr, Büro, Originalprojekt, [Artname (lat)], Stadium, Verhalten, SE_Name, Anzahl)"
                            strSQL += " VALUES(" & strBogenkopfNr & ", " & strBüro & ", " & strProjekt & ", " & strArtName & ", " & strStadium & ", " & strVerhalten & ", " & strSE & ", " & strAnzahl & ")"

                            objCmd.CommandText = strSQL
                            objCmd.ExecuteNonQuery()
                        Next
                    ElseIf CDbl(xmlKartierer.GetAttribute("Vorlaeufig")) = 1 Then
                        ' Wir haben einen Bogenkopf ohne laufende Nummer, und mit vorläufigen Fundort
                        strBemerkung = "'" & SQLDataString(xmlKartierer.GetAttribute("Bemerkung")) & "'"
                        ' Preliminary sheets get no running number and no map link; they are only
                        ' stored in the Temp tables.
                        strDatum = "'" & SQLDataString(xmlKartierer.GetAttribute("Datum")) & "'"
                        strKartierer = SQLNumber(xmlKartierer.GetAttribute("Mitarbeiter"))
                        strProjekt = SQLNumber(xmlKartierer.GetAttribute("Projekt"))
                        strVorFundort = "'" & SQLDataString(xmlKartierer.GetAttribute("Fundort")) & "'"

                        ' Eintragen
                        strSQL = "INSERT INTO Temp_Kartierboegen"
                        strSQL += " (Projekt_Nr, Kartierer, Datum, Vorläufiger_Fundort, Bemerkung)"
                        ' Mitarbeiter and Projekt here pass through SQLNumber, so non-numeric
                        ' values throw and roll back.
                        strSQL += " VALUES(" & strProjekt & ", " & strKartierer & ", " & strDatum & ", " & strVorFundort & ", " & strBemerkung & ")"

                        objCmd.CommandText = strSQL
                        objCmd.ExecuteNonQuery()

                        ' Und jetzt mit den Beobachtungen
                        For Each xmlBeobachtung As XmlElement In xmlKartierer.SelectSingleNode("Daten[@Typ='Beobachtung']").ChildNodes
                            ' Same species handling as for final sheets: -1 becomes [keine], other
                            ' IDs must exist in TE_Art.
                            strAnzahl = SQLNumber(xmlBeobachtung.GetAttribute("Anzahl"))
                            If xmlBeobachtung.GetAttribute("ArtID").Equals("-1") Then
                                ' Der Name des fehlenden Wertes
                                strArtName = "'[keine]'"
                            Else
                                ' Den Namen aus der ID ermitteln
                                objCmd.CommandText = "SELECT [Artname (lat)] as ArtName FROM TE_Art WHERE (ArtID=" & SQLNumber(xmlBeobachtung.GetAttribute("ArtID")) & ")"
                                objReader = objCmd.ExecuteReader()
                                objReader.Read()
                                strArtName = "'" & SQLDataString(CStr(objReader("ArtName"))) & "'"
                                objReader.Close()
                            End If
                            strBüro = "'" & SQLDataString(objHash(Int32.Parse(xmlBeobachtung.GetAttribute("Mitarbeiter")))) & "'"
                            strDatum = "'" & SQLDataString(xmlBeobachtung.GetAttribute("Datum")) & "'"
                            strGruppenName = "'" & SQLDataString(xmlBeobachtung.GetAttribute("Gruppe")) & "'"
                            ' Preliminary observations get the constant placeholders for map and
                            ' location, plus their own preliminary location and description texts.
                            strKarte = "'" & SQLDataString(cnstKeineKarte) & "'"
                            strKartierer = xmlBeobachtung.GetAttribute("Mitarbeiter")
                            strOrt = "'" & SQLDataString(cnstKeinFundort) & "'"
                            strProjekt = SQLNumber(xmlBeobachtung.GetAttribute("Projekt"))
                            strSE = "'" & SQLDataString(xmlBeobachtung.GetAttribute("SE")) & "'"
                            strStadium = "'" & SQLDataString(xmlBeobachtung.GetAttribute("Stadium")) & "'"
                            strVerhalten = "'" & SQLDataString(xmlBeobachtung.GetAttribute("Verhalten")) & "'"
                            strVorBeschreibung = "'" & SQLDataString(xmlBeobachtung.GetAttribute("VorBeschreibung")) & "'"
                            strVorFundort = "'" & SQLDataString(xmlBeobachtung.GetAttribute("VorFundort")) & "'"

                            ' Eintragen
                            strSQL = "INSERT INTO Temp_Beobachtungen"
                            strSQL += " (Projekt_Nr, Gruppen_Name, SE_Name, Büro, Kartierer, Datum, Karte, Ort, Vorläufiger_Fundort, Vorläufiger_Beschreibung, [Artname (lat)], Stadium, Verhalten, Anzahl)"
                            ' Each Temp_Beobachtungen row repeats its own project, group, office,
                            ' mapper and date taken from the observation attributes.
                            strSQL += " VALUES(" & strProjekt & ", " & strGruppenName & ", " & strSE & ", " & strBüro & ", " & strKartierer & ", " & strDatum & ", " & strKarte & ", " & strOrt & ", " & strVorFundort & ", " & strVorBeschreibung & ", " & strArtName & ", " & strStadium & ", " & strVerhalten & ", " & strAnzahl & ")"

                            objCmd.CommandText = strSQL
                            objCmd.ExecuteNonQuery()
                        Next
                    Else
                        ' So wollen wir das garnicht haben!
                        Throw New Exception("Daten-Fehler: Vorlaeufig=" & xmlKartierer.GetAttribute("Vorlaeufig"))
                    End If
                Next

                ' Fertig Commitment
                objTran.Commit()

                ' Wir sind fertig.
                SaveXML(xmldoc, "Beobachtung", "Beobachtung")
                ' Status is set only after Commit. SaveXML catches its own errors, so a failed log
                ' write does not undo committed data.
                SetStatusOK(xmldoc)
            Catch ex As Exception
                ' Rollback has its own handler so that a failing rollback is logged as well and
                ' the original exception is still logged after it.
                Try
                    objTran.Rollback()
                Catch excRb As Exception
                    SaveXML(GetErrorXML(excRb, "PutBeobachtungen/Transaktion/Rollback"), "Exception")
                End Try
                ' Logged with the exception details only; the request itself is not saved on this
                ' path.
                SaveXML(GetErrorXML(ex, "PutBeobachtungen/Transaktion"), "Exception")
                SetStatusERR(xmldoc)
            Finally
                ' Wieder Verbindung schließen
                objConn.Close()
            End Try

            ' RemoveAll clears the uploaded sheets, and the Typ attribute, from the request. The
            ' returned document and the OUT log then carry only the status, not the data sent.
            ' This runs after both commit and rollback, but not when the outer catch is reached.
            xmldoc.SelectSingleNode("Dakapo/Anfrage/Daten").RemoveAll()
        Catch excUp As Exception
            ' Reached when opening the connection or reading the office table fails; no
            ' transaction has been started then.
            SaveXML(GetErrorXML(excUp, "PutBeobachtungen"), "Exception")
            SetStatusERR(xmldoc)
        End Try
    End Sub

    ''' <summary>
    ''' Writes raw text to a timestamped .txt file. Type ERROR, in any letter case, selects
    ''' SavePathError; anything else uses SavePath.
    ''' </summary>
    Private Sub SaveString(ByVal strText As String, Optional ByVal strPrefix As String = "dakapo", Optional ByVal strType As String = "")
        Dim objTextWriter As System.IO.TextWriter
        Dim strNow As String
        Dim strPath As String

        ' The app setting must exist: TrimEnd below runs outside the Try, so a missing key throws
        ' to the caller.
        If strType.ToUpper.Equals("ERROR") Then
            strPath = System.Configuration.ConfigurationSettings.AppSettings("SavePathError")
        Else
            strPath = System.Configuration.ConfigurationSettings.AppSettings("SavePath")
        End If

        ' A trailing backslash is added only if missing, so both "C:\log" and "C:\log\" give the
        ' same folder.
        strPath = strPath.TrimEnd()
        If Not strPath.EndsWith("\") Then strPath &= "\"

        ' The timestamp has one-second resolution. Two writes with the same prefix in the same
        ' second target one file name, and CreateText overwrites it.
        strNow = Format(Now, "yyyy-MM-dd, HH-mm-ss")

        Try
            ' The file name is prefix, space, timestamp and .txt, directly inside the chosen
            ' folder.
            objTextWriter = System.IO.File.CreateText(strPath & strPrefix & " " & strNow & ".txt")

            objTextWriter.Write(strText)
            objTextWriter.Close()
        Catch exp As Exception
            Debug.Write("Exception during SaveString: " & exp.ToString & vbCrLf & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a copy of an XML document to a timestamped .xml file. IN, OUT and BEOBACHTUNG, in any
    ''' letter case, select their own folder setting; anything else uses SavePath. Write errors are
    ''' only sent to debug output, so logging never stops a request.
    ''' </summary>
    Private Sub SaveXML(ByVal xmlDoc As XmlDocument, Optional ByVal strPrefix As String = "dakapo", Optional ByVal strInOut As String = "")
        Dim strNow As String
        Dim strPath As String

        ' Unlike SaveString, there is no error-specific folder: exception documents are passed
        ' without a type and land in SavePath.
        If strInOut.ToUpper.Equals("IN") Then
            strPath = System.Configuration.ConfigurationSettings.AppSettings("SavePathIn")
        ElseIf strInOut.ToUpper.Equals("OUT") Then
            strPath = System.Configuration.ConfigurationSettings.AppSettings("SavePathOut")
        ElseIf strInOut.ToUpper.Equals("BEOBACHTUNG") Then
            strPath = System.Configuration.ConfigurationSettings.AppSettings("SavePathWatch")
        Else
            strPath = System.Configuration.ConfigurationSettings.AppSettings("SavePath")
        End If

        strPath = strPath.TrimEnd()
        If Not strPath.EndsWith("\") Then strPath &= "\"

        strNow = Format(Now, "yyyy-MM-dd, HH-mm-ss")

        Try
            ' Passwörter nicht mitschreiben
            Dim xmlKopie As XmlDocument = CType(xmlDoc.CloneNode(True), XmlDocument)
            ' Every Passwort attribute anywhere in the copy is replaced by three asterisks. The
            ' caller's document is untouched, so the reply still carries the real values.
            For Each xmlPasswort As XmlAttribute In xmlKopie.SelectNodes("//@Passwort")
                xmlPasswort.Value = "***"
            Next

            ' Same naming and one-second collision rule as SaveString; a second save in the same
            ' second with the same prefix replaces the first file.
            xmlKopie.Save(strPath & strPrefix & " " & strNow & ".xml")
        Catch exp As Exception
            Debug.Write("Exception during SaveXML: " & exp.ToString & vbCrLf & exp.Message)
        End Try
    End Sub

    Private Sub SetStatus(ByVal xmldoc As XmlDocument, ByVal strValue As String)
        CType(xmldoc.SelectSingleNode("Dakapo/Antwort"), XmlElement).SetAttribute("Status", strValue)
    End Sub

    ''' <summary>
    ''' Marks the answer as failed. Throws if the document has no Dakapo/Antwort element.
    ''' </summary>
    Private Sub SetStatusERR(ByVal xmldoc As XmlDocument)
        CType(xmldoc.SelectSingleNode("Dakapo/Antwort"), XmlElement).SetAttribute("Status", "Fehlgeschlagen")
    End Sub

    ''' <summary>
    ''' Marks the answer as successful, with the same requirement that Dakapo/Antwort exists.
    ''' </summary>
    Private Sub SetStatusOK(ByVal xmldoc As XmlDocument)
        CType(xmldoc.SelectSingleNode("Dakapo/Antwort"), XmlElement).SetAttribute("Status", "Erfolgreich")
    End Sub

    ' Quotes korrekt maskieren!
    Private Function SQLDataString(ByVal strText As String) As String
        ' Doubles every single quote so that the text can sit inside a quoted SQL literal. For
        ' example, d'Art becomes d''Art, and callers add the outer quotes themselves.
        Return strText.Replace("'", "''")
    End Function

    ' Nur Zahlen unverändert übernehmen
    Private Function SQLNumber(ByVal strText As String) As String
        Dim dblValue As Double

        ' Accepts only what parses as a float in invariant culture. For example, "12", "-1" and
        ' "1.5" pass, while "1,5" and "" throw. The exception rolls back an upload or fails a
        ' download.
        If Not Double.TryParse(strText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblValue) Then
            Throw New Exception("Daten-Fehler: keine Zahl")
        End If

        ' The original text is returned, not a reformatted number, so "1e3" is placed into the SQL
        ' exactly as written.
        Return strText
    End Function

End Class
