Imports System.Net
Imports System.Net.Sockets

''' <summary>clsSqlServer against the stand-in SQL Server: what the form tests do not reach.</summary>
Public Class SqlServerTests
    Implements IDisposable

    Private Const Praefix As String = clsSqlServer.DatenbankPraefix
    Private Const Home As String = Praefix & "_Home", Verein As String = Praefix & "_Verein"
    Private ReadOnly _Instanz As New clsTestInstanz(Datenbanken:={Home, Verein})

    Public Sub Dispose() Implements IDisposable.Dispose
        _Instanz.Dispose()
    End Sub

    <Fact>
    Public Sub VerbindungPruefenOhneServerMeldetDenGrund()
        ' A port where nothing listens: under Mono the client reports number 0, and its own message is shown.
        Dim Hoerer As New TcpListener(IPAddress.Loopback, 0)
        Hoerer.Start()
        Dim FreierPort As Integer = CType(Hoerer.LocalEndpoint, IPEndPoint).Port
        Hoerer.Stop()
        Dim Niemand As New clsSqlServer With {.Instanz = "127.0.0.1," & FreierPort, .Kennwort = clsTestInstanz.Kennwort}
        Dim Fehler As String = Nothing
        Assert.False(Niemand.VerbindungPruefen(Fehler))
        Assert.NotEqual("", Fehler)
    End Sub

    <Fact>
    Public Sub DatenbankVorhandenUndOhneTblDaten()
        _Instanz.DatenbankAnlegen("Fremd", 1)
        Dim Server As clsSqlServer = _Instanz.Server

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

End Class
