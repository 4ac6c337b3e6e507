''' <summary>
''' Moves the databases of a prepared package onto the connected SQL Server in three calls.
''' ZielZustandErmitteln pairs each package entry with any same-named database already on the
''' server. Pruefen runs read-only checks on that pairing and returns clsBefund results. Ausfuehren
''' then backs up each existing database it will replace, restores the package backups and repairs
''' the database user. It then copies the document folders, writes the new picture path into the
''' restored databases and points the stored connection at one restored database. The Vorhanden and
''' Einspielen flags of each clsZielEintrag decide what is checked, backed up, restored or skipped.
''' Progress goes out through the Fortschritt event, and the shared _Abbrechen flag lets Abbrechen
''' stop a run between databases, between document folders and during file copying.
''' </summary>
Public Class clsImport

    ''' <summary>Wird mit dem aktuellen Vorgang und einem Prozentwert aufgerufen.</summary>
    Public Event Fortschritt(ByVal Text As String, ByVal Prozent As Integer)

    Private ReadOnly _Server As clsSqlServer
    Private ReadOnly _Protokoll As clsProtokoll
    ''' <summary>
    ''' Cancellation flag read by Ausfuehren, DokumenteUebertragen and DateiKopiert. Ausfuehren
    ''' resets it to False when it starts, so only an Abbrechen call made during a run can stop that
    ''' run.
    ''' </summary>
    Private _Abbrechen As Boolean = False

    ''' <summary>
    ''' Keeps the server and log objects passed in; every check and import step does its server work
    ''' and logging through these two.
    ''' </summary>
    Public Sub New(ByVal Server As clsSqlServer, ByVal Protokoll As clsProtokoll)
        _Server = Server
        _Protokoll = Protokoll
    End Sub

    ''' <summary>
    ''' Only sets the flag and interrupts no server operation already running. The flag is read
    ''' before the next database, before the next document folder and by the copy callback.
    ''' </summary>
    Public Sub Abbrechen()
        _Abbrechen = True
    End Sub

    ''' <summary>Stellt jedem Eintrag des Pakets den Zielzustand gegenüber: vorhandene
    ''' Datenbank mit Erstelldatum und Beobachtungszahl oder «neu anlegen».</summary>
    Public Function ZielZustandErmitteln(ByVal Paket As clsPaket) As List(Of clsZielEintrag)
        Dim Ergebnis As New List(Of clsZielEintrag)
        ' The server's database list is read once and each package entry is compared against it.
        ' That costs one list query plus one observation count query per entry that already
        ' exists.
        Dim Vorhanden As List(Of clsSqlServer.clsDatenbank) = _Server.DatenbankenErmitteln()
        For Each Eintrag As clsPaket.clsEintrag In Paket.Eintraege
            Dim Ziel As New clsZielEintrag With {.Eintrag = Eintrag}
            For Each Datenbank As clsSqlServer.clsDatenbank In Vorhanden
                ' Names match case-insensitively and the first matching database wins. An entry
                ' without a match keeps Vorhanden False and VorhandenBeobachtungen at -1.
                If String.Equals(Datenbank.Name, Eintrag.Name, StringComparison.OrdinalIgnoreCase) Then
                    Ziel.Vorhanden = True
                    Ziel.VorhandenErstellt = Datenbank.Erstellt
                    Ziel.VorhandenBeobachtungen = _Server.AnzahlBeobachtungen(Datenbank.Name)
                    Exit For
                End If
            Next Datenbank
            Ergebnis.Add(Ziel)
        Next Eintrag
        Return Ergebnis
    End Function

    ''' <summary>Alle Prüfungen, die ohne Schreibvorgang auskommen und beim Weg von der
    ''' Paketwahl zur Zieleinstellung gemeinsam ausgeführt werden: Berechtigung, Versionen,
    ''' Vollständigkeit des Pakets, Speicherplatz, Verbindungen der zu ersetzenden Datenbanken
    ''' und Prüfsummen der Sicherungsdateien.</summary>
    Public Function Pruefen(ByVal Paket As clsPaket, ByVal ZielEintraege As List(Of clsZielEintrag),
                            ByVal DokumenteZiel As String) As List(Of clsBefund)
        Dim Ergebnis As New List(Of clsBefund)

        ' Passed to DateienVollstaendig and used as the failing message below when the package is
        ' incomplete.
        Dim Fehlende As String = ""
        ' Results come back in a fixed order: permission, server version, program version,
        ' completeness, then space, open connections and one result per selected backup file.
        Ergebnis.Add(BefundBerechtigung())
        Ergebnis.Add(BefundServerVersion(Paket))
        Ergebnis.Add(BefundProgrammVersion(Paket))
        If Paket.DateienVollstaendig(Fehlende) Then
            Ergebnis.Add(New clsBefund With {.Bezeichnung = "Vollständigkeit des Pakets",
                                             .Bestanden = True,
                                             .Meldung = "Alle Sicherungsdateien sind vorhanden."})
        Else
            Ergebnis.Add(New clsBefund With {.Bezeichnung = "Vollständigkeit des Pakets",
                                             .Bestanden = False,
                                             .Meldung = Fehlende})
            ' Stops early, because the space, connection and backup checks would work on files
            ' that are not there; the list then holds exactly four results.
            Return Ergebnis
        End If
        Ergebnis.Add(BefundSpeicherplatz(Paket, ZielEintraege, DokumenteZiel))
        Ergebnis.Add(BefundVerbindungen(ZielEintraege))
        Ergebnis.AddRange(BefundeSicherungen(Paket, ZielEintraege))
        Return Ergebnis
    End Function

    ''' <summary>Datenbanken, deren Sicherungen eingespielt werden sollen und die bereits auf
    ''' dem Server existieren, können nur ersetzt werden, wenn keine offenen Verbindungen auf
    ''' sie bestehen. Der MultiBaseCS Service muss dazu gegebenenfalls beendet sein.</summary>
    Private Function BefundVerbindungen(ByVal ZielEintraege As List(Of clsZielEintrag)) As clsBefund
        Dim Meldungen As New List(Of String)
        Dim Vorhanden As Boolean = False
        Try
            For Each Ziel As clsZielEintrag In ZielEintraege
                ' Only entries that are both selected and already on the server get replaced, so
                ' only they must be free of connections. New or unselected databases are skipped.
                If Not Ziel.Einspielen OrElse Not Ziel.Vorhanden Then
                    Continue For
                End If
                Vorhanden = True
                ' Each returned string names one user of the database. They are joined into one
                ' line per database, and the lines are joined with "; " in the failing message.
                Dim Offen As List(Of String) = _Server.OffeneVerbindungen(Ziel.Eintrag.Name)
                If Offen.Count > 0 Then
                    Meldungen.Add(Ziel.Eintrag.Name & " wird verwendet von " & String.Join(", ", Offen.ToArray()))
                End If
            Next Ziel
            ' Three outcomes: nothing is replaced, nothing is in use, or a failing result listing
            ' every busy database. A server error anywhere becomes a failing result carrying the
            ' exception text.
            If Not Vorhanden Then
                Return New clsBefund With {.Bezeichnung = "Offene Verbindungen",
                                            .Bestanden = True,
                                            .Meldung = "Es wird keine vorhandene Datenbank ersetzt."}
            End If
            If Meldungen.Count = 0 Then
                Return New clsBefund With {.Bezeichnung = "Offene Verbindungen",
                                            .Bestanden = True,
                                            .Meldung = "Keine der zu ersetzenden Datenbanken wird gerade verwendet."}
            End If
            Return New clsBefund With {.Bezeichnung = "Offene Verbindungen",
                                        .Bestanden = False,
                                        .Meldung = String.Join("; ", Meldungen.ToArray()) &
                                                   ". Schließen Sie MultiBaseCS und alle anderen Programme, " &
                                                   "die damit arbeiten, auch auf anderen Rechnern, und beenden Sie " &
                                                   "gegebenenfalls den MultiBaseCS Service. Klicken Sie danach auf " &
                                                   """Erneut prüfen""."}
        Catch ex As Exception
            Return New clsBefund With {.Bezeichnung = "Offene Verbindungen",
                                        .Bestanden = False,
                                        .Meldung = ex.Message}
        End Try
    End Function

    ''' <summary>Führt den Umzug aus: Bestehende Datenbanken werden gesichert, alle ausgewählten
    ''' Datenbanken wiederhergestellt, die Benutzer eingerichtet, Dokumente kopiert und die
    ''' Verbindung auf eine eingespielte Datenbank umgestellt. Schreibt alle Schritte ins Protokoll.</summary>
    Public Function Ausfuehren(ByVal Paket As clsPaket, ByVal ZielEintraege As List(Of clsZielEintrag),
                               ByVal DokumenteZiel As String, ByRef Fehlertext As String) As Boolean
        ' Maps each document folder of the package to the database whose entry named it. Keys
        ' compare case-insensitively, so two entries with the same folder leave one key holding
        ' the later database name.
        Dim DokumenteQuellen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Names of restored databases in restore order; VerbindungEinrichten picks the connection
        ' target from this list.
        Dim Eingespielt As New List(Of String)
        Dim Gesamtschritte As Integer
        Dim Schritt As Integer = 0
        ' Shared error text of the backup, user setup and document steps; each step overwrites it
        ' before it is read.
        Dim Schrittfehler As String = ""
        Fehlertext = ""
        ' Resetting here means a cancel requested before this call does not stop the run.
        _Abbrechen = False
        Try
            ' je Datenbank zwei Schritte, bei einer vorhandenen Datenbank einer mehr
            Gesamtschritte = 0
            ' Worked count: two selected entries, one of them existing, give 3 + 2 = 5 steps, plus
            ' one below = 6. The first progress value is then CInt(1 / 6 * 100) = 17.
            For Each Ziel As clsZielEintrag In ZielEintraege
                If Ziel.Einspielen Then
                    Gesamtschritte += If(Ziel.Vorhanden, 3, 2)
                End If
            Next Ziel
            ' With nothing selected the method fails before anything is written to the server or
            ' the log.
            If Gesamtschritte = 0 Then
                Fehlertext = "Es wurde keine Datenbank zum Einspielen ausgewählt."
                Return False
            End If
            ' The extra step stands for the final connection setup, which is reported as 100.
            Gesamtschritte += 1
            For Each Ziel As clsZielEintrag In ZielEintraege
                If Not Ziel.Einspielen Then
                    _Protokoll.Schreiben("Datenbank " & Ziel.Eintrag.Name & " wird auf Wunsch übersprungen.")
                    Continue For
                End If
                ' Cancellation is checked once per database, before its backup; databases already
                ' restored stay restored.
                If _Abbrechen Then
                    Fehlertext = "Der Vorgang wurde abgebrochen."
                    Return False
                End If
                ' Vorhandene, gleichnamige Datenbank vor dem Ersetzen sichern
                If Ziel.Vorhanden Then
                    Schritt += 1
                    RaiseEvent Fortschritt("Vorhandene Datenbank """ & Ziel.Eintrag.Name & """ wird gesichert …",
                                           CInt(Schritt / Gesamtschritte * 100))
                    ' The restore only runs after this backup has succeeded. A failed backup
                    ' therefore leaves the existing database untouched and ends the whole run.
                    If Not BestandSichern(Paket, Ziel, Schrittfehler) Then
                        Fehlertext = "Die vorhandene Datenbank """ & Ziel.Eintrag.Name &
                                     """ konnte nicht gesichert werden: " & Schrittfehler &
                                     vbCrLf & vbCrLf &
                                     "Der Umzug wurde abgebrochen, damit keine Daten verloren gehen."
                        _Protokoll.Fehler(Fehlertext)
                        Return False
                    End If
                End If
                Schritt += 1
                RaiseEvent Fortschritt("Datenbank """ & Ziel.Eintrag.Name & """ wird wiederhergestellt …",
                                       CInt(Schritt / Gesamtschritte * 100))
                _Protokoll.Schreiben("Stelle Datenbank " & Ziel.Eintrag.Name & " wieder her.")
                ' Restores from the package's backup file under the entry's name. An exception
                ' here reaches the outer Catch, which logs its message and returns False.
                _Server.Wiederherstellen(Ziel.Eintrag.Name, Paket.SicherungsPfad(Ziel.Eintrag))
                _Protokoll.Schreiben("  Wiederherstellung abgeschlossen.")
                Schritt += 1
                RaiseEvent Fortschritt("Datenbankbenutzer wird eingerichtet …",
                                       CInt(Schritt / Gesamtschritte * 100))
                ' Schrittfehler also receives the error text of the user setup.
                If _Server.BenutzerReparieren(Ziel.Eintrag.Name, Schrittfehler) Then
                    _Protokoll.Schreiben("  Datenbankbenutzer MultiBaseCS_HomeUser eingerichtet.")
                Else
                    _Protokoll.Fehler("  Datenbankbenutzer konnte nicht eingerichtet werden: " & Schrittfehler)
                    Fehlertext = "Die Datenbank """ & Ziel.Eintrag.Name &
                                 """ wurde wiederhergestellt, aber der Datenbankbenutzer konnte nicht " &
                                 "eingerichtet werden: " & Schrittfehler
                    Return False
                End If
                ' Recorded only after both the restore and the user setup succeeded.
                Eingespielt.Add(Ziel.Eintrag.Name)
                ' Entries without a document folder add no copy source.
                If Ziel.Eintrag.DokumenteOrdner.Trim() <> "" Then
                    DokumenteQuellen(Ziel.Eintrag.DokumenteOrdner) = Ziel.Eintrag.Name
                End If
            Next Ziel
            ' Documents are copied only after all databases, because DokumenteUebertragen writes
            ' the new path into the restored databases.
            If Not DokumenteUebertragen(Paket, ZielEintraege, DokumenteQuellen, DokumenteZiel, Schrittfehler) Then
                Fehlertext = Schrittfehler
                Return False
            End If
            RaiseEvent Fortschritt("Datenverbindung wird eingerichtet …", 100)
            ' Reached only when the document step succeeded, so a failed copy leaves the stored
            ' connection unchanged.
            VerbindungEinrichten(Eingespielt)
            _Protokoll.Schreiben("Umzug abgeschlossen. Eingespielte Datenbanken: " & Eingespielt.Count.ToString())
            Return True
        Catch ex As Exception
            Fehlertext = ex.Message
            _Protokoll.Fehler(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Sichert die vorhandene, gleichnamige Datenbank als .bak in den Unterordner Ersetzt des Pakets.</summary>
    Private Function BestandSichern(ByVal Paket As clsPaket, ByVal Ziel As clsZielEintrag,
                                    ByRef Fehlertext As String) As Boolean
        Fehlertext = ""
        Try
            ' The replaced-backups subfolder of the package is created on first use and holds one
            ' backup per replaced database and run.
            Dim ErsetztOrdner As String = IO.Path.Combine(Paket.Ordner, clsPaket.ErsetztUnterordner)
            If Not IO.Directory.Exists(ErsetztOrdner) Then
                IO.Directory.CreateDirectory(ErsetztOrdner)
            End If
            ' The file name is the database name, an underscore, the local time as
            ' yyyy-MM-dd_HHmmss and .bak. Runs in different seconds therefore produce different
            ' files.
            Dim Datei As String = IO.Path.Combine(ErsetztOrdner,
                                                  Ziel.Eintrag.Name & "_" & Date.Now.ToString("yyyy-MM-dd_HHmmss") & ".bak")
            ' Any negative observation count is logged as unknown. Otherwise the count uses the N0
            ' format, which groups digits by the current culture, e.g. 12345 as 12,345.
            _Protokoll.Schreiben("Sichere vorhandene Datenbank " & Ziel.Eintrag.Name &
                                 " (" & If(Ziel.VorhandenBeobachtungen < 0, "Beobachtungen unbekannt",
                                           Ziel.VorhandenBeobachtungen.ToString("N0") & " Beobachtungen") & ")")
            ' Errors from the server backup are returned through Fehlertext rather than thrown, so
            ' Ausfuehren can build its own message around them.
            _Server.Sichern(Ziel.Eintrag.Name, Datei, "Bestand vor MultiBaseCS-Umzug")
            _Protokoll.Schreiben("  Sicherung abgelegt unter Ersetzt\" & IO.Path.GetFileName(Datei))
            Return True
        Catch ex As Exception
            Fehlertext = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Überträgt den Dokumentenbaum des Pakets in den vom Anwender gewählten Zielordner.</summary>
    Private Function DokumenteUebertragen(ByVal Paket As clsPaket, ByVal ZielEintraege As List(Of clsZielEintrag),
                                          ByVal Quellen As Dictionary(Of String, String), ByVal DokumenteZiel As String,
                                          ByRef Fehlertext As String) As Boolean
        Fehlertext = ""
        ' No document folder among the restored entries: succeeds without copying, without writing
        ' any picture path and without the settings call below.
        If Quellen.Count = 0 Then
            _Protokoll.Schreiben("Das Paket enthält keine Bilder und Dokumente.")
            Return True
        End If
        ' A blank target means the user chose to skip documents; picture paths and the user
        ' setting then stay unchanged.
        If DokumenteZiel.Trim() = "" Then
            _Protokoll.Schreiben("Bilder und Dokumente werden auf Wunsch nicht übertragen.")
            Return True
        End If
        Try
            For Each Quelle As KeyValuePair(Of String, String) In Quellen
                If _Abbrechen Then
                    Fehlertext = "Der Vorgang wurde abgebrochen."
                    Return False
                End If
                ' The folder stored in the entry is relative to the package folder.
                Dim QuellOrdner As String = IO.Path.Combine(Paket.Ordner, Quelle.Key)
                ' Bei mehreren Dokumentenordnern erhält jede Datenbank einen eigenen Unterordner
                Dim ZielOrdner As String = DokumenteZiel
                ' E.g. two sources for databases A and B go to Ziel\A and Ziel\B, while a single
                ' source is copied straight into Ziel.
                If Quellen.Count > 1 Then
                    ZielOrdner = IO.Path.Combine(DokumenteZiel, Quelle.Value)
                End If
                ' Progress restarts at 0 for each folder. DateiKopiert then reports per-file
                ' percentages, not the overall step count.
                RaiseEvent Fortschritt("Bilder und Dokumente werden kopiert …", 0)
                _Protokoll.Schreiben("Kopiere Bilder und Dokumente nach " & ZielOrdner)
                ' DateiKopiert is called back during copying. A False result is reported as a
                ' cancellation.
                If Not clsDateien.OrdnerKopieren(QuellOrdner, ZielOrdner, AddressOf DateiKopiert) Then
                    Fehlertext = "Der Vorgang wurde abgebrochen."
                    Return False
                End If
                ' Den Pfad in der eingespielten Datenbank an den neuen Zielort anpassen
                For Each Ziel As clsZielEintrag In ZielEintraege
                    ' Every selected entry whose folder matches this source case-insensitively
                    ' gets the new path. That includes an entry that shares the folder with the
                    ' database named in the dictionary value.
                    If Not Ziel.Einspielen Then
                        Continue For
                    End If
                    If String.Equals(Ziel.Eintrag.DokumenteOrdner, Quelle.Key, StringComparison.OrdinalIgnoreCase) Then
                        ' A failed path update is only logged; the copy still counts as done and
                        ' the loop goes on.
                        Try
                            _Server.PicturePathSchreiben(Ziel.Eintrag.Name, ZielOrdner)
                            _Protokoll.Schreiben("  Pfad für Bilder und Dokumente in " & Ziel.Eintrag.Name &
                                                 " auf " & ZielOrdner & " gesetzt.")
                        Catch ex As Exception
                            _Protokoll.Fehler("  Pfad für Bilder und Dokumente in " & Ziel.Eintrag.Name &
                                              " konnte nicht gesetzt werden: " & ex.Message)
                        End Try
                    End If
                Next Ziel
            Next Quelle
            ' Ein für den Anwender gesetzter Dokumentenpfad wird entfernt.
            clsEinstellungen.PicturePathBenutzerEntfernen()
            Return True
        Catch ex As Exception
            Fehlertext = "Die Bilder und Dokumente konnten nicht übertragen werden: " & ex.Message
            _Protokoll.Fehler(Fehlertext)
            Return False
        End Try
    End Function

    ''' <summary>Stellt die Verbindung von MultiBaseCS auf eine eingespielte Datenbank um.
    ''' Bevorzugt wird MultiBaseCS_Home, sonst die zuerst eingespielte Datenbank.</summary>
    Private Sub VerbindungEinrichten(ByVal Eingespielt As List(Of String))
        Dim Vorschlag As String = ""
        ' With no restored database the stored connection is left unchanged.
        If Eingespielt.Count = 0 Then
            Return
        End If
        ' The fixed preferred name is matched case-insensitively. E.g. with restored databases {A,
        ' B} and no match, A, the first one restored, is used.
        For Each Name As String In Eingespielt
            If String.Equals(Name, "MultiBaseCS_Home", StringComparison.OrdinalIgnoreCase) Then
                Vorschlag = Name
                Exit For
            End If
        Next Name
        If Vorschlag = "" Then
            Vorschlag = Eingespielt(0)
        End If
        ' Writes the server instance, the chosen database and the fixed database user name into
        ' the settings.
        clsEinstellungen.VerbindungSchreiben(_Server.Instanz, Vorschlag, clsSqlServer.DatenbankBenutzer, "<DB_PASSWORT>")
        _Protokoll.Schreiben("Datenverbindung von MultiBaseCS auf " & Vorschlag & " eingerichtet.")
    End Sub

    Private Function BefundBerechtigung() As clsBefund
        Try
            ' Restoring needs sysadmin rights on the server; a failed query becomes a failing
            ' result carrying its message.
            If _Server.IstSysadmin() Then
                Return New clsBefund With {.Bezeichnung = "Berechtigung",
                                           .Bestanden = True,
                                           .Meldung = "Der angemeldete Benutzer darf Datenbanken wiederherstellen."}
            End If
            Return New clsBefund With {.Bezeichnung = "Berechtigung",
                                       .Bestanden = False,
                                       .Meldung = "Der angemeldete Benutzer besitzt nicht die nötigen Rechte, " &
                                                  "um Datenbanken wiederherzustellen. Bitte mit dem Benutzer " &
                                                  """sa"" anmelden."}
        Catch ex As Exception
            Return New clsBefund With {.Bezeichnung = "Berechtigung", .Bestanden = False, .Meldung = ex.Message}
        End Try
    End Function

    Private Function BefundServerVersion(ByVal Paket As clsPaket) As clsBefund
        Try
            ' The target version is queried first, so a server error fails this check even when
            ' the package holds no source version.
            Dim ZielVersion As String = _Server.ProduktVersion()
            ' An unknown source version passes, since there is nothing to compare against.
            If Paket.SqlServerVersion.Trim() = "" Then
                Return New clsBefund With {.Bezeichnung = "SQL-Server-Version",
                                           .Bestanden = True,
                                           .Meldung = "Die Version des Quellrechners ist nicht bekannt; " &
                                                      "die Prüfung entfällt."}
            End If
            ' A negative comparison is treated as this server being older than the package's
            ' source server, which fails the check.
            If clsSqlServer.VersionVergleichen(ZielVersion, Paket.SqlServerVersion) < 0 Then
                Return New clsBefund With {.Bezeichnung = "SQL-Server-Version",
                                           .Bestanden = False,
                                           .Meldung = "Auf diesem Rechner ist SQL Server " & ZielVersion &
                                                      " installiert, das Paket stammt aber von SQL Server " &
                                                      Paket.SqlServerVersion & ". Eine Sicherung kann nicht " &
                                                      "auf einer älteren SQL-Server-Version eingespielt " &
                                                      "werden. Bitte auf diesem Rechner eine mindestens " &
                                                      "gleich neue Version der MultiBaseCS-Datenbankkomponente " &
                                                      "installieren."}
            End If
            Return New clsBefund With {.Bezeichnung = "SQL-Server-Version",
                                       .Bestanden = True,
                                       .Meldung = "Zielversion " & ZielVersion &
                                                  " ist mindestens so neu wie die Quellversion " &
                                                  Paket.SqlServerVersion & "."}
        Catch ex As Exception
            Return New clsBefund With {.Bezeichnung = "SQL-Server-Version", .Bestanden = False, .Meldung = ex.Message}
        End Try
    End Function

    Private Function BefundProgrammVersion(ByVal Paket As clsPaket) As clsBefund
        ' Informational only: the result always passes and just shows both versions, with blank
        ' values shown as unknown.
        Dim InstallierteVersion As String = clsVersion.MultiBaseCSVersion()
        Return New clsBefund With {.Bezeichnung = "MultiBaseCS-Version",
                                   .Bestanden = True,
                                   .Meldung = "Paket erstellt mit Version " &
                                              If(Paket.MultiBaseCSVersion.Trim() = "", "unbekannt", Paket.MultiBaseCSVersion) &
                                              ", auf diesem Rechner installiert: " &
                                              If(InstallierteVersion.Trim() = "", "unbekannt", InstallierteVersion) & "."}
    End Function

    Private Function BefundSpeicherplatz(ByVal Paket As clsPaket, ByVal ZielEintraege As List(Of clsZielEintrag),
                                         ByVal DokumenteZiel As String) As clsBefund
        Dim ErforderlicheDaten As Long = 0
        Try
            ' Worked example: a selected entry of 200 MB needs 200 * 1024 * 1024 * 1.5 =
            ' 314,572,800 bytes. Unselected entries add nothing.
            For Each Ziel As clsZielEintrag In ZielEintraege
                If Ziel.Einspielen Then
                    ' 50 % Aufschlag auf die eingetragene Größe vorsehen.
                    ErforderlicheDaten += CLng(Ziel.Eintrag.GroesseMB * 1024 * 1024 * 1.5)
                End If
            Next Ziel
            Dim DatenVerzeichnis As String = _Server.DatenVerzeichnis()
            ' When the server reports no data directory, free space is measured at the package
            ' folder instead.
            If DatenVerzeichnis.Trim() = "" Then
                DatenVerzeichnis = Paket.Ordner
            End If
            Dim FreierSpeicher As Long = clsDateien.FreierSpeicher(DatenVerzeichnis)
            ' A negative free-space value skips the comparison; only a known value that is too
            ' small fails the check.
            If FreierSpeicher >= 0 AndAlso FreierSpeicher < ErforderlicheDaten Then
                Return New clsBefund With {.Bezeichnung = "Speicherplatz",
                                           .Bestanden = False,
                                           .Meldung = "Für die Datenbanken werden etwa " &
                                                      clsDateien.GroesseFormatieren(ErforderlicheDaten) &
                                                      " benötigt, auf dem Laufwerk " &
                                                      IO.Path.GetPathRoot(DatenVerzeichnis) &
                                                      " sind aber nur " &
                                                      clsDateien.GroesseFormatieren(FreierSpeicher) & " frei."}
            End If
            If DokumenteZiel.Trim() <> "" Then
                ' The documents need the full size of the package's documents subfolder, with no
                ' headroom. They are checked only when a target folder is set, against that
                ' target's free space.
                Dim ErforderlicheDokumente As Long = clsDateien.OrdnerGroesse(IO.Path.Combine(Paket.Ordner, clsPaket.DokumenteUnterordner))
                Dim FreierSpeicherDokumente As Long = clsDateien.FreierSpeicher(DokumenteZiel)
                If FreierSpeicherDokumente >= 0 AndAlso FreierSpeicherDokumente < ErforderlicheDokumente Then
                    Return New clsBefund With {.Bezeichnung = "Speicherplatz",
                                               .Bestanden = False,
                                               .Meldung = "Für die Bilder und Dokumente werden " &
                                                          clsDateien.GroesseFormatieren(ErforderlicheDokumente) &
                                                          " benötigt, am Zielort sind aber nur " &
                                                          clsDateien.GroesseFormatieren(FreierSpeicherDokumente) &
                                                          " frei."}
                End If
            End If
            Return New clsBefund With {.Bezeichnung = "Speicherplatz",
                                       .Bestanden = True,
                                       .Meldung = "Es ist genügend Speicherplatz vorhanden (benötigt etwa " &
                                                  clsDateien.GroesseFormatieren(ErforderlicheDaten) & ")."}
        Catch ex As Exception
            Return New clsBefund With {.Bezeichnung = "Speicherplatz", .Bestanden = True, .Meldung = ex.Message}
        End Try
    End Function

    ''' <summary>Prüft jede Sicherungsdatei am Server lesend auf Vollständigkeit.</summary>
    Private Function BefundeSicherungen(ByVal Paket As clsPaket, ByVal ZielEintraege As List(Of clsZielEintrag)) As List(Of clsBefund)
        Dim Ergebnis As New List(Of clsBefund)
        ' Fehler is reused for every file. It goes to SicherungPruefen on each call and is read
        ' only when that call fails.
        Dim Fehler As String = ""
        For Each Ziel As clsZielEintrag In ZielEintraege
            If Not Ziel.Einspielen Then
                Continue For
            End If
            ' Reports each file before it is checked; the percentage stays 0 because these checks
            ' are not counted as steps.
            RaiseEvent Fortschritt("Sicherung """ & Ziel.Eintrag.Name & """ wird geprüft …", 0)
            ' Each selected entry gets its own result, so a damaged file is named while the other
            ' files may still pass.
            If _Server.SicherungPruefen(Paket.SicherungsPfad(Ziel.Eintrag), Fehler) Then
                Ergebnis.Add(New clsBefund With {.Bezeichnung = "Sicherung " & Ziel.Eintrag.Name,
                                                 .Bestanden = True,
                                                 .Meldung = "Die Sicherungsdatei ist lesbar und vollständig."})
            Else
                Ergebnis.Add(New clsBefund With {.Bezeichnung = "Sicherung " & Ziel.Eintrag.Name,
                                                 .Bestanden = False,
                                                 .Meldung = "Die Sicherungsdatei ist beschädigt oder " &
                                                            "unvollständig: " & Fehler &
                                                            " Bitte den Paketordner erneut vom Datenträger kopieren."})
            End If
        Next Ziel
        Return Ergebnis
    End Function

    Private Sub DateiKopiert(ByVal Datei As String, ByVal KopiertBytes As Long, ByVal GesamtBytes As Long,
                             ByRef AbbrechenAnfordern As Boolean)
        ' Passes the cancellation flag back on every callback, so an Abbrechen call reaches the
        ' copy routine at its next callback.
        AbbrechenAnfordern = _Abbrechen
        ' The check on GesamtBytes avoids dividing by zero. E.g. 50 of 200 bytes reports CInt(0.25
        ' * 100) = 25.
        If GesamtBytes > 0 Then
            RaiseEvent Fortschritt("Kopiere " & Datei & " …", CInt(KopiertBytes / GesamtBytes * 100))
        End If
    End Sub

    ''' <summary>Ein Paket-Eintrag mit der Information, wie der Zielzustand aussieht und
    ''' was mit ihm geschehen soll.</summary>
    Public Class clsZielEintrag
        Public Property Eintrag As clsPaket.clsEintrag = Nothing
        ''' <summary>
        ''' Defaults to True, so every entry is restored until the caller deselects it.
        ''' </summary>
        Public Property Einspielen As Boolean = True
        ''' <summary>
        ''' Set by ZielZustandErmitteln. When True, Ausfuehren backs up the existing database first
        ''' and counts one extra progress step.
        ''' </summary>
        Public Property Vorhanden As Boolean = False
        Public Property VorhandenErstellt As Date = Nothing
        ''' <summary>
        ''' -1 means no count is known; BestandSichern logs any negative value as unknown.
        ''' </summary>
        Public Property VorhandenBeobachtungen As Integer = -1
    End Class

    ''' <summary>
    ''' One check result: a title, whether it passed and the message to show. Pruefen collects these
    ''' in a fixed order.
    ''' </summary>
    Public Class clsBefund
        Public Property Bezeichnung As String = ""
        ''' <summary>
        ''' Defaults to False, so a result passes only when a check sets it.
        ''' </summary>
        Public Property Bestanden As Boolean = False
        Public Property Meldung As String = ""
    End Class

End Class
