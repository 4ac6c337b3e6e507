<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAssistent
    Inherits DevExpress.XtraEditors.XtraForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.wizard = New DevExpress.XtraWizard.WizardControl()
        Me.pageWillkommen = New DevExpress.XtraWizard.WelcomeWizardPage()
        Me.rgModus = New DevExpress.XtraEditors.RadioGroup()
        Me.pageAnmeldung = New DevExpress.XtraWizard.WizardPage()
        Me.lblAnmeldungHinweis = New DevExpress.XtraEditors.LabelControl()
        Me.lblInstanz = New DevExpress.XtraEditors.LabelControl()
        Me.txtInstanz = New DevExpress.XtraEditors.TextEdit()
        Me.chkIntegriert = New DevExpress.XtraEditors.CheckEdit()
        Me.lblBenutzer = New DevExpress.XtraEditors.LabelControl()
        Me.txtBenutzer = New DevExpress.XtraEditors.TextEdit()
        Me.lblKennwort = New DevExpress.XtraEditors.LabelControl()
        Me.txtKennwort = New DevExpress.XtraEditors.TextEdit()
        Me.btnVerbindungPruefen = New DevExpress.XtraEditors.SimpleButton()
        Me.lblAnmeldungStatus = New DevExpress.XtraEditors.LabelControl()
        Me.pageDatenbanken = New DevExpress.XtraWizard.WizardPage()
        Me.btnDatenbankenAlle = New DevExpress.XtraEditors.SimpleButton()
        Me.btnDatenbankenKeine = New DevExpress.XtraEditors.SimpleButton()
        Me.clbDatenbanken = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.lblDatenbankenInfo = New DevExpress.XtraEditors.LabelControl()
        Me.pageZielordner = New DevExpress.XtraWizard.WizardPage()
        Me.lblZielordner = New DevExpress.XtraEditors.LabelControl()
        Me.btnZielordner = New DevExpress.XtraEditors.ButtonEdit()
        Me.chkDokumenteSichern = New DevExpress.XtraEditors.CheckEdit()
        Me.lblZielordnerInfo = New DevExpress.XtraEditors.LabelControl()
        Me.pagePaket = New DevExpress.XtraWizard.WizardPage()
        Me.lblPaketordner = New DevExpress.XtraEditors.LabelControl()
        Me.btnPaketordner = New DevExpress.XtraEditors.ButtonEdit()
        Me.memPaketInfo = New DevExpress.XtraEditors.MemoEdit()
        Me.pageKonflikte = New DevExpress.XtraWizard.WizardPage()
        Me.btnZielAlle = New DevExpress.XtraEditors.SimpleButton()
        Me.btnZielKeine = New DevExpress.XtraEditors.SimpleButton()
        Me.clbZiel = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.lblKonflikteInfo = New DevExpress.XtraEditors.LabelControl()
        Me.pageDokumente = New DevExpress.XtraWizard.WizardPage()
        Me.lblDokumenteQuelle = New DevExpress.XtraEditors.LabelControl()
        Me.lblDokumenteZiel = New DevExpress.XtraEditors.LabelControl()
        Me.btnDokumenteZiel = New DevExpress.XtraEditors.ButtonEdit()
        Me.lblDokumenteInfo = New DevExpress.XtraEditors.LabelControl()
        Me.pagePruefung = New DevExpress.XtraWizard.WizardPage()
        Me.memPruefung = New DevExpress.XtraEditors.MemoEdit()
        Me.lblPruefungInfo = New DevExpress.XtraEditors.LabelControl()
        Me.pageAusfuehrung = New DevExpress.XtraWizard.WizardPage()
        Me.lblSchritt = New DevExpress.XtraEditors.LabelControl()
        Me.barFortschritt = New DevExpress.XtraEditors.ProgressBarControl()
        Me.memProtokoll = New DevExpress.XtraEditors.MemoEdit()
        Me.pageAbschluss = New DevExpress.XtraWizard.CompletionWizardPage()
        Me.memAbschluss = New DevExpress.XtraEditors.MemoEdit()
        Me.btnProtokoll = New DevExpress.XtraEditors.SimpleButton()
        Me.btnErneutPruefen = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.wizard, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wizard.SuspendLayout()
        Me.pageWillkommen.SuspendLayout()
        CType(Me.rgModus.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageAnmeldung.SuspendLayout()
        CType(Me.txtInstanz.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIntegriert.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtBenutzer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtKennwort.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageDatenbanken.SuspendLayout()
        CType(Me.clbDatenbanken, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageZielordner.SuspendLayout()
        CType(Me.btnZielordner.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkDokumenteSichern.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pagePaket.SuspendLayout()
        CType(Me.btnPaketordner.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.memPaketInfo.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageKonflikte.SuspendLayout()
        CType(Me.clbZiel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageDokumente.SuspendLayout()
        CType(Me.btnDokumenteZiel.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pagePruefung.SuspendLayout()
        CType(Me.memPruefung.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageAusfuehrung.SuspendLayout()
        CType(Me.barFortschritt.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.memProtokoll.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageAbschluss.SuspendLayout()
        CType(Me.memAbschluss.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'wizard
        '
        Me.wizard.Controls.Add(Me.pageWillkommen)
        Me.wizard.Controls.Add(Me.pageAnmeldung)
        Me.wizard.Controls.Add(Me.pageDatenbanken)
        Me.wizard.Controls.Add(Me.pageZielordner)
        Me.wizard.Controls.Add(Me.pagePaket)
        Me.wizard.Controls.Add(Me.pageKonflikte)
        Me.wizard.Controls.Add(Me.pageDokumente)
        Me.wizard.Controls.Add(Me.pagePruefung)
        Me.wizard.Controls.Add(Me.pageAusfuehrung)
        Me.wizard.Controls.Add(Me.pageAbschluss)
        Me.wizard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wizard.Location = New System.Drawing.Point(0, 0)
        Me.wizard.Name = "wizard"
        Me.wizard.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.pageWillkommen, Me.pageAnmeldung, Me.pageDatenbanken, Me.pageZielordner, Me.pagePaket, Me.pageKonflikte, Me.pageDokumente, Me.pagePruefung, Me.pageAusfuehrung, Me.pageAbschluss})
        Me.wizard.Size = New System.Drawing.Size(764, 521)
        Me.wizard.Text = "MultiBaseCS Umzugsassistent"
        '
        'pageWillkommen
        '
        Me.pageWillkommen.Controls.Add(Me.rgModus)
        Me.pageWillkommen.IntroductionText = "Mit diesem Assistenten ziehen Sie Ihre MultiBaseCS-Datenbanken einschließlich de" &
    "r Bilder und Dokumente auf einen anderen Rechner um." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Führen" &
    " Sie den Assistenten zweimal aus: zuerst auf dem alten Rechner zum Sichern, dana" &
    "ch auf dem neuen Rechner zum Einspielen."
        Me.pageWillkommen.Name = "pageWillkommen"
        Me.pageWillkommen.ProceedText = "Klicken Sie auf ""Weiter"", um fortzufahren."
        Me.pageWillkommen.Size = New System.Drawing.Size(547, 384)
        Me.pageWillkommen.Text = "Willkommen beim MultiBaseCS Umzugsassistenten"
        '
        'rgModus
        '
        Me.rgModus.Location = New System.Drawing.Point(3, 250)
        Me.rgModus.Name = "rgModus"
        Me.rgModus.Properties.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.rgModus.Properties.Appearance.Options.UseBackColor = True
        Me.rgModus.Properties.Columns = 1
        Me.rgModus.Properties.Items.AddRange(New DevExpress.XtraEditors.Controls.RadioGroupItem() {New DevExpress.XtraEditors.Controls.RadioGroupItem(0, "Daten dieses Rechners sichern (alter Rechner)"), New DevExpress.XtraEditors.Controls.RadioGroupItem(1, "Gesicherte Daten auf diesem Rechner einspielen (neuer Rechner)")})
        Me.rgModus.Size = New System.Drawing.Size(541, 60)
        Me.rgModus.TabIndex = 0
        '
        'pageAnmeldung
        '
        Me.pageAnmeldung.Controls.Add(Me.lblAnmeldungStatus)
        Me.pageAnmeldung.Controls.Add(Me.btnVerbindungPruefen)
        Me.pageAnmeldung.Controls.Add(Me.txtKennwort)
        Me.pageAnmeldung.Controls.Add(Me.lblKennwort)
        Me.pageAnmeldung.Controls.Add(Me.txtBenutzer)
        Me.pageAnmeldung.Controls.Add(Me.lblBenutzer)
        Me.pageAnmeldung.Controls.Add(Me.chkIntegriert)
        Me.pageAnmeldung.Controls.Add(Me.txtInstanz)
        Me.pageAnmeldung.Controls.Add(Me.lblInstanz)
        Me.pageAnmeldung.Controls.Add(Me.lblAnmeldungHinweis)
        Me.pageAnmeldung.DescriptionText = "Der Assistent benötigt Zugang zur MultiBaseCS-Datenbankinstanz dieses Rechners."
        Me.pageAnmeldung.Name = "pageAnmeldung"
        Me.pageAnmeldung.Size = New System.Drawing.Size(730, 341)
        Me.pageAnmeldung.Text = "Anmeldung an der Datenbank"
        '
        'lblAnmeldungHinweis
        '
        Me.lblAnmeldungHinweis.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAnmeldungHinweis.Appearance.Options.UseTextOptions = True
        Me.lblAnmeldungHinweis.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.lblAnmeldungHinweis.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.lblAnmeldungHinweis.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblAnmeldungHinweis.Location = New System.Drawing.Point(3, 3)
        Me.lblAnmeldungHinweis.Name = "lblAnmeldungHinweis"
        Me.lblAnmeldungHinweis.Size = New System.Drawing.Size(700, 32)
        Me.lblAnmeldungHinweis.TabIndex = 0
        Me.lblAnmeldungHinweis.Text = "Die Angaben sind für eine Standardinstallation bereits eingetragen. Ändern Sie si" &
    "e nur, wenn Sie bei der Installation davon abgewichen sind."
        '
        'lblInstanz
        '
        Me.lblInstanz.Location = New System.Drawing.Point(3, 55)
        Me.lblInstanz.Name = "lblInstanz"
        Me.lblInstanz.Size = New System.Drawing.Size(60, 13)
        Me.lblInstanz.TabIndex = 1
        Me.lblInstanz.Text = "Server"
        '
        'txtInstanz
        '
        Me.txtInstanz.Location = New System.Drawing.Point(130, 52)
        Me.txtInstanz.Name = "txtInstanz"
        Me.txtInstanz.Size = New System.Drawing.Size(280, 20)
        Me.txtInstanz.TabIndex = 2
        '
        'chkIntegriert
        '
        Me.chkIntegriert.Location = New System.Drawing.Point(130, 82)
        Me.chkIntegriert.Name = "chkIntegriert"
        Me.chkIntegriert.Properties.Caption = "Mit Windows-Anmeldung verbinden"
        Me.chkIntegriert.Size = New System.Drawing.Size(280, 20)
        Me.chkIntegriert.TabIndex = 3
        '
        'lblBenutzer
        '
        Me.lblBenutzer.Location = New System.Drawing.Point(3, 115)
        Me.lblBenutzer.Name = "lblBenutzer"
        Me.lblBenutzer.Size = New System.Drawing.Size(46, 13)
        Me.lblBenutzer.TabIndex = 4
        Me.lblBenutzer.Text = "Benutzer"
        '
        'txtBenutzer
        '
        Me.txtBenutzer.Location = New System.Drawing.Point(130, 112)
        Me.txtBenutzer.Name = "txtBenutzer"
        Me.txtBenutzer.Size = New System.Drawing.Size(280, 20)
        Me.txtBenutzer.TabIndex = 5
        '
        'lblKennwort
        '
        Me.lblKennwort.Location = New System.Drawing.Point(3, 145)
        Me.lblKennwort.Name = "lblKennwort"
        Me.lblKennwort.Size = New System.Drawing.Size(48, 13)
        Me.lblKennwort.TabIndex = 6
        Me.lblKennwort.Text = "Kennwort"
        '
        'txtKennwort
        '
        Me.txtKennwort.Location = New System.Drawing.Point(130, 142)
        Me.txtKennwort.Name = "txtKennwort"
        Me.txtKennwort.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtKennwort.Size = New System.Drawing.Size(280, 20)
        Me.txtKennwort.TabIndex = 7
        '
        'btnVerbindungPruefen
        '
        Me.btnVerbindungPruefen.Location = New System.Drawing.Point(130, 178)
        Me.btnVerbindungPruefen.Name = "btnVerbindungPruefen"
        Me.btnVerbindungPruefen.Size = New System.Drawing.Size(140, 25)
        Me.btnVerbindungPruefen.TabIndex = 8
        Me.btnVerbindungPruefen.Text = "Verbindung prüfen"
        '
        'lblAnmeldungStatus
        '
        Me.lblAnmeldungStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAnmeldungStatus.Appearance.Options.UseTextOptions = True
        Me.lblAnmeldungStatus.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.lblAnmeldungStatus.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.lblAnmeldungStatus.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblAnmeldungStatus.Location = New System.Drawing.Point(3, 218)
        Me.lblAnmeldungStatus.Name = "lblAnmeldungStatus"
        Me.lblAnmeldungStatus.Size = New System.Drawing.Size(700, 100)
        Me.lblAnmeldungStatus.TabIndex = 9
        Me.lblAnmeldungStatus.Text = ""
        '
        'pageDatenbanken
        '
        Me.pageDatenbanken.Controls.Add(Me.clbDatenbanken)
        Me.pageDatenbanken.Controls.Add(Me.btnDatenbankenKeine)
        Me.pageDatenbanken.Controls.Add(Me.btnDatenbankenAlle)
        Me.pageDatenbanken.Controls.Add(Me.lblDatenbankenInfo)
        Me.pageDatenbanken.DescriptionText = "Wählen Sie die Datenbanken, die auf den neuen Rechner umziehen sollen."
        Me.pageDatenbanken.Name = "pageDatenbanken"
        Me.pageDatenbanken.Size = New System.Drawing.Size(730, 341)
        Me.pageDatenbanken.Text = "Datenbanken auswählen"
        '
        'btnDatenbankenAlle
        '
        Me.btnDatenbankenAlle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDatenbankenAlle.Location = New System.Drawing.Point(671, 3)
        Me.btnDatenbankenAlle.Name = "btnDatenbankenAlle"
        Me.btnDatenbankenAlle.Size = New System.Drawing.Size(26, 24)
        Me.btnDatenbankenAlle.TabIndex = 1
        Me.btnDatenbankenAlle.ToolTip = "Alle auswählen"
        '
        'btnDatenbankenKeine
        '
        Me.btnDatenbankenKeine.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDatenbankenKeine.Location = New System.Drawing.Point(701, 3)
        Me.btnDatenbankenKeine.Name = "btnDatenbankenKeine"
        Me.btnDatenbankenKeine.Size = New System.Drawing.Size(26, 24)
        Me.btnDatenbankenKeine.TabIndex = 2
        Me.btnDatenbankenKeine.ToolTip = "Keine auswählen"
        '
        'clbDatenbanken
        '
        Me.clbDatenbanken.CheckOnClick = True
        Me.clbDatenbanken.Location = New System.Drawing.Point(3, 33)
        Me.clbDatenbanken.Name = "clbDatenbanken"
        Me.clbDatenbanken.Size = New System.Drawing.Size(724, 302)
        Me.clbDatenbanken.TabIndex = 3
        '
        'lblDatenbankenInfo
        '
        Me.lblDatenbankenInfo.Location = New System.Drawing.Point(3, 6)
        Me.lblDatenbankenInfo.Name = "lblDatenbankenInfo"
        Me.lblDatenbankenInfo.Size = New System.Drawing.Size(300, 13)
        Me.lblDatenbankenInfo.TabIndex = 0
        Me.lblDatenbankenInfo.Text = ""
        '
        'pageZielordner
        '
        Me.pageZielordner.Controls.Add(Me.lblZielordnerInfo)
        Me.pageZielordner.Controls.Add(Me.chkDokumenteSichern)
        Me.pageZielordner.Controls.Add(Me.btnZielordner)
        Me.pageZielordner.Controls.Add(Me.lblZielordner)
        Me.pageZielordner.DescriptionText = "Wählen Sie einen Ordner auf einem USB-Stick, einer externen Festplatte oder einem" &
    " Netzlaufwerk."
        Me.pageZielordner.Name = "pageZielordner"
        Me.pageZielordner.Size = New System.Drawing.Size(730, 341)
        Me.pageZielordner.Text = "Speicherort für die Sicherung"
        '
        'lblZielordner
        '
        Me.lblZielordner.Location = New System.Drawing.Point(3, 15)
        Me.lblZielordner.Name = "lblZielordner"
        Me.lblZielordner.Size = New System.Drawing.Size(38, 13)
        Me.lblZielordner.TabIndex = 0
        Me.lblZielordner.Text = "Ordner"
        '
        'btnZielordner
        '
        Me.btnZielordner.Location = New System.Drawing.Point(130, 12)
        Me.btnZielordner.Name = "btnZielordner"
        Me.btnZielordner.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.btnZielordner.Size = New System.Drawing.Size(560, 20)
        Me.btnZielordner.TabIndex = 1
        '
        'chkDokumenteSichern
        '
        Me.chkDokumenteSichern.EditValue = True
        Me.chkDokumenteSichern.Location = New System.Drawing.Point(127, 42)
        Me.chkDokumenteSichern.Name = "chkDokumenteSichern"
        Me.chkDokumenteSichern.Properties.Caption = "Bilder und Dokumente mitsichern"
        Me.chkDokumenteSichern.Size = New System.Drawing.Size(563, 20)
        Me.chkDokumenteSichern.TabIndex = 2
        '
        'lblZielordnerInfo
        '
        Me.lblZielordnerInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblZielordnerInfo.Appearance.Options.UseTextOptions = True
        Me.lblZielordnerInfo.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.lblZielordnerInfo.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.lblZielordnerInfo.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblZielordnerInfo.Location = New System.Drawing.Point(3, 78)
        Me.lblZielordnerInfo.Name = "lblZielordnerInfo"
        Me.lblZielordnerInfo.Size = New System.Drawing.Size(724, 247)
        Me.lblZielordnerInfo.TabIndex = 3
        Me.lblZielordnerInfo.Text = ""
        '
        'pagePaket
        '
        Me.pagePaket.Controls.Add(Me.memPaketInfo)
        Me.pagePaket.Controls.Add(Me.btnPaketordner)
        Me.pagePaket.Controls.Add(Me.lblPaketordner)
        Me.pagePaket.DescriptionText = "Wählen Sie den Ordner, den Sie auf dem alten Rechner erstellt haben."
        Me.pagePaket.Name = "pagePaket"
        Me.pagePaket.Size = New System.Drawing.Size(730, 341)
        Me.pagePaket.Text = "Gesicherte Daten auswählen"
        '
        'lblPaketordner
        '
        Me.lblPaketordner.Location = New System.Drawing.Point(3, 15)
        Me.lblPaketordner.Name = "lblPaketordner"
        Me.lblPaketordner.Size = New System.Drawing.Size(38, 13)
        Me.lblPaketordner.TabIndex = 0
        Me.lblPaketordner.Text = "Ordner"
        '
        'btnPaketordner
        '
        Me.btnPaketordner.Location = New System.Drawing.Point(130, 12)
        Me.btnPaketordner.Name = "btnPaketordner"
        Me.btnPaketordner.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.btnPaketordner.Size = New System.Drawing.Size(560, 20)
        Me.btnPaketordner.TabIndex = 1
        '
        'memPaketInfo
        '
        Me.memPaketInfo.Location = New System.Drawing.Point(3, 50)
        Me.memPaketInfo.Name = "memPaketInfo"
        Me.memPaketInfo.Properties.ReadOnly = True
        Me.memPaketInfo.Size = New System.Drawing.Size(724, 285)
        Me.memPaketInfo.TabIndex = 2
        '
        'pageKonflikte
        '
        Me.pageKonflikte.Controls.Add(Me.clbZiel)
        Me.pageKonflikte.Controls.Add(Me.btnZielKeine)
        Me.pageKonflikte.Controls.Add(Me.btnZielAlle)
        Me.pageKonflikte.Controls.Add(Me.lblKonflikteInfo)
        Me.pageKonflikte.DescriptionText = "Prüfen Sie, welche Datenbanken eingespielt werden und was dabei ersetzt wird."
        Me.pageKonflikte.Name = "pageKonflikte"
        Me.pageKonflikte.Size = New System.Drawing.Size(730, 341)
        Me.pageKonflikte.Text = "Datenbanken einspielen"
        '
        'lblKonflikteInfo
        '
        Me.lblKonflikteInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblKonflikteInfo.Appearance.Options.UseTextOptions = True
        Me.lblKonflikteInfo.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.lblKonflikteInfo.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.lblKonflikteInfo.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblKonflikteInfo.Location = New System.Drawing.Point(3, 3)
        Me.lblKonflikteInfo.Name = "lblKonflikteInfo"
        Me.lblKonflikteInfo.Size = New System.Drawing.Size(724, 56)
        Me.lblKonflikteInfo.TabIndex = 0
        Me.lblKonflikteInfo.Text = ""
        '
        'btnZielAlle
        '
        Me.btnZielAlle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnZielAlle.Location = New System.Drawing.Point(671, 63)
        Me.btnZielAlle.Name = "btnZielAlle"
        Me.btnZielAlle.Size = New System.Drawing.Size(26, 24)
        Me.btnZielAlle.TabIndex = 1
        Me.btnZielAlle.ToolTip = "Alle auswählen"
        '
        'btnZielKeine
        '
        Me.btnZielKeine.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnZielKeine.Location = New System.Drawing.Point(701, 63)
        Me.btnZielKeine.Name = "btnZielKeine"
        Me.btnZielKeine.Size = New System.Drawing.Size(26, 24)
        Me.btnZielKeine.TabIndex = 2
        Me.btnZielKeine.ToolTip = "Keine auswählen"
        '
        'clbZiel
        '
        Me.clbZiel.CheckOnClick = True
        Me.clbZiel.Location = New System.Drawing.Point(3, 93)
        Me.clbZiel.Name = "clbZiel"
        Me.clbZiel.Size = New System.Drawing.Size(724, 242)
        Me.clbZiel.TabIndex = 3
        '
        'pageDokumente
        '
        Me.pageDokumente.Controls.Add(Me.lblDokumenteInfo)
        Me.pageDokumente.Controls.Add(Me.lblDokumenteZiel)
        Me.pageDokumente.Controls.Add(Me.btnDokumenteZiel)
        Me.pageDokumente.Controls.Add(Me.lblDokumenteQuelle)
        Me.pageDokumente.DescriptionText = "Legen Sie fest, wohin die Bilder und Dokumente auf diesem Rechner kopiert werden" &
    "."
        Me.pageDokumente.Name = "pageDokumente"
        Me.pageDokumente.Size = New System.Drawing.Size(730, 341)
        Me.pageDokumente.Text = "Bilder und Dokumente"
        '
        'lblDokumenteQuelle
        '
        Me.lblDokumenteQuelle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDokumenteQuelle.Appearance.Options.UseTextOptions = True
        Me.lblDokumenteQuelle.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.lblDokumenteQuelle.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.lblDokumenteQuelle.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblDokumenteQuelle.Location = New System.Drawing.Point(3, 3)
        Me.lblDokumenteQuelle.Name = "lblDokumenteQuelle"
        Me.lblDokumenteQuelle.Size = New System.Drawing.Size(724, 45)
        Me.lblDokumenteQuelle.TabIndex = 0
        Me.lblDokumenteQuelle.Text = ""
        '
        'lblDokumenteZiel
        '
        Me.lblDokumenteZiel.Location = New System.Drawing.Point(3, 63)
        Me.lblDokumenteZiel.Name = "lblDokumenteZiel"
        Me.lblDokumenteZiel.Size = New System.Drawing.Size(38, 13)
        Me.lblDokumenteZiel.TabIndex = 3
        Me.lblDokumenteZiel.Text = "Ordner"
        '
        'btnDokumenteZiel
        '
        Me.btnDokumenteZiel.Location = New System.Drawing.Point(130, 60)
        Me.btnDokumenteZiel.Name = "btnDokumenteZiel"
        Me.btnDokumenteZiel.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.btnDokumenteZiel.Size = New System.Drawing.Size(560, 20)
        Me.btnDokumenteZiel.TabIndex = 1
        '
        'lblDokumenteInfo
        '
        Me.lblDokumenteInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDokumenteInfo.Appearance.Options.UseTextOptions = True
        Me.lblDokumenteInfo.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.lblDokumenteInfo.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.lblDokumenteInfo.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblDokumenteInfo.Location = New System.Drawing.Point(3, 95)
        Me.lblDokumenteInfo.Name = "lblDokumenteInfo"
        Me.lblDokumenteInfo.Size = New System.Drawing.Size(724, 240)
        Me.lblDokumenteInfo.TabIndex = 2
        Me.lblDokumenteInfo.Text = ""
        '
        'pagePruefung
        '
        Me.pagePruefung.Controls.Add(Me.btnErneutPruefen)
        Me.pagePruefung.Controls.Add(Me.memPruefung)
        Me.pagePruefung.Controls.Add(Me.lblPruefungInfo)
        Me.pagePruefung.DescriptionText = "Der Assistent prüft, ob der Umzug auf diesem Rechner gelingen kann."
        Me.pagePruefung.Name = "pagePruefung"
        Me.pagePruefung.Size = New System.Drawing.Size(730, 341)
        Me.pagePruefung.Text = "Voraussetzungen prüfen"
        '
        'lblPruefungInfo
        '
        Me.lblPruefungInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPruefungInfo.Appearance.Options.UseTextOptions = True
        Me.lblPruefungInfo.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.lblPruefungInfo.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.lblPruefungInfo.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPruefungInfo.Location = New System.Drawing.Point(3, 3)
        Me.lblPruefungInfo.Name = "lblPruefungInfo"
        Me.lblPruefungInfo.Size = New System.Drawing.Size(724, 30)
        Me.lblPruefungInfo.TabIndex = 0
        Me.lblPruefungInfo.Text = ""
        '
        'memPruefung
        '
        Me.memPruefung.Location = New System.Drawing.Point(3, 40)
        Me.memPruefung.Name = "memPruefung"
        Me.memPruefung.Properties.ReadOnly = True
        Me.memPruefung.Size = New System.Drawing.Size(724, 260)
        Me.memPruefung.TabIndex = 1
        '
        'btnErneutPruefen
        '
        Me.btnErneutPruefen.Location = New System.Drawing.Point(3, 310)
        Me.btnErneutPruefen.Name = "btnErneutPruefen"
        Me.btnErneutPruefen.Size = New System.Drawing.Size(140, 25)
        Me.btnErneutPruefen.TabIndex = 2
        Me.btnErneutPruefen.Text = "Erneut prüfen"
        '
        'pageAusfuehrung
        '
        Me.pageAusfuehrung.Controls.Add(Me.memProtokoll)
        Me.pageAusfuehrung.Controls.Add(Me.barFortschritt)
        Me.pageAusfuehrung.Controls.Add(Me.lblSchritt)
        Me.pageAusfuehrung.DescriptionText = "Bitte warten Sie, bis der Vorgang abgeschlossen ist. Schalten Sie den Rechner ni" &
    "cht aus."
        Me.pageAusfuehrung.Name = "pageAusfuehrung"
        Me.pageAusfuehrung.Size = New System.Drawing.Size(730, 341)
        Me.pageAusfuehrung.Text = "Der Vorgang läuft"
        '
        'lblSchritt
        '
        Me.lblSchritt.Location = New System.Drawing.Point(3, 6)
        Me.lblSchritt.Name = "lblSchritt"
        Me.lblSchritt.Size = New System.Drawing.Size(400, 13)
        Me.lblSchritt.TabIndex = 0
        Me.lblSchritt.Text = ""
        '
        'barFortschritt
        '
        Me.barFortschritt.Location = New System.Drawing.Point(3, 25)
        Me.barFortschritt.Name = "barFortschritt"
        Me.barFortschritt.Size = New System.Drawing.Size(724, 18)
        Me.barFortschritt.TabIndex = 1
        '
        'memProtokoll
        '
        Me.memProtokoll.Location = New System.Drawing.Point(3, 55)
        Me.memProtokoll.Name = "memProtokoll"
        Me.memProtokoll.Properties.ReadOnly = True
        Me.memProtokoll.Size = New System.Drawing.Size(724, 280)
        Me.memProtokoll.TabIndex = 2
        '
        'pageAbschluss
        '
        Me.pageAbschluss.AllowFinish = True
        Me.pageAbschluss.AllowBack = False
        Me.pageAbschluss.AllowCancel = False
        Me.pageAbschluss.AllowNext = False
        Me.pageAbschluss.Controls.Add(Me.btnProtokoll)
        Me.pageAbschluss.Controls.Add(Me.memAbschluss)
        Me.pageAbschluss.Name = "pageAbschluss"
        Me.pageAbschluss.ProceedText = ""
        Me.pageAbschluss.Size = New System.Drawing.Size(547, 384)
        Me.pageAbschluss.Text = "Der Umzug ist abgeschlossen"
        '
        'memAbschluss
        '
        Me.memAbschluss.Location = New System.Drawing.Point(3, 3)
        Me.memAbschluss.Name = "memAbschluss"
        Me.memAbschluss.Properties.ReadOnly = True
        Me.memAbschluss.Size = New System.Drawing.Size(541, 340)
        Me.memAbschluss.TabIndex = 0
        '
        'btnProtokoll
        '
        Me.btnProtokoll.Location = New System.Drawing.Point(3, 352)
        Me.btnProtokoll.Name = "btnProtokoll"
        Me.btnProtokoll.Size = New System.Drawing.Size(140, 25)
        Me.btnProtokoll.TabIndex = 1
        Me.btnProtokoll.Text = "Protokoll anzeigen"
        '
        'frmAssistent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(764, 521)
        Me.Controls.Add(Me.wizard)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAssistent"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MultiBaseCS Umzugsassistent"
        CType(Me.wizard, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wizard.ResumeLayout(False)
        Me.pageWillkommen.ResumeLayout(False)
        CType(Me.rgModus.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageAnmeldung.ResumeLayout(False)
        Me.pageAnmeldung.PerformLayout()
        CType(Me.txtInstanz.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIntegriert.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtBenutzer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtKennwort.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageDatenbanken.ResumeLayout(False)
        CType(Me.clbDatenbanken, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageZielordner.ResumeLayout(False)
        Me.pageZielordner.PerformLayout()
        CType(Me.btnZielordner.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkDokumenteSichern.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pagePaket.ResumeLayout(False)
        Me.pagePaket.PerformLayout()
        CType(Me.btnPaketordner.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.memPaketInfo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageKonflikte.ResumeLayout(False)
        CType(Me.clbZiel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageDokumente.ResumeLayout(False)
        Me.pageDokumente.PerformLayout()
        CType(Me.btnDokumenteZiel.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pagePruefung.ResumeLayout(False)
        CType(Me.memPruefung.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageAusfuehrung.ResumeLayout(False)
        Me.pageAusfuehrung.PerformLayout()
        CType(Me.barFortschritt.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.memProtokoll.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageAbschluss.ResumeLayout(False)
        CType(Me.memAbschluss.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents wizard As DevExpress.XtraWizard.WizardControl
    Friend WithEvents pageWillkommen As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents rgModus As DevExpress.XtraEditors.RadioGroup
    Friend WithEvents pageAnmeldung As DevExpress.XtraWizard.WizardPage
    Friend WithEvents lblAnmeldungHinweis As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblInstanz As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtInstanz As DevExpress.XtraEditors.TextEdit
    Friend WithEvents chkIntegriert As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents lblBenutzer As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtBenutzer As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblKennwort As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtKennwort As DevExpress.XtraEditors.TextEdit
    Friend WithEvents btnVerbindungPruefen As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lblAnmeldungStatus As DevExpress.XtraEditors.LabelControl
    Friend WithEvents pageDatenbanken As DevExpress.XtraWizard.WizardPage
    Friend WithEvents clbDatenbanken As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents btnDatenbankenAlle As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnDatenbankenKeine As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lblDatenbankenInfo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents pageZielordner As DevExpress.XtraWizard.WizardPage
    Friend WithEvents lblZielordner As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnZielordner As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents chkDokumenteSichern As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents lblZielordnerInfo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents pagePaket As DevExpress.XtraWizard.WizardPage
    Friend WithEvents lblPaketordner As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnPaketordner As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents memPaketInfo As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents pageKonflikte As DevExpress.XtraWizard.WizardPage
    Friend WithEvents clbZiel As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents btnZielAlle As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnZielKeine As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lblKonflikteInfo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents pageDokumente As DevExpress.XtraWizard.WizardPage
    Friend WithEvents lblDokumenteQuelle As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblDokumenteZiel As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnDokumenteZiel As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents lblDokumenteInfo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents pagePruefung As DevExpress.XtraWizard.WizardPage
    Friend WithEvents memPruefung As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents lblPruefungInfo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents pageAusfuehrung As DevExpress.XtraWizard.WizardPage
    Friend WithEvents lblSchritt As DevExpress.XtraEditors.LabelControl
    Friend WithEvents barFortschritt As DevExpress.XtraEditors.ProgressBarControl
    Friend WithEvents memProtokoll As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents pageAbschluss As DevExpress.XtraWizard.CompletionWizardPage
    Friend WithEvents memAbschluss As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents btnErneutPruefen As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnProtokoll As DevExpress.XtraEditors.SimpleButton

    End Class
