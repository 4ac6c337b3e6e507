Imports Microsoft.Win32

''' <summary>The pages of frmAssistent, driven through its own buttons against the stand-in SQL Server,
''' and the checks of clsImport behind the check page.</summary>
Public Class AssistentTests
    Implements IDisposable

    ''' <summary>
    ''' Both names carry clsSqlServer.DatenbankPraefix, which the wizard evidently filters on:
    ''' DatenbankenWerdenAngebotenUndGewaehlt adds a database named "Fremd" without the prefix and
    ''' still expects exactly these two in the list.
    ''' </summary>
    Private Const Home As String = clsSqlServer.DatenbankPraefix & "_Home", Verein As String = clsSqlServer.DatenbankPraefix & "_Verein"
    ''' <summary>
    ''' The GUID in "N" format (32 hex digits, no dashes) gives each test its own temp folder, so
    ''' repeated or parallel runs never share files; pictures and packages both live under it so
    ''' Dispose removes everything at once.
    ''' </summary>
    Private ReadOnly _Ordner As String = Path.Combine(Path.GetTempPath(), "Assistent_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _Bilder As String = Path.Combine(_Ordner, "Bilder")
    Private ReadOnly _Paketordner As String = Path.Combine(_Ordner, "Paket")

    Public Sub New()
        ' "Bild" written by File.WriteAllText is four bytes, which is where the "4 Byte" shown on
        ' the target folder page comes from; the 2024 subfolder lets the backup test check that
        ' subfolders are copied too.
        Directory.CreateDirectory(Path.Combine(_Bilder, "2024"))
        File.WriteAllText(Path.Combine(_Bilder, "2024", "amsel.jpg"), "Bild")
        ' PUBLIC is set for the whole process on every construction, so any path the code under
        ' test builds from it falls inside the temp folder and is deleted with it.
        Environment.SetEnvironmentVariable("PUBLIC", Path.Combine(_Ordner, "Public"))
    End Sub

    ''' <summary>
    ''' xUnit creates a new instance per test and calls Dispose after each one, so the recursive
    ''' delete clears that test's folder only.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Ordner, True)
    End Sub

    ''' <summary>
    ''' Renders each item as its text plus " [x]" when checked; an unchecked item stays bare, which
    ''' is why the regexes end in "\[x\]$" to tell the two apart.
    ''' </summary>
    Private Shared Function Eintraege(Liste As CheckedListBox) As String()
        Return Enumerable.Range(0, Liste.Items.Count).Select(Function(i) Liste.Items(i).ToString & If(Liste.GetItemChecked(i), " [x]", "")).ToArray()
    End Function

    ''' <summary>A package of the given databases in _Paketordner, written by the backup run.</summary>
    Private Sub PaketSichern(Instanz As clsTestInstanz)
        ' Three Weiter in the default mode lead welcome → login → databases → target folder, with
        ' every database preselected; the last Weiter runs the backup, and the assertion makes a
        ' failed backup show up here instead of at PaketLaden.
        Using T As New clsAssistentTreiber(Instanz)
            T.Weiter() : T.Weiter() : T.Weiter()
            T.Form.btnZielordner.EditValue = _Paketordner
            T.Weiter()
            Assert.Equal("Die Sicherung ist abgeschlossen", T.Form.pageAbschluss.Text)
        End Using
    End Sub

    Private Function PaketLaden() As clsPaket
        ' Laden reports its failure through the ByRef Fehler, which becomes the assertion message,
        ' so a broken package fails with its reason.
        Dim Paket As New clsPaket, Fehler As String = Nothing
        Assert.True(Paket.Laden(_Paketordner, Fehler), Fehler)
        Return Paket
    End Function

    ''' <summary>Restore mode up to the conflicts page, with the package of a source instance.</summary>
    Private Function ZuDenKonflikten(Ziel As clsTestInstanz) As clsAssistentTreiber
        ' The source instance only produces the package and is disposed before the target wizard
        ' starts, so the files in _Paketordner are all that carries over to the restore.
        Using Quelle As New clsTestInstanz(Datenbanken:={Home, Verein}, Bildpfad:=_Bilder)
            PaketSichern(Quelle)
        End Using
        ' Not disposed here: the caller owns the returned driver and closes it in its own Using.
        Dim T As New clsAssistentTreiber(Ziel)
        ' Mode 1 is restore; two Weiter then reach the package page rather than the database page.
        T.Form.rgModus.EditValue = 1
        T.Weiter() : T.Weiter()
        T.Form.btnPaketordner.EditValue = _Paketordner
        T.Weiter()
        Assert.Same(T.Form.pageKonflikte, T.Seite)
        Return T
    End Function

    <Fact>
    Public Sub StartUndSchritteDesGewaehltenModus()
        Using Instanz As New clsTestInstanz(Datenbanken:={Home}), T As New clsAssistentTreiber(Instanz)
            Assert.Same(T.Form.pageWillkommen, T.Seite)
            Assert.Equal(2, T.Form.rgModus.Properties.Items.Count)
            Assert.Equal(168, T.Form.wizard.Image.Width)
            Assert.Equal(64, T.Form.wizard.HeaderImage.Width)
            Assert.NotNull(T.Form.btnDatenbankenAlle.Image)
            Assert.NotNull(T.Form.btnZielKeine.Image)

            ' Mode 0 is the default, so the first two steps go to login and then database
            ' selection; two Zurueck walk back to the start one page each.
            T.Weiter()
            Assert.Same(T.Form.pageAnmeldung, T.Seite)
            T.Weiter()
            Assert.Same(T.Form.pageDatenbanken, T.Seite)
            T.Zurueck() : T.Zurueck()
            Assert.Same(T.Form.pageWillkommen, T.Seite)

            ' In mode 1 the second Weiter lands on pagePaket, and Zurueck returns to login, so the
            ' mode changes the path after login only; no message boxes are expected along the way.
            T.Form.rgModus.EditValue = 1
            T.Weiter() : T.Weiter()
            Assert.Same(T.Form.pagePaket, T.Seite)
            T.Zurueck()
            Assert.Same(T.Form.pageAnmeldung, T.Seite)
            Assert.Empty(T.Meldungen)
        End Using
    End Sub

    <Fact>
    Public Sub AnmeldungPrueftDieVerbindung()
        ' The driver is created without the instance, so the login page shows its defaults,
        ' checked against the constants; the instance is only reached later through its port.
        Using Instanz As New clsTestInstanz(), T As New clsAssistentTreiber()
            T.Weiter()
            Assert.Equal(clsSqlServer.StandardInstanz, T.Form.txtInstanz.EditValue)
            Assert.Equal(clsSqlServer.StandardBenutzer, T.Form.txtBenutzer.EditValue)
            Assert.Equal(clsTestInstanz.Kennwort, T.Form.txtKennwort.EditValue)
            ' Integrated security must disable both user and password; Or and And evaluate both
            ' sides, so each field is checked in each state.
            T.Form.chkIntegriert.Checked = True
            Assert.False(T.Form.txtBenutzer.Enabled Or T.Form.txtKennwort.Enabled)
            T.Form.chkIntegriert.Checked = False
            Assert.True(T.Form.txtBenutzer.Enabled And T.Form.txtKennwort.Enabled)

            ' A blank instance counts as none. The prefix in the dialog caption is replaced so the
            ' text comparison holds whatever DatenbankPraefix is.
            T.Form.txtInstanz.EditValue = " "
            T.Weiter()
            Assert.StartsWith("MultiBaseCS Umzugsassistent|Kein Server angegeben", T.LetzteMeldung.Replace(clsSqlServer.DatenbankPraefix & " ", "MultiBaseCS "))
            ' "host,port" is SqlClient's form for connecting straight to a TCP port, so no Browser
            ' lookup is needed.
            T.Form.txtInstanz.EditValue = "127.0.0.1," & Instanz.Port
            T.Form.txtBenutzer.EditValue = ""
            T.Weiter()
            ' A missing user is reported in the status label, not by a message box, and no
            ' connection is tried.
            Assert.Equal("Es wurde kein Benutzer angegeben.", T.Form.lblAnmeldungStatus.Text)
            T.Form.txtBenutzer.EditValue = "sa"
            T.Form.txtKennwort.EditValue = "falsch"
            T.Klicken(T.Form.btnVerbindungPruefen)
            Assert.Contains("|Verbindung fehlgeschlagen|Anmeldung fehlgeschlagen.", T.LetzteMeldung)
            Assert.Same(T.Form.pageAnmeldung, T.Seite)

            T.Form.txtKennwort.EditValue = clsTestInstanz.Kennwort
            T.Klicken(T.Form.btnVerbindungPruefen)
            Assert.StartsWith("Verbindung prüfen|Verbindung erfolgreich getestet", T.LetzteMeldung)
            Assert.Equal("Die Verbindung zur Datenbank ist möglich.", T.Form.lblAnmeldungStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DatenbankenWerdenAngebotenUndGewaehlt()
        Using Instanz As New clsTestInstanz(Datenbanken:={Home, Verein}), T As New clsAssistentTreiber(Instanz)
            Instanz.DatenbankAnlegen("Fremd", 1)
            T.Weiter() : T.Weiter()

            Dim Liste As String() = Eintraege(T.Form.clbDatenbanken)
            Assert.Equal(2, Liste.Length)
            ' The sizes vary, hence \d+; the observation counts 3 and 7 are the ones the test
            ' instance creates and reappear in the package.
            Assert.Matches("^" & Home & "   \(\d+ MB, 3 Beobachtungen\) \[x\]$", Liste(0))
            Assert.Matches("^" & Verein & "   \(\d+ MB, 7 Beobachtungen\) \[x\]$", Liste(1))
            ' With nothing checked Weiter is refused and the page stays; btnDatenbankenAlle must
            ' check every item again before the wizard moves on.
            T.Klicken(T.Form.btnDatenbankenKeine)
            T.Weiter()
            Assert.Contains("Keine Datenbank ausgewählt", T.LetzteMeldung)
            Assert.Same(T.Form.pageDatenbanken, T.Seite)
            T.Klicken(T.Form.btnDatenbankenAlle)
            Assert.All(Eintraege(T.Form.clbDatenbanken), Sub(E) Assert.EndsWith("[x]", E))
            T.Weiter()
            Assert.Same(T.Form.pageZielordner, T.Seite)
        End Using
    End Sub

    <Fact>
    Public Sub ZielordnerWirdGeprueft()
        Using Instanz As New clsTestInstanz(Datenbanken:={Home, Verein}, Bildpfad:=_Bilder), T As New clsAssistentTreiber(Instanz)
            T.Weiter() : T.Weiter() : T.Weiter()
            Assert.EndsWith("mitsichern   (4 Byte)", T.Form.chkDokumenteSichern.Properties.Caption)
            Assert.True(T.Form.chkDokumenteSichern.Checked)
            Assert.Contains("Bilder und Dokumente: 4 Byte", T.Form.lblZielordnerInfo.Text)
            Assert.Equal("Sichern", T.Form.wizard.NextText)

            ' Each bad target has its own message: no folder, /proc (not writable), and a folder
            ' inside the very pictures folder being backed up.
            For Each Fall In {({"", "Kein Ordner ausgewählt"}), ({"/proc/Sicherung", "Ordner nicht beschreibbar"}), ({Path.Combine(_Bilder, "Sicherung"), "Ordner ungeeignet"})}
                T.Form.btnZielordner.EditValue = Fall(0)
                T.Weiter()
                Assert.Contains("|" & Fall(1) & "|", T.LetzteMeldung)
            Next
            T.Form.btnZielordner.EditValue = _Paketordner
            T.Form.chkDokumenteSichern.Checked = False
            Assert.Contains("werden nicht gesichert", T.Form.lblZielordnerInfo.Text)
            ' Weiter("Nein") answers the question it raises with Nein, so the wizard must stay;
            ' unchecking the documents box triggers the "without pictures" question first.
            T.Weiter("Nein")
            Assert.Contains("|Ohne Bilder und Dokumente sichern?|", T.LetzteMeldung)
            T.Form.chkDokumenteSichern.Checked = True
            ' An empty manifest file is enough to make the folder count as an existing backup and
            ' bring up the overwrite question.
            File.WriteAllText(Path.Combine(_Paketordner, clsPaket.ManifestDateiname), "")
            T.Weiter("Nein")
            Assert.Contains("|Vorhandene Sicherung überschreiben?|", T.LetzteMeldung)
            Assert.Same(T.Form.pageZielordner, T.Seite)
        End Using
    End Sub

    <Fact>
    Public Sub SicherungEndetMitAbschlussseiteUndProtokoll()
        Using Instanz As New clsTestInstanz(Datenbanken:={Home, Verein}, Bildpfad:=_Bilder)
            Using T As New clsAssistentTreiber(Instanz)
                T.Weiter() : T.Weiter() : T.Weiter()
                T.Form.btnZielordner.EditValue = _Paketordner
                T.Weiter()
                Assert.Same(T.Form.pageAbschluss, T.Seite)
                Assert.Equal("Die Sicherung ist abgeschlossen", T.Form.pageAbschluss.Text)
                Assert.Equal(100, T.Form.barFortschritt.EditValue)
                Dim Log As String = Assert.Single(Directory.GetFiles(_Paketordner, "Umzug_Sicherung_*.log"))
                Assert.Contains("Protokoll: " & Log, T.Form.memAbschluss.Text)
                Assert.Contains("Manifest geschrieben", T.Form.memProtokoll.Text)
                Assert.Contains("Sicherung abgeschlossen.", File.ReadAllText(Log))
                Assert.True(File.Exists(Path.Combine(_Paketordner, Home & ".bak")))
                Assert.True(File.Exists(Path.Combine(_Paketordner, Verein & ".bak")))
                ' The instance's own Backup folder must stay empty: the .bak files end up only in
                ' the package.
                Assert.Empty(Directory.GetFiles(Path.Combine(Instanz.Ordner, "Backup")))
                ' Both databases name one pictures folder: it is copied once, with its subfolders.
                Assert.Equal("Bild", File.ReadAllText(Path.Combine(_Paketordner, "Dokumente", "1", "2024", "amsel.jpg")))
                ' Both entries point at "Dokumente\1", so no second copy exists; the backslash is
                ' expected on every platform.
                Assert.False(Directory.Exists(Path.Combine(_Paketordner, "Dokumente", "2")))
                Dim Paket As clsPaket = PaketLaden()
                Assert.Equal({Home, Verein}, Paket.Eintraege.Select(Function(E) E.Name))
                Assert.Equal({3, 7}, Paket.Eintraege.Select(Function(E) E.AnzahlBeobachtungen))
                Assert.All(Paket.Eintraege, Sub(E) Assert.Equal(_Bilder, E.PicturePathQuelle))
                Assert.All(Paket.Eintraege, Sub(E) Assert.Equal("Dokumente\1", E.DokumenteOrdner))
                ' This version is the test instance's default; PruefungMeldetJedenMangel passes an
                ' older one to provoke the version finding.
                Assert.Equal("16.0.1000.6", Paket.SqlServerVersion)

                ' No viewer for .log files exists on this machine, so the wizard says why.
                T.Klicken(T.Form.btnProtokoll)
                Assert.StartsWith("Protokoll anzeigen|Protokoll nicht geöffnet|", T.LetzteMeldung)
                Assert.Contains(Log, T.LetzteMeldung)
                ' Finish closes the wizard; depending on how the form ends it is either disposed
                ' or merely hidden, so either counts.
                T.Klicken(T.WizardKnopf(T.Form.wizard.FinishText))
                Assert.True(T.Form.IsDisposed OrElse Not T.Form.Visible)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SchliessenBeendetDenLaufendenVorgang()
        Using Instanz As New clsTestInstanz(Datenbanken:={Home, Verein}, Bildpfad:=_Bilder), T As New clsAssistentTreiber(Instanz)
            T.Weiter() : T.Weiter() : T.Weiter()
            T.Form.btnZielordner.EditValue = _Paketordner
            ' The 1 ms timer ticks while the backup runs and closes the form once the execution
            ' page shows; it stops first so the close happens only once.
            Dim Schliessen As New Timer With {.Interval = 1}
            AddHandler Schliessen.Tick, Sub()
                                            If T.Seite IsNot T.Form.pageAusfuehrung Then Return
                                            Schliessen.Stop()
                                            T.Form.Close()
                                        End Sub
            Schliessen.Start()
            ' "Ja" starts the backup and answers the cancel question the close raises; no manifest
            ' is written, so the package is not left looking complete.
            T.Weiter("Ja")
            Assert.Contains("|Vorgang abbrechen?|", T.LetzteMeldung)
            Assert.Equal("Der Vorgang wurde abgebrochen", T.Form.pageAbschluss.Text)
            Assert.False(File.Exists(Path.Combine(_Paketordner, clsPaket.ManifestDateiname)))
        End Using

        ' Cancelling from the login page, before anything ran, must close the wizard without
        ' asking anything.
        Using T As New clsAssistentTreiber()
            T.Weiter()
            T.Klicken(T.WizardKnopf("Abbrechen"))
            Assert.Empty(T.Meldungen)
            Assert.True(T.Form.IsDisposed OrElse Not T.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub PaketWirdGelesenUndBeschrieben()
        Using Instanz As New clsTestInstanz(Datenbanken:={Home}, Bildpfad:=_Bilder), T As New clsAssistentTreiber(Instanz)
            PaketSichern(Instanz)
            T.Form.rgModus.EditValue = 1
            T.Weiter() : T.Weiter()
            ' The third Weiter in restore mode comes with no package folder chosen yet.
            T.Weiter()
            Assert.Contains("|Kein Ordner ausgewählt|", T.LetzteMeldung)

            T.Form.btnPaketordner.EditValue = _Paketordner
            Assert.Contains("Enthaltene Datenbanken:", T.Form.memPaketInfo.Text)
            Assert.Matches(Home & "   \(\d+ MB, 3 Beobachtungen\)", T.Form.memPaketInfo.Text)

            File.WriteAllText(Path.Combine(_Paketordner, clsPaket.ManifestDateiname), "<kaputt")
            ' The trailing separator makes the value differ from the previous one while naming the
            ' same folder, and the info then reports the manifest broken above.
            T.Form.btnPaketordner.EditValue = _Paketordner & Path.DirectorySeparatorChar
            Assert.Contains("konnte nicht gelesen werden", T.Form.memPaketInfo.Text)
            T.Weiter()
            Assert.Contains("|Keine gesicherten Daten gefunden|", T.LetzteMeldung)
            Assert.Same(T.Form.pagePaket, T.Seite)
        End Using
    End Sub

    <Fact>
    Public Sub KonflikteZeigenWasErsetztWird()
        ' The target holds Verein only, so of the package's two databases just Verein conflicts;
        ' it is described with the target's own count, 3, not the package's 7.
        Using Ziel As New clsTestInstanz(Datenbanken:={Verein}), T As clsAssistentTreiber = ZuDenKonflikten(Ziel)
            Dim Liste As String() = Eintraege(T.Form.clbZiel)
            Assert.Matches("^" & Home & "   \(\d+ MB\) \[x\]$", Liste(0))
            Assert.Matches("^" & Verein & "   \(\d+ MB\)   —   ERSETZT die vorhandene Datenbank vom \d\d\.\d\d\.\d{4} mit 3 Beobachtungen \[x\]$", Liste(1))
            Assert.StartsWith("Eine der Datenbanken ist auf diesem Rechner bereits vorhanden", T.Form.lblKonflikteInfo.Text)

            T.Klicken(T.Form.btnZielKeine)
            T.Weiter()
            Assert.Contains("|Keine Datenbank ausgewählt|", T.LetzteMeldung)
            T.Klicken(T.Form.btnZielAlle)
            ' "Nein" to the replace question keeps the conflicts page; "Ja" moves on to the
            ' documents page.
            T.Weiter("Nein")
            Assert.Contains("|Datenbanken ersetzen?|Folgende Datenbank auf diesem Rechner wird", T.LetzteMeldung)
            Assert.Same(T.Form.pageKonflikte, T.Seite)
            T.Weiter("Ja")
            Assert.Same(T.Form.pageDokumente, T.Seite)
        End Using
    End Sub

    <Fact>
    Public Sub DokumentenzielWirdGeprueft()
        ' An empty target has no conflicts, so one Weiter goes from the conflicts page straight to
        ' the documents page, preset to PicturePathStandard.
        Using Ziel As New clsTestInstanz(), T As clsAssistentTreiber = ZuDenKonflikten(Ziel)
            T.Weiter()
            Assert.Same(T.Form.pageDokumente, T.Seite)
            Assert.Contains(_Bilder, T.Form.lblDokumenteQuelle.Text)
            Assert.Equal(clsEinstellungen.PicturePathStandard(), T.Form.btnDokumenteZiel.EditValue)

            ' Rejected targets: none given, a folder inside the package, and /proc, which cannot
            ' be written.
            For Each Fall In {({"", "Kein Ordner ausgewählt"}), ({Path.Combine(_Paketordner, "Bilder"), "Ordner ungeeignet"}), ({"/proc/Bilder", "Ordner nicht beschreibbar"})}
                T.Form.btnDokumenteZiel.EditValue = Fall(0)
                T.Weiter()
                Assert.Contains("|" & Fall(1) & "|", T.LetzteMeldung)
                Assert.Same(T.Form.pageDokumente, T.Seite)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PruefungGibtDasEinspielenFrei()
        ' A documents folder that does not exist yet; after the restore it must hold the copied
        ' picture.
        Dim Dokumente As String = Path.Combine(_Ordner, "Neu")
        Using Registrierung As New clsRegistrierung, Ziel As New clsTestInstanz(Datenbanken:={Verein}), T As clsAssistentTreiber = ZuDenKonflikten(Ziel)
            ' A per-user PicturePath is set beforehand; PicturePathBenutzer is expected to be
            ' empty after the restore.
            Registry.CurrentUser.CreateSubKey(clsRegistrierung.Settings & "\Actions").SetValue("PicturePath", _Bilder)
            T.Form.btnDokumenteZiel.EditValue = Dokumente
            T.Weiter("Ja")
            ' The foreign connection is open only during the first check, so it reports open
            ' connections; the recheck after the Using passes.
            Using Ziel.FremdeVerbindung(Verein)
                T.Weiter()
            End Using
            Assert.Same(T.Form.pagePruefung, T.Seite)
            Assert.Contains("[Problem] Offene Verbindungen", T.Form.memPruefung.Text)
            ' Einspielen stays disabled as long as any finding is a problem.
            Assert.False(T.WizardKnopf("Einspielen").Enabled)

            T.Klicken(T.Form.btnErneutPruefen)
            Assert.DoesNotContain("[Problem]", T.Form.memPruefung.Text)
            Assert.Contains("[in Ordnung] Sicherung " & Verein, T.Form.memPruefung.Text)
            T.Weiter()
            Assert.Equal("Der Umzug ist abgeschlossen", T.Form.pageAbschluss.Text)
            Assert.Contains("Umzug abgeschlossen.", File.ReadAllText(Assert.Single(Directory.GetFiles(_Paketordner, "Umzug_Einspielen_*.log"))))
            ' The replaced Verein is kept as one .bak with a suffix in the package's replaced
            ' subfolder.
            Assert.Single(Directory.GetFiles(Path.Combine(_Paketordner, clsPaket.ErsetztUnterordner), Verein & "_*.bak"))
            Dim Server As clsSqlServer = Ziel.Server
            ' 3 and 7 match the source, so Verein now holds the package's 7 observations instead
            ' of the target's 3.
            Assert.Equal(3, Server.AnzahlBeobachtungen(Home))
            Assert.Equal(7, Server.AnzahlBeobachtungen(Verein))
            Assert.All({Home, Verein}, Sub(Name)
                                           Assert.Contains(clsSqlServer.DatenbankBenutzer & ";" & clsSqlServer.DatenbankBenutzer & ";db_owner", File.ReadAllText(Path.Combine(Ziel.Ordner, "DATA", Name & ".mdf")))
                                           Assert.Equal(Dokumente, Server.PicturePathLesen(Name))
                                       End Sub)
            Assert.Equal("Bild", File.ReadAllText(Path.Combine(Dokumente, "2024", "amsel.jpg")))
            Assert.Equal("", clsEinstellungen.PicturePathBenutzer())
            Using Schluessel As RegistryKey = Registry.CurrentUser.OpenSubKey(clsRegistrierung.Settings)
                ' The connection settings in the registry now point to the target server, with
                ' Home, the first database, as initial catalog.
                Assert.Equal(Server.Instanz, Schluessel.GetValue("DataBase_ServerName"))
                Assert.Equal(Home, Schluessel.GetValue("DataBase_InitialCatalog"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PruefungMeldetJedenMangel()
        Using Quelle As New clsTestInstanz(Datenbanken:={Home, Verein}, Bildpfad:=_Bilder)
            PaketSichern(Quelle)
        End Using
        Dim Paket As clsPaket = PaketLaden(), Dokumente As String = Path.Combine(_Ordner, "Neu")
        ' Single throws when a finding is missing or appears twice, so each lookup also asserts
        ' exactly one finding of that name.
        Dim Befund = Function(Befunde As List(Of clsImport.clsBefund), Bezeichnung As String) Befunde.Single(Function(B) B.Bezeichnung = Bezeichnung)

        ' The target runs 15.0.2000.5, older than the package's 16.0.1000.6, and holds Verein, so
        ' version and conflict checks both have something to report.
        Using Ziel As New clsTestInstanz("15.0.2000.5", {Verein})
            Dim Eintraege = New clsImport(Ziel.Server, New clsProtokoll).ZielZustandErmitteln(Paket)
            ' The target state is read with the default login, but the check runs as "Gast", which
            ' must fail the permission finding.
            Dim Befunde = New clsImport(Ziel.Server("Gast", "gast"), New clsProtokoll).Pruefen(Paket, Eintraege, Dokumente)
            Assert.False(Befund(Befunde, "Berechtigung").Bestanden)
            Assert.Contains("älteren SQL-Server-Version", Befund(Befunde, "SQL-Server-Version").Meldung)

            Using Ziel.FremdeVerbindung(Verein)
                ' Home's backup (entry 0) is cut to its first 100 bytes, so only that backup fails
                ' its check while Verein's passes.
                File.WriteAllBytes(Paket.SicherungsPfad(Paket.Eintraege(0)), File.ReadAllBytes(Paket.SicherungsPfad(Paket.Eintraege(0))).Take(100).ToArray())
                Befunde = New clsImport(Ziel.Server, New clsProtokoll).Pruefen(Paket, Eintraege, Dokumente)
            End Using
            ' ANDERER-PC is the host name the foreign connection logs in with, and the finding
            ' names it.
            Assert.Contains("ANDERER-PC", Befund(Befunde, "Offene Verbindungen").Meldung)
            Assert.False(Befund(Befunde, "Sicherung " & Home).Bestanden)
            Assert.True(Befund(Befunde, "Sicherung " & Verein).Bestanden)

            ' Deleting Verein's backup must fail the completeness finding and name the missing
            ' file.
            File.Delete(Paket.SicherungsPfad(Paket.Eintraege(1)))
            Befunde = New clsImport(Ziel.Server, New clsProtokoll).Pruefen(Paket, Eintraege, Dokumente)
            Assert.Contains(Verein & ".bak", Befund(Befunde, "Vollständigkeit des Pakets").Meldung)
            Assert.False(Befund(Befunde, "Vollständigkeit des Pakets").Bestanden)
        End Using
    End Sub

End Class
