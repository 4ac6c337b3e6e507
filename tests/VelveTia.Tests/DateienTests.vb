''' <summary>
''' Tests clsDateien's folder copying and its folder-overlap check, each test working under its own
''' temporary folder whose name holds a fresh GUID. xUnit builds a new instance for every test, so
''' no two tests share a folder, and Dispose deletes the folder with all its contents afterwards.
''' </summary>
Public Class DateienTests
    Implements IDisposable

    Private ReadOnly _Ordner As String = Path.Combine(Path.GetTempPath(), "Dateien_" & Guid.NewGuid.ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Ordner, True)
    End Sub

    ''' <summary>
    ''' Builds a source tree with one file at the top and one in a subfolder, so a copy that stops
    ''' after the first file leaves the second uncopied.
    ''' </summary>
    Private Function QuelleAnlegen() As String
        Dim Quelle As String = Path.Combine(_Ordner, "Bilder")
        Directory.CreateDirectory(Path.Combine(Quelle, "Unterordner"))
        File.WriteAllText(Path.Combine(Quelle, "a.jpg"), "aaaa")
        File.WriteAllText(Path.Combine(Quelle, "Unterordner", "b.pdf"), "bb")
        Return Quelle
    End Function

    <Fact>
    Public Sub AbbruchBeendetDasKopierenNachDerErstenDatei()
        Dim Ziel As String = Path.Combine(_Ordner, "Ziel")
        Dim Aufrufe As Integer = 0

        ' The callback sets its ByRef Abbrechen to True on its first call, and OrdnerKopieren must
        ' then return False.
        Assert.False(clsDateien.OrdnerKopieren(QuelleAnlegen(), Ziel, Sub(Datei, Kopiert, Gesamt, ByRef Abbrechen)
                                                                             Aufrufe += 1
                                                                             Abbrechen = True
                                                                         End Sub))

        Assert.Equal(1, Aufrufe)
        ' Exactly one file in the target shows that the file reported to the callback was already
        ' copied when it cancelled.
        Assert.Single(Directory.GetFiles(Ziel, "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub OrdnerUeberschneidenSichNurWennEinerImAnderenLiegt()
        ' Created only so that Directory.Delete in Dispose finds the folder, since this test
        ' writes no files.
        Directory.CreateDirectory(_Ordner)
        Dim Daten As String = Path.Combine(_Ordner, "Daten")
        Assert.True(clsDateien.OrdnerUeberschneidenSich(Path.Combine(Daten, "Sicherung"), Daten))
        ' A trailing separator still names the same folder.
        Assert.True(clsDateien.OrdnerUeberschneidenSich(Daten, Daten & Path.DirectorySeparatorChar))
        ' "Daten2" starts with the text "Daten" but lies outside it, so the check must compare
        ' whole path parts.
        Assert.False(clsDateien.OrdnerUeberschneidenSich(Daten & "2", Daten))
    End Sub

End Class
