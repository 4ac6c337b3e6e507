Imports System.Net
Imports System.Net.Sockets

''' <summary>clsSqlServer against the stand-in SQL Server: login page and databases page.</summary>
Public Class SqlServerTests
    Implements IDisposable

    Private Const Praefix As String = clsSqlServer.DatenbankPraefix
    Private Const Home As String = Praefix & "_Home", Verein As String = Praefix & "_Verein"
    Private ReadOnly _Instanz As New clsTestInstanz(Datenbanken:={Home, Verein})

    Public Sub Dispose() Implements IDisposable.Dispose
        _Instanz.Dispose()
    End Sub

    <Fact>
    Public Sub VerbindungPruefenMeldetDenGrund()
        Dim Fehler As String = Nothing
        Assert.True(_Instanz.Server.VerbindungPruefen(Fehler), Fehler)

        Assert.False(_Instanz.Server(Kennwort:="falsch").VerbindungPruefen(Fehler))
        Assert.Equal("Anmeldung fehlgeschlagen. Bitte Benutzername und Kennwort prüfen.", Fehler)

        ' A port where nothing listens: under Mono the client reports number 0, and its own message is shown.
        Dim Hoerer As New TcpListener(IPAddress.Loopback, 0)
        Hoerer.Start()
        Dim FreierPort As Integer = CType(Hoerer.LocalEndpoint, IPEndPoint).Port
        Hoerer.Stop()
        Dim Niemand As New clsSqlServer With {.Instanz = "127.0.0.1," & FreierPort, .Kennwort = clsTestInstanz.Kennwort}
        Assert.False(Niemand.VerbindungPruefen(Fehler))
        Assert.NotEqual("", Fehler)
    End Sub

    <Fact>
    Public Sub DatenbankenMitGroesseUndBeobachtungen()
        _Instanz.DatenbankAnlegen("Fremd", 1)
        Dim Server As clsSqlServer = _Instanz.Server

        Dim Datenbanken = Server.DatenbankenErmitteln()

        Assert.Equal({Home, Verein}, Datenbanken.Select(Function(D) D.Name))
        Dim Dateien As String() = Directory.GetFiles(Path.Combine(_Instanz.Ordner, "DATA"), Home & "*")
        Dim Seiten As Long = Dateien.Sum(Function(D) (New FileInfo(D).Length + 8191) \ 8192)
        Assert.Equal(Seiten * 8 / 1024, Datenbanken(0).GroesseMB, 6)
        Assert.Equal(3, Server.AnzahlBeobachtungen(Home))
        Assert.Equal(7, Server.AnzahlBeobachtungen(Verein))
        Assert.Equal(-1, Server.AnzahlBeobachtungen("master"))
        Assert.True(Server.DatenbankVorhanden("Fremd"))
        Assert.False(Server.DatenbankVorhanden(Praefix & "_Neu"))
    End Sub

    <Fact>
    Public Sub OffeneVerbindungenZeigtAndereClients()
        Dim Server As clsSqlServer = _Instanz.Server
        ' The program's own (pooled) connection on the database does not count.
        Assert.Equal(3, Server.AnzahlBeobachtungen(Home))
        Assert.Empty(Server.OffeneVerbindungen(Home))

        Using Erste = _Instanz.FremdeVerbindung(Home), Zweite = _Instanz.FremdeVerbindung(Home)
            Assert.Equal({"ANDERER-PC, Auswertung (2 Verbindungen)"}, Server.OffeneVerbindungen(Home))
            Assert.Empty(Server.OffeneVerbindungen(Verein))
        End Using
    End Sub

    <Fact>
    Public Sub BildpfadWirdGeschriebenUndGelesen()
        Dim Server As clsSqlServer = _Instanz.Server
        Assert.Equal("", Server.PicturePathLesen(Home))

        Server.PicturePathSchreiben(Home, "/daten/Bilder")
        Assert.Equal("/daten/Bilder", Server.PicturePathLesen(Home))
        Server.PicturePathSchreiben(Home, "/daten/Bilder für Vögel")
        Assert.Equal("/daten/Bilder für Vögel", Server.PicturePathLesen(Home))
        Assert.Equal("", Server.PicturePathLesen(Verein))
    End Sub

    <Fact>
    Public Sub BenutzerReparierenVerknuepftDenDatenbankbenutzer()
        Dim Fehler As String = Nothing
        Assert.True(_Instanz.Server.BenutzerReparieren(Home, Fehler), Fehler)
        Assert.Contains(clsSqlServer.DatenbankBenutzer & ";" & clsSqlServer.DatenbankBenutzer & ";db_owner", File.ReadAllText(Path.Combine(_Instanz.Ordner, "DATA", Home & ".mdf")))
    End Sub

End Class
