Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports DevExpress.Data
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraWizard
Imports Microsoft.Win32

Public Class frmAssistent

  'Symbole unseres Programms.
  Private Const SymbolRessource = "VelveTia.MultiBaseCS.ico"
  Private Const SymbolAlle = "VelveTia.checkbox.png"
  Private Const SymbolKeine = "VelveTia.checkbox_unchecked.png"
  Private Const TitelbildBreite = 168
  Private Const TitelbildHoehe = 400
  Private Const TitelbildRandOben = 24

  'Verbindung zum SQL Server und Protokoll des Vorgangs.
  Private ReadOnly _Server As New clsSqlServer
  Private ReadOnly _Protokoll As New clsProtokoll


  'Das zu sichernde oder bereits eingelesene Paket des alten Rechners.
  Private _Paket As New clsPaket
  Private _Datenbanken As New List(Of clsSqlServer.clsDatenbank)
  Private _ZielEintraege As New List(Of clsImport.clsZielEintrag)
  Private _DokumenteBytes As Long = 0
  Private _DokumenteSichernWunsch As Boolean = True
  Private _VorgangLaeuft As Boolean = False
  Private _Erfolgreich As Boolean = False
  Private _AbbruchGewuenscht As Boolean = False

  Private _Export As clsExport = Nothing
  Private _Import As clsImport = Nothing

  Public Sub New()
    'Den konfigurierten Skin und den cleveren Textumbruch in Meldungen verwenden.
    UserLookAndFeel.Default.SetSkinStyle(SkinSvgPalette.WXICompact.OfficeWhite)
    XtraMessageBox.SmartTextWrap = True

    InitializeComponent()

    'Programmsymbole setzen (insbesondere Titelbild des Assistenten).
    SymboleSetzen()
  End Sub

  ''' <summary>
  ''' Setzt Programmsymbol, Titelbild und die Symbole der Schaltflächen.
  ''' <remarks>Die Symbole müssen als Manifestressource eingebettet sein.</remarks>
  ''' </summary>
  Private Sub SymboleSetzen()
    'Programmsymbol und Titelbild aus der Ressource lesen. Das Icon wird einmal
    'gelesen und in mehreren Größen verwendet (Mono schließt den Datenstrom beim Lesen).
    Using Stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(SymbolRessource),
          Symbol As Icon = If(Stream Is Nothing, Nothing, New Icon(Stream))

      ' If the resource is missing, the whole method ends here, so the title image layout, its
      ' width and the four button images are not set either.
      If Stream Is Nothing Then Exit Sub

      'Programmsymbol für die Fensterkopfzeile.
      Me.Icon = New Icon(Symbol, New Size(32, 32))

      'Großes Icon als durchsichtiges Titelbild. Die Breite entspricht dem
      'Seitenrand des Assistenten.
      Using icon As New Icon(Symbol, New Size(128, 128))
        wizard.Image = TitelbildErzeugen(icon.ToBitmap)
      End Using

      'Mittleres Icon im Kopf der Assistentenseiten.
      Using icon As New Icon(Symbol, New Size(64, 64))
        wizard.HeaderImage = icon.ToBitmap
      End Using
    End Using

    'Titelbild unskaliert zeichnen.
    wizard.ImageLayout = ImageLayout.None

    'Breite des Titelbildbereichs.
    wizard.ImageWidth = TitelbildBreite

    'Symbole der Schaltflächen auf den Anzeigeseiten.
    btnDatenbankenAlle.Image = BildLaden(SymbolAlle)
    btnZielAlle.Image = BildLaden(SymbolAlle)
    btnDatenbankenKeine.Image = BildLaden(SymbolKeine)
    btnZielKeine.Image = BildLaden(SymbolKeine)
  End Sub

  ''' <summary>
  ''' Erzeugt ein 4-kanaliges Bild der gewünschten Titelbildbreite und
  ''' -höhe. Das Symbol liegt waagerecht mittig nahe dem oberen Rand.
  ''' <remarks>
  ''' Die Größe des Ursprungsbildes muss kleiner als das Titelbild sein.
  ''' </remarks>
  ''' </summary>
  ''' <param name="Symbol">Das Symbol, das in das Titelbild gezeichnet
  ''' werden soll.</param>
  ''' <returns>Ein 32-Bit-Bild mit ARGB-Kanälen und durchsichtigem Hintergrund.</returns>
  Private Shared Function TitelbildErzeugen(Symbol As Image) As Image

    Dim Bitmap As New Bitmap(TitelbildBreite, TitelbildHoehe, Imaging.PixelFormat.Format32bppArgb)

    Using Grafik As Graphics = Graphics.FromImage(Bitmap)

      'Alle Bildpunkte durchsichtig.
      Grafik.Clear(Color.Transparent)

      'Symbol waagerecht zentriert in den oberen Bereich übertragen.
      Grafik.DrawImage(Symbol,
                       CType((TitelbildBreite - Symbol.Width) / 2, Integer),
                       TitelbildRandOben, Symbol.Width, Symbol.Height)
    End Using

    ' The caller owns the returned bitmap. Here it becomes the wizard's title image.
    Return Bitmap
  End Function

  ''' <summary>
  ''' Lädt ein Bild aus den eingebetteten Manifestressourcen.
  ''' </summary>
  ''' <param name="Ressource">Die Manifestressource, die das 
  ''' anzuzeigende Symbol enthält.</param>
  ''' <returns>Das geladene Symbol oder Nothing falls es nicht vorhanden ist.</returns>
  Private Shared Function BildLaden(Ressource As String) As Image

    Try

      Using Stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(Ressource)
        If Stream Is Nothing Then Return Nothing
        'Das Bild braucht seinen Datenstrom, solange es besteht: daher eine eigene Kopie zurückgeben.
        Using Bild As Image = Image.FromStream(Stream)
          Return New Bitmap(Bild)
        End Using
      End Using
    Catch ex As Exception
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Die vom Anwender gewählte Betriebsart.
  ''' </summary>
  Private Enum eModus
    Sichern
    Einspielen
  End Enum

  Private ReadOnly Property Modus As eModus
    Get
      ' The radio group items carry the values 0 and 1, which match the order of eModus (Sichern =
      ' 0, Einspielen = 1). An unset value counts as backup.
      If IsNothing(rgModus.EditValue) Then Return eModus.Sichern
      Return CType(CInt(rgModus.EditValue), eModus)
    End Get
  End Property

  Private Sub frmAssistent_Load(sender As Object, e As EventArgs) Handles Me.Load
    'Standardeinstellungen.
    rgModus.EditValue = 0
    txtInstanz.EditValue = clsSqlServer.StandardInstanz
    txtBenutzer.EditValue = clsSqlServer.StandardBenutzer
    txtKennwort.EditValue = "multibasecs"
    chkIntegriert.Checked = False
    btnDokumenteZiel.EditValue = clsEinstellungen.PicturePathStandard()
  End Sub

  Private Sub frmAssistent_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    'Fokus direkt in das Eingabefeld der ersten Seite.
    FokusSetzen(wizard.SelectedPage)
  End Sub

  ''' <summary>
  ''' Setzt den Textkursor in ein Eingabefeld oder, falls es keines gibt
  ''' oder es deaktiviert ist, auf die Weiterschaltfläche.
  ''' </summary>
  Private Sub FokusSetzen(Seite As BaseWizardPage)
    Dim Ziel As Control = Nothing

    If Seite Is Me.pageWillkommen Then
      Ziel = Me.rgModus
    ElseIf Seite Is Me.pageAnmeldung Then
      Ziel = Me.txtInstanz
    ElseIf Seite Is Me.pageDatenbanken Then
      Ziel = Me.clbDatenbanken
    ElseIf Seite Is Me.pageZielordner Then
      Ziel = Me.btnZielordner
    ElseIf Seite Is Me.pagePaket Then
      Ziel = Me.btnPaketordner
    ElseIf Seite Is Me.pageKonflikte Then
      Ziel = Me.clbZiel
    ElseIf Seite Is Me.pageDokumente Then
      Ziel = Me.btnDokumenteZiel
    ElseIf Seite Is Me.pagePruefung Then
      'Auf der Prüfseite die Schaltfläche zum erneuten Prüfen.
      Ziel = Me.btnErneutPruefen
    End If

    'Gibt es kein Eingabefeld oder ist es deaktiviert, die Weiterschaltfläche suchen.
    If IsNothing(Ziel) OrElse Not Ziel.Enabled Then Ziel = Me.WeiterSchaltflaeche()

    If Not IsNothing(Ziel) Then
      Ziel.Select()
      'Bestehende Einträge auswählen, damit sie überschrieben oder gelöscht werden.
      If TypeOf Ziel Is TextEdit Then DirectCast(Ziel, TextEdit).SelectAll()
    End If

  End Sub

  ''' <summary>
  ''' Die Weiterschaltfläche des Wizards <c>wizard</c>.
  ''' </summary>
  ''' <returns>Die Weiterschaltfläche oder Nothing, wenn keine sichtbare und
  ''' aktive gefunden wurde.</returns>
  Private Function WeiterSchaltflaeche() As Control

    ' The wizard buttons are looked up among the wizard's own child controls and told apart by
    ' their caption. So NextText must already hold the current caption when this runs.
    For Each Ziel As Control In CType(wizard, Control).Controls
      If TypeOf Ziel Is WizardButton AndAlso
         Ziel.Visible AndAlso Ziel.Enabled Then
        If Ziel.Text = wizard.NextText OrElse
           Ziel.Text = wizard.FinishText Then
          Return Ziel
        End If
      End If
    Next

    Return Nothing

  End Function

  Private Sub frmAssistent_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    'Laufenden Vorgang nicht ungefragt durch Schließen des Assistenten abbrechen.
    If Not _VorgangLaeuft Then Return

    Dim Antwort As DialogResult = clsTaskMeldung.Zeige(
      Nothing,
      "Vorgang abbrechen?",
      "Der Vorgang läuft noch. Wenn Sie jetzt abbrechen, kann ein unvollständiger Stand zurückbleiben." & vbCrLf & vbCrLf &
      "Möchten Sie den Vorgang wirklich abbrechen?",
      "Vorgang abbrechen",
      MessageBoxButtons.YesNo,
      MessageBoxIcon.Warning,
      MessageBoxDefaultButton.Button1)

    If Antwort <> DialogResult.Yes Then
      ' Answering "No" keeps the window open and lets the run continue unchanged.
      e.Cancel = True
      Return
    End If

    'Den laufenden Vorgang zum nächsten möglichen Zeitpunkt abbrechen
    'und das Fenster bis zu dessen Ende offen halten.
    _AbbruchGewuenscht = True

    ' Only the object of the running mode is set. The other one is Nothing, or for _Import
    ' possibly the object left from the check page.
    If Not IsNothing(_Export) Then _Export.Abbrechen()
    If Not IsNothing(_Import) Then _Import.Abbrechen()

    ' Closing is refused even after the user agrees to abort. The run returns to VorgangStarten,
    ' which shows the result page. Only a later close, with _VorgangLaeuft False, actually closes
    ' the window.
    e.Cancel = True

  End Sub

  ''' <summary>
  ''' Geführte Navigation mit Zwischenprüfungen auf jeder Teilseite.
  ''' </summary>
  Private Sub wizard_SelectedPageChanging(sender As Object, e As WizardPageChangingEventArgs) Handles wizard.SelectedPageChanging

    'Rückwärts ohne Prüfung zur vorherigen Seite des gewählten Modus.
    If e.Direction = Direction.Backward Then
      ' The page list holds the pages of both modes in one sequence. Without this redirection,
      ' Back would step into pages of the other mode.
      e.Page = VorherigeSeite(e.PrevPage)
      Return
    End If

    ' Each check is keyed to the page being left. A failed check cancels the change and keeps the
    ' user on that page.
    If e.PrevPage Is Me.pageAnmeldung Then
      If Not AnmeldungUebernehmen() Then e.Cancel = True : Return
    End If

    If e.PrevPage Is Me.pageDatenbanken Then
      If AusgewaehlteDatenbanken.Count = 0 Then
        Hinweis("Keine Datenbank ausgewählt",
                "Bitte wählen Sie mindestens eine Datenbank aus.")
        e.Cancel = True : Return
      End If
    End If

    If e.PrevPage Is Me.pageZielordner Then
      If Not ZielordnerPruefen() Then e.Cancel = True : Return
    End If

    If e.PrevPage Is Me.pagePaket Then
      If Not PaketordnerPruefen() Then e.Cancel = True : Return
    End If

    If e.PrevPage Is Me.pageKonflikte Then
      If Not EinspielAuswahlUebernehmen() Then e.Cancel = True : Return
    End If

    If e.PrevPage Is Me.pageDokumente Then
      If Not DokumenteZielPruefen() Then e.Cancel = True : Return
    End If

    ' The target is always chosen here rather than taken from the page order, for the same reason
    ' as on the way back.
    e.Page = NaechsteSeite(e.PrevPage)

  End Sub

  Private Sub wizard_SelectedPageChanged(sender As Object, e As WizardPageChangedEventArgs) Handles wizard.SelectedPageChanged

    ' The caption must change before FokusSetzen runs, because WeiterSchaltflaeche finds the
    ' button by its caption.
    WeiterSchaltflaecheBeschriften(e.Page)

    If e.Page Is Me.pageDatenbanken Then DatenbankenAnzeigen()
    If e.Page Is Me.pageZielordner Then ZielordnerAnzeigen()
    If e.Page Is Me.pageKonflikte Then KonflikteAnzeigen()
    If e.Page Is Me.pageDokumente Then DokumenteAnzeigen()
    If e.Page Is Me.pagePruefung Then PruefungAusfuehren()
    ' The run blocks inside this handler until it finishes and then switches to the completion
    ' page itself. Focus handling is skipped here.
    If e.Page Is Me.pageAusfuehrung Then VorgangStarten() : Return

    'Textkursor setzen, nachdem die Seite vollständig angezeigt ist.
    BeginInvoke(New Action(Of BaseWizardPage)(AddressOf FokusSetzen), e.Page)

  End Sub

  ''' <summary>
  ''' Beschriftet nur die Weiterschaltfläche der aktuellen Seite um.
  ''' Die übrigen Schaltflächen bleiben unverändert.
  ''' </summary>
  Private Sub WeiterSchaltflaecheBeschriften(Seite As BaseWizardPage)

    ' The Next button is renamed on the last input page of each mode: "Sichern" before the backup,
    ' "Einspielen" before the restore.
    If Me.Modus = eModus.Sichern AndAlso Seite Is Me.pageZielordner Then
      wizard.NextText = "Sichern"
    ElseIf Me.Modus = eModus.Einspielen AndAlso Seite Is Me.pagePruefung Then
      wizard.NextText = "Einspielen"
    Else
      wizard.NextText = "Weiter"
    End If

  End Sub

  Private Function NaechsteSeite(Aktuell As BaseWizardPage) As BaseWizardPage

    If Aktuell Is Me.pageWillkommen Then Return Me.pageAnmeldung

    If Me.Modus = eModus.Sichern Then
      If Aktuell Is Me.pageAnmeldung Then Return Me.pageDatenbanken
      If Aktuell Is Me.pageDatenbanken Then Return Me.pageZielordner
      If Aktuell Is Me.pageZielordner Then Return Me.pageAusfuehrung
    Else
      If Aktuell Is Me.pageAnmeldung Then Return Me.pagePaket
      If Aktuell Is Me.pagePaket Then Return Me.pageKonflikte
      If Aktuell Is Me.pageKonflikte Then Return Me.pageDokumente
      If Aktuell Is Me.pageDokumente Then Return Me.pagePruefung
      If Aktuell Is Me.pagePruefung Then Return Me.pageAusfuehrung
    End If

    'Sonst die Abschlussseite.
    Return Me.pageAbschluss
  End Function

  'Siehe auch "NaechsteSeite".
  Private Function VorherigeSeite(Aktuell As BaseWizardPage) As BaseWizardPage

    ' pageAusfuehrung and pageAbschluss never reach this method through Back, because both have
    ' AllowBack set to False.
    If Aktuell Is Me.pageAnmeldung Then Return Me.pageWillkommen

    If Me.Modus = eModus.Sichern Then
      If Aktuell Is Me.pageDatenbanken Then Return Me.pageAnmeldung
      If Aktuell Is Me.pageZielordner Then Return Me.pageDatenbanken
    Else
      If Aktuell Is Me.pagePaket Then Return Me.pageAnmeldung
      If Aktuell Is Me.pageKonflikte Then Return Me.pagePaket
      If Aktuell Is Me.pageDokumente Then Return Me.pageKonflikte
      If Aktuell Is Me.pagePruefung Then Return Me.pageDokumente
    End If

    'Sonst die Willkommenseite.
    Return Me.pageWillkommen
  End Function

  ''' <summary>
  ''' Übernimmt die Angaben der Anmeldeseite in das Serverobjekt
  ''' <c>_Server</c> und prüft die Verbindung.
  ''' </summary>
  ''' <returns>True, wenn die Anmeldung erfolgreich war, sonst False.</returns>
  Private Function AnmeldungUebernehmen() As Boolean

    Dim Fehler As String = ""

    If FeldText(txtInstanz) = "" Then
      lblAnmeldungStatus.Text = "Es wurde kein Server angegeben."
      Hinweis("Kein Server angegeben",
              "Bitte geben Sie den Server an. Bei einer Standardinstallation lautet der Eintrag ""localhost\MultiBaseCS"".")
      Return False
    ElseIf Not chkIntegriert.Checked AndAlso FeldText(txtBenutzer) = "" Then
      lblAnmeldungStatus.Text = "Es wurde kein Benutzer angegeben."
      Hinweis("Kein Benutzer angegeben",
              "Bitte geben Sie einen Benutzer an. Bei einer Standardinstallation lautet er ""sa"".")
      Return False
    End If

    _Server.Instanz = FeldText(txtInstanz)
    ' User name and password are copied even when Windows authentication is chosen. The flag below
    ' decides which of them is used.
    _Server.Benutzer = FeldText(txtBenutzer)
    ' Unlike the other fields, the password is not trimmed, so leading or trailing spaces stay
    ' part of it.
    _Server.Kennwort = If(IsNothing(txtKennwort.EditValue), "", txtKennwort.EditValue.ToString)
    _Server.IntegrierteSicherheit = chkIntegriert.Checked

    Cursor = Cursors.WaitCursor
    Try

      If _Server.VerbindungPruefen(Fehler) Then
        lblAnmeldungStatus.Text = "Die Verbindung zur Datenbank ist möglich."
        Return True
      End If

    Finally
      Cursor = Cursors.Default
    End Try

    lblAnmeldungStatus.Text = Fehler
    Hinweis("Verbindung fehlgeschlagen", Fehler)
    Return False

  End Function

  Private Sub btnVerbindungPruefen_Click(sender As Object, e As EventArgs) Handles btnVerbindungPruefen.Click

    If AnmeldungUebernehmen() Then
      clsTaskMeldung.Zeige(
            Nothing,
            "Verbindung erfolgreich getestet",
            "Die Verbindung zur Datenbank ist möglich.",
            "Verbindung prüfen",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information,
            MessageBoxDefaultButton.Button1)
    End If

  End Sub

  Private Sub chkIntegriert_CheckedChanged(sender As Object, e As EventArgs) Handles chkIntegriert.CheckedChanged
    txtBenutzer.Enabled = Not chkIntegriert.Checked
    txtKennwort.Enabled = Not chkIntegriert.Checked
  End Sub

  ''' <summary>
  ''' Zeigt alle MultiBaseCS-Datenbanken des angemeldeten SQL-Servers und die
  ''' Anzahl ihrer Beobachtungen an. Alle Datenbanken sind voreingestellt angekreuzt.
  ''' </summary>
  Private Sub DatenbankenAnzeigen()

    ' The list is rebuilt each time the page is shown, so earlier unchecked entries are checked
    ' again.
    clbDatenbanken.Items.Clear()
    Cursor = Cursors.WaitCursor

    Try

      _Datenbanken = _Server.DatenbankenErmitteln
      For Each Datenbank As clsSqlServer.clsDatenbank In _Datenbanken

        'Anzahl Beobachtungen zur späteren Kontrolle ermitteln.
        'Im Listeneintrag vermerken.
        Datenbank.AnzahlBeobachtungen = _Server.AnzahlBeobachtungen(Datenbank.Name)

        'Bilderpfad einlesen, um den benötigten Speicherplatz einzuschätzen.
        'Im Listeneintrag vermerken.
        Datenbank.PicturePath = _Server.PicturePathLesen(Datenbank.Name)

        clbDatenbanken.Items.Add(Datenbank,
                                 Datenbank.Name & "   (" &
                                 Datenbank.GroesseMB.ToString("N0") & " MB" &
                                 If(Datenbank.AnzahlBeobachtungen >= 0,
                                    ", " & Datenbank.AnzahlBeobachtungen.ToString("N0") & " Beobachtungen",
                                    "") &
                                 ")",
                                 CheckState.Checked,
                                 True)
      Next

      lblDatenbankenInfo.Text = "Auf diesem Rechner wurden " & _Datenbanken.Count.ToString & " MultiBaseCS-Datenbanken gefunden."
      If _Datenbanken.Count = 0 Then lblDatenbankenInfo.Text = "Auf diesem Rechner wurde keine MultiBaseCS-Datenbank gefunden."

    Catch Ex As Exception
      Hinweis("Datenbanken nicht gelesen",
                    "Die Datenbanken konnten nicht gelesen werden: " & Ex.Message)
    Finally
      Cursor = Cursors.Default
    End Try
  End Sub

  Private Sub btnDatenbankenAlle_Click(sender As Object, e As EventArgs) Handles btnDatenbankenAlle.Click
    clbDatenbanken.CheckAll()
  End Sub

  Private Sub btnDatenbankenKeine_Click(sender As Object, e As EventArgs) Handles btnDatenbankenKeine.Click
    clbDatenbanken.UnCheckAll()
  End Sub

  Private Sub btnZielAlle_Click(sender As Object, e As EventArgs) Handles btnZielAlle.Click
    clbZiel.CheckAll()
  End Sub

  Private Sub btnZielKeine_Click(sender As Object, e As EventArgs) Handles btnZielKeine.Click
    clbZiel.UnCheckAll()
  End Sub

  ''' <summary>
  ''' Alle angekreuzten Datenbanken.
  ''' </summary>
  Private Function AusgewaehlteDatenbanken() As List(Of clsSqlServer.clsDatenbank)
    Dim Auswahl As New List(Of clsSqlServer.clsDatenbank)

    For i As Integer = 0 To Me.clbDatenbanken.ItemCount - 1
      If clbDatenbanken.GetItemChecked(i) Then
        Auswahl.Add(DirectCast(clbDatenbanken.GetItemValue(i), clsSqlServer.clsDatenbank))
      End If
    Next

    Return Auswahl

  End Function

  ''' <summary>
  ''' Ermittelt den Speicherplatz der zu sichernden Dokumente einmal je
  ''' Dokumentenverzeichnis und zeigt die Angaben zum Speicherort der Sicherung an.
  ''' </summary>
  Private Sub ZielordnerAnzeigen()

    'Mehrere ausgewählte Datenbanken können in denselben Ordner zeigen.
    Dim Ordner As New List(Of String)
    ' The total is reset because this page can be reached again after going back and changing the
    ' selection.
    _DokumenteBytes = 0

    Cursor = Cursors.WaitCursor
    Try

      For Each Datenbank In AusgewaehlteDatenbanken()
        Dim Pfad As String = clsEinstellungen.PicturePathErmitteln(Datenbank.PicturePath)
        ' Paths are compared in lower case, so databases whose picture folders differ only in case
        ' are counted once. Databases without a picture path add nothing.
        If Pfad = "" OrElse Ordner.Contains(Pfad.ToLower) Then Continue For

        Ordner.Add(Pfad.ToLower)
        _DokumenteBytes += clsDateien.OrdnerGroesse(Pfad)
      Next

    Finally
      Cursor = Cursors.Default
    End Try

    If _DokumenteBytes > 0 Then
      chkDokumenteSichern.Properties.Caption = "Bilder und Dokumente mitsichern   (" &
                                               clsDateien.GroesseFormatieren(_DokumenteBytes) & ")"
      ' Enabled is set before Checked, so the CheckedChanged handler sees the correct state. In
      ' this branch it stores the same wish again. In the other branch it ignores the forced
      ' False.
      chkDokumenteSichern.Enabled = True
      chkDokumenteSichern.Checked = _DokumenteSichernWunsch
    Else
      chkDokumenteSichern.Properties.Caption = "Bilder und Dokumente mitsichern   (keine vorhanden)"
      chkDokumenteSichern.Enabled = False
      chkDokumenteSichern.Checked = False
    End If

    ZielordnerInfoAktualisieren()

  End Sub

  ''' <summary>
  ''' Ob die Bilder und Dokumente gesichert werden. Fehlen sie, gibt es nichts zu
  ''' sichern und der Schalter ist deaktiviert.
  ''' </summary>
  Private ReadOnly Property DokumenteSichern As Boolean
    Get
      ' A box that was left checked but then disabled because there are no documents does not
      ' count as backing up.
      Return chkDokumenteSichern.Enabled AndAlso chkDokumenteSichern.Checked
    End Get
  End Property

  ''' <summary>
  ''' Schätzt den benötigten Speicherplatz für die gewählte Sicherung grob ab:
  ''' die Datenbankdateien und — falls mitgesichert — die Dokumente und Bilder.
  ''' </summary>
  Private Sub ZielordnerInfoAktualisieren()

    Dim DatenbankenMB As Double = 0
    For Each Datenbank In AusgewaehlteDatenbanken()
      DatenbankenMB += Datenbank.GroesseMB
    Next

    'Die Datenbankgröße dient als Schätzung für die Sicherungsdateien.
    lblZielordnerInfo.Text = "Benötigter Speicherplatz:" & vbCrLf &
                             "    Datenbanken: etwa " & clsDateien.GroesseFormatieren(CLng(DatenbankenMB * 1024 * 1024)) & vbCrLf &
                             "    Bilder und Dokumente: " & If(DokumenteSichern, clsDateien.GroesseFormatieren(_DokumenteBytes), If(_DokumenteBytes > 0, "werden nicht gesichert", "keine vorhanden")) & vbCrLf & vbCrLf &
                             "Der Assistent legt in diesem Ordner für jede Datenbank eine Sicherungsdatei" & If(DokumenteSichern, ", die Bilder und Dokumente", "") & " sowie eine Beschreibung des Pakets ab." & vbCrLf & vbCrLf &
                             If(_DokumenteBytes > 0 AndAlso Not DokumenteSichern, "Ihre Bilder und Dokumente bleiben dabei zurück. Auf dem neuen Rechner fehlen sie dann, und die Verknüpfungen in MultiBaseCS bleiben leer, bis Sie die Dateien selbst übertragen." & vbCrLf & vbCrLf, "") &
                             "Kopieren Sie anschließend den gesamten Ordner auf den neuen Rechner und starten Sie dort diesen Assistenten erneut."

  End Sub

  Private Sub chkDokumenteSichern_CheckedChanged(sender As Object, e As EventArgs) Handles chkDokumenteSichern.CheckedChanged
    'Nur ein echter Wunsch des Anwenders wird festgehalten, nicht das automatische
    'Zurücknehmen, wenn keine Dokumente vorhanden sind.
    If chkDokumenteSichern.Enabled Then _DokumenteSichernWunsch = chkDokumenteSichern.Checked
    ZielordnerInfoAktualisieren()
  End Sub

  ''' <summary>
  ''' Prüft den gewählten Zielordner vor dem Weiterwechseln.
  ''' </summary>
  ''' <returns>True, wenn der Zielordner Daten aufnehmen kann.</returns>
  Private Function ZielordnerPruefen() As Boolean

    Dim Zielordner = FeldText(btnZielordner)

    If Zielordner = "" Then
      Hinweis("Kein Ordner ausgewählt",
              "Bitte wählen Sie einen Ordner für die Sicherung aus.")
      Return False
    End If

    ' The cheap checks come first. The confirmations come last, so the user is never asked to
    ' confirm and then rejected.
    If Not clsDateien.OrdnerBeschreibbar(Zielordner) Then
      Hinweis("Ordner nicht beschreibbar",
              $"In den Ordner ""{Zielordner}"" kann nicht geschrieben werden. Bitte wählen Sie einen anderen Ordner.")
      Return False
    End If

    'Sicherungsordner darf nicht im Bilderverzeichnis liegen.
    If DokumenteSichern Then
      For Each Datenbank In AusgewaehlteDatenbanken()
        Dim Pfad As String = clsEinstellungen.PicturePathErmitteln(Datenbank.PicturePath)
        If Pfad = "" Then Continue For
        If clsDateien.OrdnerUeberschneidenSich(Zielordner, Pfad) Then
          Hinweis("Ordner ungeeignet",
            "Der gewählte Ordner liegt im Verzeichnis Ihrer Bilder und Dokumente:" & vbCrLf & vbCrLf &
            "    " & Pfad & vbCrLf & vbCrLf &
            "Der Assistent würde dabei in sich selbst kopieren. Bitte wählen Sie einen " &
            "Ordner außerhalb dieses Verzeichnisses, zum Beispiel auf einem USB-Stick.")
          Return False
        End If
      Next
    End If

    If Not SpeicherplatzPruefen(Zielordner) Then Return False

    If _DokumenteBytes > 0 AndAlso Not DokumenteSichern Then
      If clsTaskMeldung.Zeige(
        Nothing,
        "Ohne Bilder und Dokumente sichern?",
        "Ihre Bilder und Dokumente (" & clsDateien.GroesseFormatieren(_DokumenteBytes) & ") werden nicht mitgesichert." & vbCrLf & vbCrLf &
        "Auf dem neuen Rechner fehlen sie dann, und die Verknüpfungen in MultiBaseCS bleiben leer, bis Sie die Dateien selbst übertragen." & vbCrLf & vbCrLf &
        "Möchten Sie fortfahren?",
        "Ohne Bilder und Dokumente sichern",
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Warning,
        MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then
        Return False
      End If
    End If

    ' Umzugspaket.xml marks a folder as holding a package. Its presence is the only sign of an
    ' earlier backup checked here.
    If File.Exists(Path.Combine(Zielordner, clsPaket.ManifestDateiname)) AndAlso
       clsTaskMeldung.Zeige(
         Nothing,
         "Vorhandene Sicherung überschreiben?",
         "Der Ordner enthält bereits eine Sicherung. Diese wird überschrieben." & vbCrLf & vbCrLf &
         "Möchten Sie fortfahren?",
         "Vorhandene Sicherung",
         MessageBoxButtons.YesNo,
         MessageBoxIcon.Question,
         MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Stellt sicher, dass auf dem Zielmedium genug Platz für die gewählte Sicherung
  ''' frei ist.
  ''' </summary>
  ''' <param name="Zielordner">Der vorgeschlagene Ordner für die Sicherung.</param>
  ''' <returns>True, wenn der Platz ausreicht oder die Prüfung nicht möglich ist.</returns>
  Private Function SpeicherplatzPruefen(Zielordner As String) As Boolean

    Dim BenoetigtBytes As Long = 0

    'Die Sicherungsdateien werden mit der Datenbankgröße abgeschätzt.
    For Each Datenbank In AusgewaehlteDatenbanken()
      ' The database size stands in for the size of its backup file, as in
      ' ZielordnerInfoAktualisieren.
      BenoetigtBytes += CLng(Datenbank.GroesseMB * 1024 * 1024)
    Next

    If DokumenteSichern Then BenoetigtBytes += _DokumenteBytes

    Dim FreiBytes As Long = clsDateien.FreierSpeicher(Zielordner)
    ' A negative value means the free space could not be found out. The check then lets the user
    ' continue.
    If FreiBytes < 0 Then Return True                               'Prüfung nicht möglich.

    If FreiBytes < BenoetigtBytes Then
      Hinweis("Zu wenig Speicherplatz",
              "Auf dem gewählten Datenträger ist zu wenig Platz frei." & vbCrLf & vbCrLf &
              "    Benötigt:  etwa " & clsDateien.GroesseFormatieren(BenoetigtBytes) & vbCrLf &
              "    Verfügbar: " & clsDateien.GroesseFormatieren(FreiBytes) & vbCrLf & vbCrLf &
              "Bitte wählen Sie einen anderen Ordner oder schaffen Sie Platz.")
      Return False
    End If

    Return True
  End Function

  Private Function PaketordnerPruefen() As Boolean

    If FeldText(btnPaketordner) = "" Then
      Hinweis("Kein Ordner ausgewählt",
        "Bitte wählen Sie den Ordner aus, den Sie auf dem alten Rechner erstellt haben.")
      Return False
    End If

    ' _Paket is filled by PaketLesen when the folder is chosen or typed in. A folder without a
    ' readable package leaves it empty, so this blocks.
    If _Paket.Eintraege.Count = 0 Then
      Hinweis("Keine gesicherten Daten gefunden",
        "Im gewählten Ordner wurden keine gesicherten Daten gefunden." & vbCrLf & vbCrLf &
        "Bitte wählen Sie den Ordner, in dem die Datei ""Umzugspaket.xml"" liegt.")
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Prüft vor dem Weiterwechseln, dass der Zielordner für Dokumente und Bilder
  ''' gewählt, beschreibbar und außerhalb des Paketordners ist, wenn das Paket
  ''' Dokumente enthält. Ist keine Verzeichniswahl nötig, wird nichts geprüft.
  ''' </summary>
  ''' <returns>True, wenn der Zielordner übernommen werden kann.</returns>
  Private Function DokumenteZielPruefen() As Boolean

    Dim Zielordner = FeldText(btnDokumenteZiel)

    'Die Verzeichnisauswahl ist nur nötig, wenn eingespielte Datenbanken
    'Dokumente mitbringen.
    Dim BenoetigtDokumente As Boolean = False
    For Each Ziel In _ZielEintraege
      ' Einspielen was set by EinspielAuswahlUebernehmen, so only databases the user kept selected
      ' count here.
      If Ziel.Einspielen AndAlso Ziel.Eintrag.DokumenteOrdner.Trim <> "" Then
        BenoetigtDokumente = True
        Exit For
      End If
    Next

    If Not BenoetigtDokumente Then Return True

    If Zielordner = "" Then
      Hinweis("Kein Ordner ausgewählt",
              "Bitte wählen Sie einen Ordner für Ihre Bilder und Dokumente aus." & vbCrLf & vbCrLf &
              "Das Paket enthält Bilder und Dokumente. Ohne Zielordner würden sie nicht übertragen, und in MultiBaseCS blieben die Verknüpfungen leer.")
      Return False
    End If

    ' Copying into the package folder would mix the restored documents with the package.
    If clsDateien.OrdnerUeberschneidenSich(Zielordner, _Paket.Ordner) Then
      Hinweis("Ordner ungeeignet",
              "Der gewählte Ordner liegt im Ordner mit den gesicherten Daten." & vbCrLf & vbCrLf &
              "Bitte wählen Sie ein Verzeichnis auf diesem Rechner, zum Beispiel den Vorschlag " & clsEinstellungen.PicturePathStandard() & ".")
      Return False
    End If

    If Not clsDateien.OrdnerBeschreibbar(Zielordner) Then
      Hinweis("Ordner nicht beschreibbar",
              $"In den Ordner ""{Zielordner}"" kann nicht geschrieben werden. Bitte wählen Sie einen anderen Ordner.")
      Return False
    End If

    Return True

  End Function

  Private Sub btnZielordner_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnZielordner.ButtonClick
    OrdnerWaehlen(btnZielordner, "Wählen Sie den Ordner, in dem die Sicherung abgelegt werden soll.")
  End Sub

  Private Sub btnPaketordner_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnPaketordner.ButtonClick
    If OrdnerWaehlen(btnPaketordner, "Wählen Sie den Ordner mit den gesicherten Daten.") Then PaketLesen()
  End Sub

  Private Sub btnPaketordner_EditValueChanged(sender As Object, e As EventArgs) Handles btnPaketordner.EditValueChanged
    'Auch eine direkte Pfadeingabe löst das Ereignis aus.
    Dim Paketordner As String = FeldText(btnPaketordner)

    ' Without the package file the previous package is discarded. This way PaketordnerPruefen
    ' cannot pass on data from a folder that is no longer selected.
    If Paketordner <> "" AndAlso File.Exists(Path.Combine(Paketordner, clsPaket.ManifestDateiname)) Then
      PaketLesen()
    Else
      _Paket = New clsPaket
      memPaketInfo.Text = ""
    End If
  End Sub

  Private Sub btnDokumenteZiel_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnDokumenteZiel.ButtonClick
    OrdnerWaehlen(btnDokumenteZiel, "Wählen Sie den Ordner für Bilder und Dokumente.")
  End Sub

  Private Sub PaketLesen()

    Dim Fehler As String = ""
    Dim Info As New StringBuilder

    ' The package is recreated before loading, so a failed load leaves an empty package rather
    ' than the previous one.
    _Paket = New clsPaket
    If Not _Paket.Laden(FeldText(btnPaketordner), Fehler) Then
      memPaketInfo.Text = Fehler
      Return
    End If

    Info.AppendLine("Gesichert am " & _Paket.Zeitpunkt.ToString("dd.MM.yyyy 'um' HH:mm") & " auf dem Rechner " & _Paket.Rechner)
    Info.AppendLine("SQL Server der Quelle: " & _Paket.SqlServerVersion & " (" & _Paket.SqlServerEdition & ")")
    Info.AppendLine("MultiBaseCS-Version der Quelle: " & If(_Paket.MultiBaseCSVersion.Trim = "", "unbekannt", _Paket.MultiBaseCSVersion))
    Info.AppendLine("Bilder und Dokumente: " & If(_Paket.DokumenteGesichert, "im Paket enthalten", "nicht mitgesichert"))
    Info.AppendLine()
    Info.AppendLine("Enthaltene Datenbanken:")
    For Each Eintrag In _Paket.Eintraege
      Info.AppendLine("    " & Eintrag.Name & "   (" &
                      Eintrag.GroesseMB.ToString("N0") & " MB" &
                      If(Eintrag.AnzahlBeobachtungen >= 0,
                         ", " & Eintrag.AnzahlBeobachtungen.ToString("N0") & " Beobachtungen",
                         "") &
                      ")")
    Next
    memPaketInfo.Text = Info.ToString

  End Sub

  ''' <summary>
  ''' Ermittelt den Bestand des neuen Rechners und zeigt die Datenbanken des Pakets
  ''' zur Auswahl an. Bereits vorhandene Datenbanken werden als zu ersetzend
  ''' gekennzeichnet.
  ''' </summary>
  Private Sub KonflikteAnzeigen()

    Dim Konflikte As Integer = 0

    clbZiel.Items.Clear()
    Cursor = Cursors.WaitCursor

    Try

      ' The state of this machine is read again on every visit. This replaces _ZielEintraege and
      ' checks all entries again.
      _ZielEintraege = New clsImport(_Server, _Protokoll).ZielZustandErmitteln(_Paket)
      For Each Ziel In _ZielEintraege

        Dim Anzeige As String = Ziel.Eintrag.Name & "   (" &
                                Ziel.Eintrag.GroesseMB.ToString("N0") & " MB)"
        If Ziel.Vorhanden Then
          Konflikte += 1
          Anzeige &= "   —   ERSETZT die vorhandene Datenbank vom " & Ziel.VorhandenErstellt.ToString("dd.MM.yyyy") & If(Ziel.VorhandenBeobachtungen >= 0, " mit " & Ziel.VorhandenBeobachtungen.ToString("N0") & " Beobachtungen", "")
        End If
        ' The entry object itself is stored as the item value. EinspielAuswahlUebernehmen
        ' therefore changes the same objects that _ZielEintraege holds.
        clbZiel.Items.Add(Ziel, Anzeige, CheckState.Checked, True)

      Next

      If Konflikte = 0 Then
        lblKonflikteInfo.Text = "Keine der Datenbanken ist auf diesem Rechner bereits vorhanden. Es wird nichts überschrieben."
      Else
        lblKonflikteInfo.Text = KonflikteSatz(Konflikte, _ZielEintraege.Count) &
                                " Der bisherige Stand wird vorher im Unterordner ""Ersetzt"" des Sicherungsordners abgelegt, damit nichts verloren geht. Entfernen Sie den Haken, wenn eine Datenbank nicht eingespielt werden soll."
      End If

    Catch ex As Exception
      Hinweis("Bestand nicht geprüft",
              "Der Bestand auf diesem Rechner konnte nicht geprüft werden: " & ex.Message)
    Finally
      Cursor = Cursors.Default
    End Try

  End Sub

  Private Shared Function KonflikteSatz(Konflikte As Integer, Gesamt As Integer) As String
    ' Examples: 1 of 1 gives the singular sentence about "the" database, 1 of 3 gives "one of
    ' the", 3 of 3 gives "all 3", and 2 of 3 gives "2 of the".
    If Konflikte = 1 AndAlso Gesamt = 1 Then Return "Die Datenbank ist auf diesem Rechner bereits vorhanden und wird ersetzt."
    If Konflikte = 1 Then Return "Eine der Datenbanken ist auf diesem Rechner bereits vorhanden und wird ersetzt."
    If Konflikte = Gesamt Then Return "Alle " & Gesamt.ToString & " Datenbanken sind auf diesem Rechner bereits vorhanden und werden ersetzt."
    Return Konflikte.ToString & " der Datenbanken sind auf diesem Rechner bereits vorhanden und werden ersetzt."
  End Function

  ''' <summary>
  ''' Übernimmt die Auswahl der Konfliktliste in die Zieleinträge und fragt vor
  ''' dem Ersetzen vorhandener Datenbanken noch einmal nach.
  ''' </summary>
  Private Function EinspielAuswahlUebernehmen() As Boolean

    Dim Ersetzungen As New List(Of String)
    Dim Anzahl As Integer = 0
    For i As Integer = 0 To Me.clbZiel.ItemCount - 1
      Dim Ziel As clsImport.clsZielEintrag = DirectCast(Me.clbZiel.GetItemValue(i), clsImport.clsZielEintrag)
      ' The flag is written for every entry before any check, so it also stays set when the
      ' confirmation below is declined.
      Ziel.Einspielen = Me.clbZiel.GetItemChecked(i)
      If Ziel.Einspielen Then
        Anzahl += 1
        If Ziel.Vorhanden Then Ersetzungen.Add(Ziel.Eintrag.Name)
      End If
    Next

    ' Unchecking everything would leave nothing to restore.
    If Anzahl = 0 Then
      Hinweis("Keine Datenbank ausgewählt", "Bitte wählen Sie mindestens eine Datenbank aus.")
      Return False
    End If

    If Ersetzungen.Count > 0 Then
      ' The wording and the dialog title switch between singular and plural with the number of
      ' databases that are replaced.
      Dim Einzahl As Boolean = Ersetzungen.Count = 1
      If clsTaskMeldung.Zeige(
        Nothing,
        "Datenbanken ersetzen?",
        (If(Einzahl, "Folgende Datenbank auf diesem Rechner wird", "Folgende Datenbanken auf diesem Rechner werden")) & " durch die gesicherten Daten ersetzt:" & vbCrLf & vbCrLf &
        "    " & String.Join(vbCrLf & "    ", Ersetzungen.ToArray) & vbCrLf & vbCrLf &
        "Der bisherige Stand wird vorher gesichert." & vbCrLf & vbCrLf &
        "Möchten Sie fortfahren?",
        If(Einzahl, "Datenbank ersetzen", "Datenbanken ersetzen"),
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Warning,
        MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Zeigt die Bilder- und Dokumentenpfade des alten Rechners an und gibt die
  ''' Auswahl des Zielordners frei, wenn eingespielte Datenbanken Dokumente haben.
  ''' </summary>
  Private Sub DokumenteAnzeigen()

    'Mehrere Datenbanken können in denselben Ordner zeigen.
    Dim Pfade As New List(Of String)
    For Each Ziel In _ZielEintraege
      ' Only selected databases with a documents folder count. Paths are compared exactly as
      ' stored, case included.
      If Not Ziel.Einspielen OrElse Ziel.Eintrag.DokumenteOrdner.Trim = "" Then Continue For
      If Not Pfade.Contains(Ziel.Eintrag.PicturePathQuelle) Then Pfade.Add(Ziel.Eintrag.PicturePathQuelle)
    Next

    ' With no paths, the documents folder is not asked for. DokumenteZielPruefen follows the same
    ' rule and lets the page pass.
    If Pfade.Count = 0 Then

      btnDokumenteZiel.Enabled = False
      lblDokumenteInfo.Text = ""
      ' The package holds documents, but none of the selected databases brings any.
      If _Paket.DokumenteGesichert Then
        lblDokumenteQuelle.Text = "Das Paket enthält keine Bilder und Dokumente. Sie können diesen Schritt überspringen."
      Else
        lblDokumenteQuelle.Text = "Beim Sichern auf dem alten Rechner wurden die Bilder und Dokumente nicht mitgenommen. Das Paket enthält deshalb nur die Datenbanken." & vbCrLf & vbCrLf &
                                  "Übertragen Sie Ihre Bilder und Dokumente selbst auf diesen Rechner und tragen Sie den Ordner anschließend in MultiBaseCS ein, sonst bleiben die Verknüpfungen leer."
      End If
    Else
      btnDokumenteZiel.Enabled = True
      lblDokumenteQuelle.Text = "Auf dem alten Rechner lagen die Bilder und Dokumente unter:" & vbCrLf &
                                "    " & String.Join(vbCrLf & "    ", Pfade.ToArray)
      lblDokumenteInfo.Text = "Dieser Pfad existiert auf dem neuen Rechner möglicherweise nicht. Der Assistent kopiert die Dateien deshalb in den oben gewählten Ordner und trägt ihn anschließend in den eingespielten Datenbanken ein." & vbCrLf & vbCrLf &
                              "Übernehmen Sie den Vorschlag, wenn Sie sich nicht sicher sind."
    End If

  End Sub

  Private Sub PruefungAusfuehren()

    Dim Befunde As List(Of clsImport.clsBefund)
    Dim Bericht As New StringBuilder
    Dim AlleBestanden As Boolean = True

    'Ohne bestandene Prüfung kann nicht zur Ausführung gewechselt werden.
    pagePruefung.AllowNext = False
    memPruefung.Text = "Die Voraussetzungen werden geprüft …"
    ' This lets the waiting text appear before the check blocks the interface.
    Application.DoEvents()
    Cursor = Cursors.WaitCursor

    Try

      ' The object created here is reused by VorgangStarten for the restore.
      _Import = New clsImport(_Server, _Protokoll)
      Befunde = _Import.Pruefen(_Paket, _ZielEintraege, FeldText(btnDokumenteZiel))

      For Each Befund In Befunde
        Bericht.AppendLine(If(Befund.Bestanden, "[in Ordnung] ", "[Problem] ") & Befund.Bezeichnung)
        Bericht.AppendLine("      " & Befund.Meldung)
        Bericht.AppendLine()
        If Not Befund.Bestanden Then AlleBestanden = False
      Next

      memPruefung.Text = Bericht.ToString
      If AlleBestanden Then
        lblPruefungInfo.Text = "Alle Voraussetzungen sind erfüllt. Klicken Sie auf ""Einspielen"", um den Umzug zu starten."
      Else
        lblPruefungInfo.Text = "Der Umzug kann so nicht ausgeführt werden. Bitte beheben Sie die unten genannten Punkte."
      End If
      ' Unlocking happens only after the report is shown. "Erneut prüfen" runs the whole check
      ' again with a new clsImport.
      pagePruefung.AllowNext = AlleBestanden

    Catch ex As Exception
      memPruefung.Text = "Die Prüfung konnte nicht abgeschlossen werden: " & ex.Message
      lblPruefungInfo.Text = "Der Umzug kann so nicht ausgeführt werden."
    Finally
      Cursor = Cursors.Default
    End Try

  End Sub

  Private Sub btnErneutPruefen_Click(sender As Object, e As EventArgs) Handles btnErneutPruefen.Click
    PruefungAusfuehren()
  End Sub

  ''' <summary>
  ''' Startet den eigentlichen Umzug (Sicherung oder Einspielung) und zeigt den
  ''' Fortschritt auf der Ausführungsseite und das Ergebnis auf der Abschlussseite.
  ''' </summary>
  Private Sub VorgangStarten()

    Dim Fehlertext As String = ""

    _VorgangLaeuft = True
    _Erfolgreich = False
    ' These flags are reset because the outcome of an earlier run must not carry over into this
    ' one.
    _AbbruchGewuenscht = False

    'Kein Zurück erlauben, da ein angefangener Umzug nicht unterbrochen werden darf.
    pageAusfuehrung.AllowNext = False
    pageAusfuehrung.AllowBack = False
    memProtokoll.Text = ""
    barFortschritt.EditValue = 0

    Try

      If Modus = eModus.Sichern Then

        Dim Sicherungsordner As String = FeldText(btnZielordner)
        ' The backup log is written into the backup folder, so it travels with the package.
        _Protokoll.Oeffnen(Sicherungsordner, "Sicherung")

        _Export = New clsExport(_Server, _Protokoll)
        AddHandler _Export.Fortschritt, AddressOf FortschrittAnzeigen
        ' The run fills Fehlertext when it fails. If an exception occurs, its message takes the place
        ' of that text. AbschlussAnzeigen shows it.
        _Erfolgreich = _Export.Ausfuehren(AusgewaehlteDatenbanken(), Sicherungsordner, DokumenteSichern, Fehlertext)
        RemoveHandler _Export.Fortschritt, AddressOf FortschrittAnzeigen
        ' Clearing the reference means a later close no longer calls Abbrechen on a finished run.
        _Export = Nothing

      Else

        'Das Protokoll liegt im Paketordner.
        _Protokoll.Oeffnen(_Paket.Ordner, "Einspielen")

        ' The object from the check page is reused when it exists. A new one is created only if it
        ' is missing.
        If _Import Is Nothing Then _Import = New clsImport(_Server, _Protokoll)
        AddHandler _Import.Fortschritt, AddressOf FortschrittAnzeigen
        _Erfolgreich = _Import.Ausfuehren(_Paket, _ZielEintraege, FeldText(btnDokumenteZiel), Fehlertext)
        RemoveHandler _Import.Fortschritt, AddressOf FortschrittAnzeigen
        _Import = Nothing

      End If

    Catch ex As Exception
      'Unerwartete Fehler enden hier; ihre Meldung wird als Fehlertext angezeigt.
      _Erfolgreich = False
      Fehlertext = ex.Message
    Finally
      ' From here on, closing the window no longer asks for confirmation.
      _VorgangLaeuft = False
    End Try

    memProtokoll.Text = _Protokoll.Text
    AbschlussAnzeigen(Fehlertext)
    pageAusfuehrung.AllowNext = True
    wizard.SelectedPage = Me.pageAbschluss

  End Sub

  Private Sub FortschrittAnzeigen(Text As String, Prozent As Integer)
    lblSchritt.Text = Text
    ' The percentage is clamped to 0–100. For example, 120 is shown as 100 and −5 as 0.
    barFortschritt.EditValue = Math.Max(0, Math.Min(100, Prozent))
    memProtokoll.Text = _Protokoll.Text
    memProtokoll.SelectionStart = memProtokoll.Text.Length
    memProtokoll.ScrollToCaret()
    ' The interface is repainted and input, including the close request, is handled while the run
    ' continues on the same thread.
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Beschriftet und füllt die Abschlussseite entsprechend dem Ergebnis und dem Modus.
  ''' </summary>
  ''' <param name="Fehlertext">Wird nur angezeigt, wenn der Vorgang nicht erfolgreich war.</param>
  Private Sub AbschlussAnzeigen(Fehlertext As String)

    Dim Text As New StringBuilder

    ' An abort is tested before a general failure. A run that succeeds despite an abort request is
    ' still reported as a success.
    If Not _Erfolgreich AndAlso _AbbruchGewuenscht Then

      pageAbschluss.Text = "Der Vorgang wurde abgebrochen"
      Text.AppendLine("Sie haben den Vorgang abgebrochen. Auf diesem Rechner wurde nichts gelöscht.")
      Text.AppendLine()
      Text.AppendLine("Starten Sie den Assistenten erneut, wenn Sie den Vorgang wiederholen möchten.")
      ' The log path appears here and in the failure branch. The common line at the end only
      ' applies to a success, so the path is never shown twice.
      If _Protokoll.Dateipfad <> "" Then
        Text.AppendLine()
        Text.AppendLine("Protokoll: " & _Protokoll.Dateipfad)
      End If

    ElseIf Not _Erfolgreich Then
      pageAbschluss.Text = "Der Vorgang wurde nicht abgeschlossen"
      Text.AppendLine("Der Vorgang konnte nicht abgeschlossen werden.")
      Text.AppendLine()
      Text.AppendLine(Fehlertext)
      Text.AppendLine()
      Text.AppendLine("Auf diesem Rechner wurde nichts gelöscht. Bitte wenden Sie sich mit dem Protokoll an den MultiBaseCS-Support.")
      If _Protokoll.Dateipfad <> "" Then
        Text.AppendLine()
        Text.AppendLine("Protokoll: " & _Protokoll.Dateipfad)
      End If
    ElseIf Modus = eModus.Sichern Then
      pageAbschluss.Text = "Die Sicherung ist abgeschlossen"
      Text.AppendLine("Ihre Daten wurden gesichert.")
      Text.AppendLine()
      Text.AppendLine("So geht es weiter:")
      Text.AppendLine()
      Text.AppendLine("1. Kopieren Sie den gesamten Ordner")
      Text.AppendLine("       " & FeldText(btnZielordner))
      Text.AppendLine("   auf den neuen Rechner oder lassen Sie ihn auf dem Datenträger.")
      Text.AppendLine()
      Text.AppendLine("2. Installieren Sie MultiBaseCS auf dem neuen Rechner.")
      Text.AppendLine()
      Text.AppendLine("3. Starten Sie dort diesen Assistenten und wählen Sie ""Gesicherte Daten auf diesem Rechner einspielen"".")
      Text.AppendLine()
      Text.AppendLine("Auf diesem Rechner wurde nichts verändert. Arbeiten Sie hier weiter, bis der Umzug abgeschlossen und geprüft ist.")
      ' The same condition as on the target folder page repeats the warning that documents were
      ' left behind.
      If _DokumenteBytes > 0 AndAlso Not DokumenteSichern Then
        Text.AppendLine()
        Text.AppendLine("Ihre Bilder und Dokumente wurden auf Ihren Wunsch nicht mitgesichert. Übertragen Sie sie selbst auf den neuen Rechner, sonst bleiben die Verknüpfungen in MultiBaseCS leer.")
      End If
    Else
      pageAbschluss.Text = "Der Umzug ist abgeschlossen"
      Text.AppendLine("Ihre Daten stehen jetzt auf diesem Rechner zur Verfügung.")
      Text.AppendLine()
      Text.AppendLine("Bitte prüfen Sie als Nächstes in MultiBaseCS, ob Ihre Beobachtungen und Ihre Bilder vollständig vorhanden sind.")
      Text.AppendLine()
      Text.AppendLine("WICHTIG")
      Text.AppendLine()
      Text.AppendLine("Arbeiten Sie ab jetzt ausschließlich auf diesem Rechner. Wenn Sie auf dem alten Rechner weiterarbeiten, entstehen zwei unterschiedliche Datenbestände, die sich nachträglich nicht mehr zusammenführen lassen.")
      Text.AppendLine()
      Text.AppendLine("Legen Sie den alten Rechner erst still, wenn Sie sich hier von der Vollständigkeit Ihrer Daten überzeugt haben. Bis dahin ist er Ihre Sicherheitskopie.")
    End If

    If _Protokoll.Dateipfad <> "" AndAlso _Erfolgreich Then
      Text.AppendLine()
      Text.AppendLine("Protokoll: " & _Protokoll.Dateipfad)
    End If

    memAbschluss.Text = Text.ToString

  End Sub

  Private Sub btnProtokoll_Click(sender As Object, e As EventArgs) Handles btnProtokoll.Click
    _Protokoll.Anzeigen()
  End Sub

  ''' <summary>
  ''' Abschlussschaltfläche.
  ''' </summary>
  Private Sub wizard_FinishClick(sender As Object, e As CancelEventArgs) Handles wizard.FinishClick
    Me.Close()
  End Sub

  ''' <summary>
  ''' Abbruchschaltfläche.
  ''' </summary>
  Private Sub wizard_CancelClick(sender As Object, e As CancelEventArgs) Handles wizard.CancelClick
    Me.Close()
  End Sub

  ''' <summary>
  ''' Ordnerauswahl mit Vorbelegung durch einen vorhandenen Pfad.
  ''' </summary>
  ''' <param name="Feld">Die zu füllende Textbox.</param>
  ''' <param name="Beschreibung">Die Information im Ordnerauswahlfenster.</param>
  Private Function OrdnerWaehlen(Feld As ButtonEdit, Beschreibung As String) As Boolean
    Using Dialog As New FolderBrowserDialog()
      Dialog.Description = Beschreibung
      Dialog.ShowNewFolderButton = True

      Dim Vorbelegung As String = FeldText(Feld)
      ' The dialog starts in the current folder only if that folder exists. Otherwise it keeps its
      ' default.
      If Vorbelegung <> "" AndAlso Directory.Exists(Vorbelegung) Then Dialog.SelectedPath = Vorbelegung

      ' If the dialog is cancelled, the field stays unchanged and no package is read.
      If Dialog.ShowDialog(Me) <> DialogResult.OK Then Return False

      Feld.EditValue = Dialog.SelectedPath
      Return True
    End Using
  End Function

  Private Shared Function FeldText(Feld As BaseEdit) As String

    If IsNothing(Feld) Then Return ""
    If IsNothing(Feld.EditValue) Then Return ""

    ' All fields are read through this method, so surrounding spaces never count and an empty
    ' field always becomes "".
    Return Feld.EditValue.ToString.Trim
  End Function

  ''' <summary>
  ''' Wie <c>clsTaskMeldung.Zeige</c>, setzt aber den Assistenten als Dialogeigner
  ''' ein.
  ''' </summary>
  ''' <param name="Hauptanweisung">Wie bei <c>clsTaskMeldung.Zeige</c>.</param>
  ''' <param name="Text">Wie bei <c>clsTaskMeldung.Zeige</c>.</param>
  Private Sub Hinweis(Hauptanweisung As String, Text As String)
    ' The wizard is the owner, so the message stays in front of it. The confirmation dialogs
    ' elsewhere pass Nothing instead.
    clsTaskMeldung.Zeige(Me, Hauptanweisung, Text,
                    "MultiBaseCS Umzugsassistent", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
  End Sub

End Class
