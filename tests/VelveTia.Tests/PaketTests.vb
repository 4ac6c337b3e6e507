''' <summary>
''' Tests how clsPaket.Laden reports each kind of broken package. One folder is reused: each step
''' writes a new manifest over the last one, and clsPaket's own Speichern writes it.
''' </summary>
Public Class PaketTests
    Implements IDisposable

    Private ReadOnly _Ordner As String = Path.Combine(Path.GetTempPath(), "Paket_" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' Created in advance because the first step loads from a folder that is still empty, and
    ''' Dispose deletes the folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_Ordner)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Ordner, True)
    End Sub

    Private Sub ManifestSchreiben(ParamArray Dateinamen As String())
        Dim Paket As New clsPaket With {.Ordner = _Ordner}
        For Each Dateiname As String In Dateinamen
            Paket.Eintraege.Add(New clsPaket.clsEintrag With {.Name = "A", .Dateiname = Dateiname})
        Next
        Paket.Speichern()
    End Sub

    <Fact>
    Public Sub LadenMeldetFehlendesUndFehlerhaftesManifest()
        ' One instance is reused for every Laden call, so each assertion also shows that the
        ' earlier failure left nothing behind.
        Dim Paket As New clsPaket, Fehler As String = Nothing
        Assert.False(Paket.Laden(_Ordner, Fehler))
        Assert.Contains("keine Datei ""Umzugspaket.xml"" gefunden", Fehler)

        ' The first entry is valid. The second climbs out of the folder, which rejects the whole
        ' manifest.
        ManifestSchreiben("A.bak", "../A.bak")
        Assert.False(Paket.Laden(_Ordner, Fehler))
        Assert.Contains("außerhalb des Paketordners", Fehler)
        ' A rejected manifest leaves no entries, not even the valid one read before the bad one.
        Assert.Empty(Paket.Eintraege)

        ' No arguments gives a readable manifest with zero entries.
        ManifestSchreiben()
        Assert.False(Paket.Laden(_Ordner, Fehler))
        Assert.Equal("Das Paket enthält keine Datenbanken.", Fehler)

        ' Truncated XML under the manifest's name, so it cannot be parsed.
        File.WriteAllText(Path.Combine(_Ordner, clsPaket.ManifestDateiname), "<Umzugspaket")
        Assert.False(Paket.Laden(_Ordner, Fehler))
        Assert.Contains("konnte nicht gelesen werden", Fehler)
    End Sub

End Class
