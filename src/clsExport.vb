' Builds a move package in a chosen folder by backing up each selected database to a .bak file,
' optionally copying each distinct picture and document folder once, and finally saving a manifest
' through clsPaket. Ausfuehren drives the work, logs each step via clsProtokoll and reports
' progress through the Fortschritt event. Abbrechen only sets a flag, which is checked before
' every database and folder step and handed to the file copy through the DateiKopiert callback.
' Any exception ends the run with False and the message in Fehlertext.
Imports System.Collections.Generic
Imports System.IO

Public Class clsExport

    Private ReadOnly _Server As clsSqlServer
    Private ReadOnly _Protokoll As clsProtokoll
    ''' <summary>
    ''' Set by Abbrechen, reset at the start of each Ausfuehren, and read between steps and in
    ''' DateiKopiert.
    ''' </summary>
    Private _Abbrechen As Boolean

    Public Event Fortschritt(Text As String, Prozent As Integer)

    Public Sub New(Server As clsSqlServer, Protokoll As clsProtokoll)
        _Server = Server
        _Protokoll = Protokoll
    End Sub

    ''' <summary>
    ''' Fordert einen laufenden Export zum Abbruch auf.
    ''' </summary>
    Public Sub Abbrechen()
        _Abbrechen = True
    End Sub

    ''' <summary>
    ''' Sichert alle ausgewählten Datenbanken und kopiert - bei gewünschter
    ''' Sicherung - die Bilder und Dokumente auf Dateiebene in den Paketordner.
    ''' Legt zum Schluss das Manifest ab.
    ''' </summary>
    ''' <param name="Datenbanken">Die zu sichernden Datenbanken mit ihren Dateipfaden.</param>
    ''' <param name="Paketordner">Der in der Wizard-Seite gewählte Paketordner.</param>
    ''' <param name="DokumenteSichern">Ob die Bilder und Dokumente mitgesichert werden sollen.</param>
    ''' <param name="Fehlertext">Zielvariable für eine verständliche Fehlermeldung.</param>
    ''' <returns>True bei Erfolg, sonst False.</returns>
    Public Function Ausfuehren(Datenbanken As List(Of clsSqlServer.clsDatenbank), Paketordner As String, DokumenteSichern As Boolean, ByRef Fehlertext As String) As Boolean

        Dim Paket As clsPaket
        Dim Eintrag As clsPaket.clsEintrag
        Dim Gesichert As Dictionary(Of String, String)
        Dim Schritte As Integer
        Dim Schritt As Integer

        Paket = New clsPaket()
        ' Maps a source folder to its package subfolder. Keys compare case-insensitively, so paths
        ' differing only in letter case count as the same folder.
        Gesichert = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Fehlertext = ""
        ' Cleared here so a cancel from an earlier run does not stop this one.
        _Abbrechen = False

        Try

            ' One step per backup, one more per entry when documents are copied, plus a final step
            ' for the manifest. For example, 3 databases with documents give 3*2+1 = 7 steps.
            Schritte = Datenbanken.Count * (If(DokumenteSichern, 2, 1)) + 1
            Schritt = 0

            Paket.Ordner = Paketordner
            Paket.DokumenteGesichert = DokumenteSichern
            Paket.Rechner = Environment.MachineName
            Paket.Zeitpunkt = Now
            Paket.Instanz = _Server.Instanz
            Paket.SqlServerVersion = _Server.ProduktVersion()
            Paket.SqlServerEdition = _Server.Edition()
            Paket.MultiBaseCSVersion = clsVersion.MultiBaseCSVersion()

            _Protokoll.Schreiben("Instanz: " & Paket.Instanz)
            _Protokoll.Schreiben("SQL Server: " & Paket.SqlServerVersion & " (" & Paket.SqlServerEdition & ")")
            _Protokoll.Schreiben("MultiBaseCS-Version: " & If(Paket.MultiBaseCSVersion = "", "unbekannt", Paket.MultiBaseCSVersion))
            _Protokoll.Schreiben("Paketordner: " & Paketordner)
            _Protokoll.Schreiben("Zu sichernde Datenbanken: " & Datenbanken.Count.ToString())
            _Protokoll.Schreiben("Bilder und Dokumente: " & If(DokumenteSichern, "werden mitgesichert", "werden auf Wunsch nicht gesichert"))

            ' Datenbanken sichern
            For Each Datenbank In Datenbanken

                If _Abbrechen Then
                    Fehlertext = "Der Vorgang wurde abgebrochen."
                    Return False
                End If

                Eintrag = New clsPaket.clsEintrag()
                Eintrag.Name = Datenbank.Name
                Eintrag.Dateiname = Datenbank.Name & ".bak"
                Eintrag.AnzahlBeobachtungen = Datenbank.AnzahlBeobachtungen

                Schritt += 1
                ' The percentage is raised before the backup starts. With 7 steps, the first
                ' database reports CInt(1/7*100) = 14.
                RaiseEvent Fortschritt("Datenbank """ & Datenbank.Name & """ wird gesichert …", CInt(Schritt / Schritte * 100))

                _Protokoll.Schreiben("Sichere Datenbank " & Datenbank.Name & " (" & Datenbank.GroesseMB.ToString("N0") & " MB)")
                _Server.Sichern(Datenbank.Name, Path.Combine(Paketordner, Eintrag.Dateiname), "MultiBaseCS Umzug von " & Environment.MachineName)

                ' Größe der fertigen Sicherung ermitteln (kann abweichen).
                Try
                    ' Takes the size from the written file, since it can differ from the database
                    ' size. If the file cannot be read, the entry keeps its existing size and the
                    ' export continues.
                    Eintrag.GroesseMB = New FileInfo(Path.Combine(Paketordner, Eintrag.Dateiname)).Length / 1024 / 1024
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try

                _Protokoll.Schreiben("  Sicherung erstellt: " & Eintrag.Dateiname & " (" & Eintrag.GroesseMB.ToString("N0") & " MB)")

                ' Pfad des Bild- und Dokumentordners ermitteln.
                Eintrag.PicturePathQuelle = clsEinstellungen.PicturePathErmitteln(Datenbank.PicturePath)

                Paket.Eintraege.Add(Eintrag)

            Next

            ' Bilder und Dokumente kopieren
            If DokumenteSichern Then

                ' Walks the package entries rather than the input list, so it uses the source
                ' folders resolved during the backups.
                For Each Eintrag In Paket.Eintraege

                    If _Abbrechen Then
                        Fehlertext = "Der Vorgang wurde abgebrochen."
                        Return False
                    End If

                    ' Counted before the skip checks so every entry uses its step and the
                    ' percentages stay on the Schritte scale.
                    Schritt += 1

                    ' Fehlenden Ordner-Eintrag als "keine Bilder vorhanden" nachweisen.
                    If Eintrag.PicturePathQuelle.Trim() = "" Then
                        _Protokoll.Schreiben("Keine Bilder und Dokumente für " & Eintrag.Name & " gefunden.")
                        Continue For
                    End If

                    ' Mehrere Datenbanken teilen oft denselben Ordner – auf Dateiebene nur einmal kopieren.
                    If Gesichert.ContainsKey(Eintrag.PicturePathQuelle) Then
                        Eintrag.DokumenteOrdner = Gesichert(Eintrag.PicturePathQuelle)
                        _Protokoll.Schreiben("Bilder und Dokumente für " & Eintrag.Name & " bereits als " & Eintrag.DokumenteOrdner & " gesichert.")
                        Continue For
                    End If

                    ' Numbers subfolders by distinct copied folders. The first gets number 1 and
                    ' the second number 2, and reused folders take no number. The entry stores
                    ' this relative path, not the full target.
                    Dim Ordner As String = clsPaket.DokumenteUnterordner & "\" & (Gesichert.Count + 1).ToString()
                    Dim Ziel As String = Path.Combine(Paketordner, Ordner)

                    RaiseEvent Fortschritt("Bilder und Dokumente werden kopiert …", CInt(Schritt / Schritte * 100))

                    _Protokoll.Schreiben("Kopiere Bilder und Dokumente aus " & Eintrag.PicturePathQuelle)

                    ' A False result is treated as a cancel, because the callback passes the
                    ' cancel flag to the copy.
                    If Not clsDateien.OrdnerKopieren(Eintrag.PicturePathQuelle, Ziel, AddressOf DateiKopiert) Then
                        Fehlertext = "Der Vorgang wurde abgebrochen."
                        Return False
                    End If

                    ' Recorded only after a successful copy, so a failed folder is never
                    ' referenced by later entries.
                    Gesichert.Add(Eintrag.PicturePathQuelle, Ordner)
                    Eintrag.DokumenteOrdner = Ordner

                    _Protokoll.Schreiben("  Kopiert nach " & Ordner & " (" & clsDateien.GroesseFormatieren(clsDateien.OrdnerGroesse(Ziel)) & ")")

                Next

            End If

            ' A fixed 100 stands for the final manifest step.
            RaiseEvent Fortschritt("Paketinformationen werden geschrieben …", 100)

            Paket.Speichern()

            _Protokoll.Schreiben("Manifest geschrieben: Umzugspaket.xml")
            _Protokoll.Schreiben("Sicherung abgeschlossen.")

            Return True

        Catch ex As Exception
            Fehlertext = ex.Message
            _Protokoll.Fehler(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fortschrittsmeldung für ein gerade kopiertes Bild- oder Dokument.
    ''' </summary>
    Private Sub DateiKopiert(Datei As String, KopiertBytes As Long, GesamtBytes As Long, ByRef AbbrechenAnfordern As Boolean)

        ' Hands the current cancel request back to the copy routine after each file.
        AbbrechenAnfordern = _Abbrechen

        ' Guards against dividing by a zero total. This percentage covers only the current folder
        ' copy, not the overall Schritte scale, so reported progress can jump back.
        If GesamtBytes > 0 Then
            RaiseEvent Fortschritt("Kopiere " & Datei & " …", CInt(KopiertBytes / GesamtBytes * 100))
        End If

    End Sub

End Class
