Imports Microsoft.Win32

''' <summary>Both runs of the wizard through the program's own classes, joined as
''' frmAssistent.VorgangStarten joins them, against the stand-in SQL Server.</summary>
Public Class UmzugTests
    Implements IDisposable

    Private Const Home As String = clsSqlServer.DatenbankPraefix & "_Home", Verein As String = clsSqlServer.DatenbankPraefix & "_Verein"
    Private ReadOnly _Ordner As String = Path.Combine(Path.GetTempPath(), "Umzug_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _Bilder As String = Path.Combine(_Ordner, "Bilder")
    Private ReadOnly _Paketordner As String = Path.Combine(_Ordner, "Paket")
    Private ReadOnly _Dokumente As String = Path.Combine(_Ordner, "Neu", "Dokumente")
    Private ReadOnly _Quelle As clsTestInstanz

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_Bilder, "2024"))
        File.WriteAllText(Path.Combine(_Bilder, "2024", "amsel.jpg"), "Bild")
        File.WriteAllText(Path.Combine(_Bilder, "liste.pdf"), "Dokument")
        Environment.SetEnvironmentVariable("PUBLIC", Path.Combine(_Ordner, "Public"))
        _Quelle = New clsTestInstanz(Datenbanken:={Home, Verein}, Bildpfad:=_Bilder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Quelle.Dispose()
        Directory.Delete(_Ordner, True)
    End Sub

    ''' <summary>The databases as the databases page lists them.</summary>
    Private Function Datenbanken(Server As clsSqlServer) As List(Of clsSqlServer.clsDatenbank)
        Dim Liste = Server.DatenbankenErmitteln()
        For Each Datenbank In Liste
            Datenbank.AnzahlBeobachtungen = Server.AnzahlBeobachtungen(Datenbank.Name)
            Datenbank.PicturePath = Server.PicturePathLesen(Datenbank.Name)
        Next
        Return Liste
    End Function

    Private Function Sichern(Optional Export As clsExport = Nothing) As String
        Dim Fehler As String = Nothing, Protokoll As New clsProtokoll
        Directory.CreateDirectory(_Paketordner)
        Protokoll.Oeffnen(_Paketordner, "Sicherung")
        If Export Is Nothing Then Export = New clsExport(_Quelle.Server, Protokoll)
        If Not Export.Ausfuehren(Datenbanken(_Quelle.Server), _Paketordner, True, Fehler) Then Return Fehler
        Return ""
    End Function

    Private Function PaketLaden() As clsPaket
        Dim Paket As New clsPaket, Fehler As String = Nothing
        Assert.True(Paket.Laden(_Paketordner, Fehler), Fehler)
        Return Paket
    End Function

    Private Shared Function Befund(Befunde As List(Of clsImport.clsBefund), Bezeichnung As String) As clsImport.clsBefund
        Return Befunde.Single(Function(B) B.Bezeichnung = Bezeichnung)
    End Function

    <Fact>
    Public Sub SicherungLegtDasPaketAn()
        Assert.Equal("", Sichern())

        Assert.True(File.Exists(Path.Combine(_Paketordner, Home & ".bak")))
        Assert.True(File.Exists(Path.Combine(_Paketordner, Verein & ".bak")))
        Assert.Equal("Bild", File.ReadAllText(Path.Combine(_Paketordner, "Dokumente", "1", "2024", "amsel.jpg")))
        Assert.False(Directory.Exists(Path.Combine(_Paketordner, "Dokumente", "2")))
        Assert.Empty(Directory.GetFiles(Path.Combine(_Quelle.Ordner, "Backup")))
        Dim Paket As clsPaket = PaketLaden()
        Assert.Equal({Home, Verein}, Paket.Eintraege.Select(Function(E) E.Name))
        Assert.Equal({3, 7}, Paket.Eintraege.Select(Function(E) E.AnzahlBeobachtungen))
        Assert.All(Paket.Eintraege, Sub(E) Assert.Equal(_Bilder, E.PicturePathQuelle))
        Assert.All(Paket.Eintraege, Sub(E) Assert.Equal("Dokumente\1", E.DokumenteOrdner))
        Assert.Equal("16.0.1000.6", Paket.SqlServerVersion)
        Dim Log As String = Assert.Single(Directory.GetFiles(_Paketordner, "Umzug_Sicherung_*.log"))
        Assert.Contains("Sicherung abgeschlossen.", File.ReadAllText(Log))
    End Sub

    <Fact>
    Public Sub AbbruchBeimKopierenLegtKeinManifestAn()
        Dim Export As New clsExport(_Quelle.Server, New clsProtokoll)
        AddHandler Export.Fortschritt, Sub(Text, Prozent) If Text.StartsWith("Kopiere ") Then Export.Abbrechen()

        Assert.Equal("Der Vorgang wurde abgebrochen.", Sichern(Export))
        Assert.False(File.Exists(Path.Combine(_Paketordner, clsPaket.ManifestDateiname)))
    End Sub

    <Fact>
    Public Sub EinspielenStelltDieDatenbankenWiederHer()
        Assert.Equal("", Sichern())
        Dim Paket As clsPaket = PaketLaden()
        Dim Einstellungen As String = CStr(GetType(clsEinstellungen).GetField("SchluesselSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        Registry.CurrentUser.CreateSubKey(Einstellungen & "\Actions").SetValue("PicturePath", _Bilder)

        Using Ziel As New clsTestInstanz(Datenbanken:={Verein})
            Dim Protokoll As New clsProtokoll, Fehler As String = Nothing
            Dim Import As New clsImport(Ziel.Server, Protokoll)
            Dim Eintraege = Import.ZielZustandErmitteln(Paket)
            Assert.Equal({False, True}, Eintraege.Select(Function(E) E.Vorhanden))
            Assert.Equal(3, Eintraege(1).VorhandenBeobachtungen)

            Dim Befunde = Import.Pruefen(Paket, Eintraege, _Dokumente)
            Assert.All(Befunde, Sub(B) Assert.True(B.Bestanden, B.Bezeichnung & ": " & B.Meldung))
            Protokoll.Oeffnen(_Paketordner, "Einspielen")
            Assert.True(Import.Ausfuehren(Paket, Eintraege, _Dokumente, Fehler), Fehler)

            Assert.Single(Directory.GetFiles(Path.Combine(_Paketordner, clsPaket.ErsetztUnterordner), Verein & "_*.bak"))
            Dim Server As clsSqlServer = Ziel.Server
            Assert.Equal(3, Server.AnzahlBeobachtungen(Home))
            Assert.Equal(7, Server.AnzahlBeobachtungen(Verein))
            Assert.All({Home, Verein}, Sub(Name)
                                           Assert.Contains(clsSqlServer.DatenbankBenutzer & ";" & clsSqlServer.DatenbankBenutzer & ";db_owner", File.ReadAllText(Path.Combine(Ziel.Ordner, "DATA", Name & ".mdf")))
                                           Assert.Equal(_Dokumente, Server.PicturePathLesen(Name))
                                       End Sub)
            Assert.Equal("Dokument", File.ReadAllText(Path.Combine(_Dokumente, "liste.pdf")))
            Assert.Equal("", clsEinstellungen.PicturePathBenutzer())
            Using Schluessel As RegistryKey = Registry.CurrentUser.OpenSubKey(Einstellungen)
                Assert.Equal(Server.Instanz, Schluessel.GetValue("DataBase_ServerName"))
                Assert.Equal(Home, Schluessel.GetValue("DataBase_InitialCatalog"))
            End Using
            Assert.Contains("Umzug abgeschlossen.", File.ReadAllText(Assert.Single(Directory.GetFiles(_Paketordner, "Umzug_Einspielen_*.log"))))
        End Using
    End Sub

    <Fact>
    Public Sub PruefungMeldetJedenMangel()
        Assert.Equal("", Sichern())
        Dim Paket As clsPaket = PaketLaden()

        Using Ziel As New clsTestInstanz("15.0.2000.5", {Verein})
            Dim Eintraege = New clsImport(Ziel.Server, New clsProtokoll).ZielZustandErmitteln(Paket)
            Dim Befunde = New clsImport(Ziel.Server("Gast", "gast"), New clsProtokoll).Pruefen(Paket, Eintraege, _Dokumente)
            Assert.False(Befund(Befunde, "Berechtigung").Bestanden)
            Assert.Contains("älteren SQL-Server-Version", Befund(Befunde, "SQL-Server-Version").Meldung)

            Using Ziel.FremdeVerbindung(Verein)
                File.WriteAllBytes(Paket.SicherungsPfad(Paket.Eintraege(0)), File.ReadAllBytes(Paket.SicherungsPfad(Paket.Eintraege(0))).Take(100).ToArray())
                Befunde = New clsImport(Ziel.Server, New clsProtokoll).Pruefen(Paket, Eintraege, _Dokumente)
            End Using
            Assert.Contains("ANDERER-PC", Befund(Befunde, "Offene Verbindungen").Meldung)
            Assert.False(Befund(Befunde, "Sicherung " & Home).Bestanden)
            Assert.True(Befund(Befunde, "Sicherung " & Verein).Bestanden)

            File.Delete(Paket.SicherungsPfad(Paket.Eintraege(1)))
            Befunde = New clsImport(Ziel.Server, New clsProtokoll).Pruefen(Paket, Eintraege, _Dokumente)
            Assert.Contains(Verein & ".bak", Befund(Befunde, "Vollständigkeit des Pakets").Meldung)
            Assert.False(Befund(Befunde, "Vollständigkeit des Pakets").Bestanden)
        End Using
    End Sub

End Class
