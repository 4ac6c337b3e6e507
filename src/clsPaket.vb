''' <summary>
''' Reads and writes the XML manifest of a move package folder. The manifest records the source
''' computer, the SQL Server details and one entry per database with its backup file and optional
''' document folder. Speichern writes the current properties to Umzugspaket.xml inside Ordner. Laden
''' sets Ordner, clears Eintraege and rebuilds the properties from that file, and it rejects an
''' entry whose paths resolve outside the folder. SicherungsPfad, DokumentePfad and
''' DateienVollstaendig combine Ordner with the relative names stored in each entry, so their
''' results only make sense once Ordner is set, normally by Laden.
''' </summary>
Public Class clsPaket
    Public Const ManifestDateiname As String = "Umzugspaket.xml"
    Public Const DokumenteUnterordner As String = "Dokumente"
    Public Const ErsetztUnterordner As String = "Ersetzt"

    ''' <summary>
    ''' Written as the root attribute ManifestVersion; Laden does not read it back.
    ''' </summary>
    Private Const ManifestVersion As String = "1"

    Public Class clsEintrag
        Public Property Name As String = ""
        Public Property Dateiname As String = ""
        Public Property GroesseMB As Double = 0
        ''' <summary>
        ''' -1 stays in place when the Beobachtungen attribute is missing or not an integer, so it
        ''' marks an unknown count rather than zero.
        ''' </summary>
        Public Property AnzahlBeobachtungen As Integer = -1
        Public Property PicturePathQuelle As String = ""
        Public Property DokumenteOrdner As String = ""
    End Class

    Public Property Ordner As String = ""
    Public Property Rechner As String = ""
    ''' <summary>
    ''' Laden only assigns this when the stored text parses, so a value left over from an earlier
    ''' load or default stays otherwise.
    ''' </summary>
    Public Property Zeitpunkt As Date = Nothing
    Public Property Instanz As String = ""
    Public Property SqlServerVersion As String = ""
    Public Property SqlServerEdition As String = ""
    Public Property MultiBaseCSVersion As String = ""
    ''' <summary>
    ''' Laden falls back to True when the attribute is missing or is not "True" or "False".
    ''' </summary>
    Public Property DokumenteGesichert As Boolean = True
    Public Property Eintraege As New List(Of clsEintrag)

    Public ReadOnly Property ManifestPfad As String
        Get
            Return IO.Path.Combine(Ordner, ManifestDateiname)
        End Get
    End Property

    Public ReadOnly Property GesamtGroesseMB As Double
        Get
            ' An empty Eintraege list gives 0.
            Dim summe As Double = 0
            For Each eintrag As clsEintrag In Eintraege
                summe += eintrag.GroesseMB
            Next
            Return summe
        End Get
    End Property

    Public Sub Speichern()
        Dim einstellungen As New Xml.XmlWriterSettings With {.Indent = True, .Encoding = System.Text.Encoding.UTF8}
        ' XmlWriter.Create replaces any existing manifest at ManifestPfad, and the file is flushed
        ' and closed only when the Using block ends.
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(ManifestPfad, einstellungen)
            writer.WriteStartDocument()
            writer.WriteStartElement("MultiBaseCS_Umzugspaket")
            writer.WriteAttributeString("ManifestVersion", ManifestVersion)
            writer.WriteStartElement("Quelle")
            writer.WriteAttributeString("Rechner", Rechner)
            ' The "s" format is a sortable ISO-style timestamp without a time zone, which
            ' Date.TryParse in Laden can read back.
            writer.WriteAttributeString("Zeitpunkt", Zeitpunkt.ToString("s"))
            writer.WriteAttributeString("Instanz", Instanz)
            writer.WriteAttributeString("SqlServerVersion", SqlServerVersion)
            writer.WriteAttributeString("SqlServerEdition", SqlServerEdition)
            writer.WriteAttributeString("MultiBaseCSVersion", MultiBaseCSVersion)
            ' Boolean.ToString yields "True" or "False", the forms Boolean.TryParse in Laden
            ' accepts.
            writer.WriteAttributeString("DokumenteGesichert", DokumenteGesichert.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("Datenbanken")
            For Each eintrag As clsEintrag In Eintraege
                writer.WriteStartElement("Datenbank")
                writer.WriteAttributeString("Name", eintrag.Name)
                writer.WriteAttributeString("Datei", eintrag.Dateiname)
                ' Invariant culture with two decimals, so 1.5 is written as "1.50" even on systems
                ' that use a decimal comma; Laden parses it with the same culture.
                writer.WriteAttributeString("GroesseMB", eintrag.GroesseMB.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
                writer.WriteAttributeString("Beobachtungen", eintrag.AnzahlBeobachtungen.ToString)
                writer.WriteAttributeString("PicturePath", eintrag.PicturePathQuelle)
                writer.WriteAttributeString("DokumenteOrdner", eintrag.DokumenteOrdner)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndDocument()
        End Using
    End Sub

    Public Function Laden(Paketordner As String, ByRef Fehlertext As String) As Boolean
        Dim dokument As New Xml.XmlDocument
        Fehlertext = ""
        ' Ordner is set before the existence check so that ManifestPfad already points into the
        ' chosen folder. Clearing Eintraege keeps entries from a previous package out of a failed
        ' load, but scalar properties keep their old values until overwritten.
        Ordner = Paketordner
        Eintraege.Clear()
        Try
            If IO.File.Exists(ManifestPfad) = False Then
                Fehlertext = "Im gewählten Ordner wurde keine Datei ""Umzugspaket.xml"" gefunden. Bitte den Ordner wählen, der beim Sichern auf dem alten Rechner entstanden ist."
                Return False
            End If
            dokument.Load(ManifestPfad)
            Dim quelle As Xml.XmlNode = dokument.SelectSingleNode("/MultiBaseCS_Umzugspaket/Quelle")
            If quelle Is Nothing Then
                Fehlertext = "Die Datei ""Umzugspaket.xml"" ist unvollständig oder beschädigt."
                Return False
            End If
            Rechner = AttributLesen(quelle, "Rechner")
            Instanz = AttributLesen(quelle, "Instanz")
            SqlServerVersion = AttributLesen(quelle, "SqlServerVersion")
            SqlServerEdition = AttributLesen(quelle, "SqlServerEdition")
            MultiBaseCSVersion = AttributLesen(quelle, "MultiBaseCSVersion")
            Dim zeit As Date
            ' Date.TryParse uses the current culture; on failure Zeitpunkt is left unchanged.
            If Date.TryParse(AttributLesen(quelle, "Zeitpunkt"), zeit) Then
                Zeitpunkt = zeit
            End If
            Dim gesichert As Boolean
            DokumenteGesichert = If(Boolean.TryParse(AttributLesen(quelle, "DokumenteGesichert"), gesichert), gesichert, True)
            For Each knoten As Xml.XmlNode In dokument.SelectNodes("/MultiBaseCS_Umzugspaket/Datenbanken/Datenbank")
                Dim eintrag As New clsEintrag With {
                    .Name = AttributLesen(knoten, "Name"),
                    .Dateiname = AttributLesen(knoten, "Datei"),
                    .PicturePathQuelle = AttributLesen(knoten, "PicturePath"),
                    .DokumenteOrdner = AttributLesen(knoten, "DokumenteOrdner")
                }
                Dim groesse As Double
                ' Parsed with the invariant culture to match Speichern; on failure GroesseMB stays
                ' 0.
                If Double.TryParse(AttributLesen(knoten, "GroesseMB"), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, groesse) Then
                    eintrag.GroesseMB = groesse
                End If
                Dim anzahl As Integer
                If Integer.TryParse(AttributLesen(knoten, "Beobachtungen"), anzahl) Then
                    eintrag.AnzahlBeobachtungen = anzahl
                End If
                ' Both relative paths are checked before the entry is added. A single entry such
                ' as Datei "..\x.bak" clears every entry collected so far and fails the whole
                ' load.
                If LiegtImPaket(eintrag.Dateiname) = False OrElse LiegtImPaket(eintrag.DokumenteOrdner) = False Then
                    Fehlertext = "Die Datei ""Umzugspaket.xml"" enthält Pfadangaben außerhalb des Paketordners."
                    Eintraege.Clear()
                    Return False
                End If
                Eintraege.Add(eintrag)
            Next
            ' A manifest without any Datenbank node counts as a failed load.
            If Eintraege.Count = 0 Then
                Fehlertext = "Das Paket enthält keine Datenbanken."
                Return False
            End If
            Return True
        Catch ex As Exception
            ' XML syntax errors and file access errors both end up here, with the exception
            ' message appended to the error text.
            Fehlertext = "Die Datei ""Umzugspaket.xml"" konnte nicht gelesen werden: " & ex.Message
            Return False
        End Try
    End Function

    Public Function SicherungsPfad(Eintrag As clsEintrag) As String
        ' Laden has already ensured that Dateiname stays inside the folder.
        Return IO.Path.Combine(Ordner, Eintrag.Dateiname)
    End Function

    Public Function DokumentePfad(Eintrag As clsEintrag) As String
        ' A blank value means no document folder was stored for this entry, and "" is returned
        ' instead of the package folder itself.
        If Eintrag.DokumenteOrdner.Trim = "" Then
            Return ""
        End If
        Return IO.Path.Combine(Ordner, Eintrag.DokumenteOrdner)
    End Function

    Public Function DateienVollstaendig(ByRef Fehlertext As String) As Boolean
        Dim fehlend As New List(Of String)
        Fehlertext = ""
        ' Every entry is checked, so the message lists all missing backup files at once instead of
        ' stopping at the first.
        For Each eintrag As clsEintrag In Eintraege
            If IO.File.Exists(SicherungsPfad(eintrag)) = False Then
                fehlend.Add(eintrag.Dateiname)
            End If
        Next
        If fehlend.Count > 0 Then
            Fehlertext = "Im Paket fehlen folgende Sicherungsdateien: " & String.Join(", ", fehlend.ToArray) & ". Möglicherweise wurde der Ordner nicht vollständig kopiert."
            Return False
        End If
        Return True
    End Function

    Private Function LiegtImPaket(Relativ As String) As Boolean
        ' Blank paths pass, since DokumenteOrdner may legitimately be empty.
        If Relativ.Trim = "" Then
            Return True
        End If
        ' An empty Ordner stands for the current directory. The base ends in exactly one
        ' separator, so that with Ordner "C:\Paket" the path "..\Paket2\a.bak" resolves to
        ' "C:\Paket2\a.bak", does not match the prefix "C:\Paket\", and is rejected.
        Dim basis As String = IO.Path.GetFullPath(If(Ordner = "", ".", Ordner)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim ziel As String = IO.Path.GetFullPath(IO.Path.Combine(If(Ordner = "", ".", Ordner), Relativ))
        ' The comparison ignores case, as Windows paths do. A rooted Relativ makes Path.Combine
        ' return it unchanged, so it is judged by this same prefix test.
        Return ziel.StartsWith(basis, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function AttributLesen(Knoten As Xml.XmlNode, Name As String) As String
        ' Returns "" for a missing node, attribute collection or attribute. Callers therefore
        ' treat an absent value like an empty one, and the TryParse calls in Laden fall back to
        ' their defaults.
        If Knoten Is Nothing OrElse Knoten.Attributes Is Nothing Then
            Return ""
        End If
        Dim attribut As Xml.XmlAttribute = Knoten.Attributes(Name)
        If attribut Is Nothing Then
            Return ""
        End If
        Return attribut.Value
    End Function

End Class
