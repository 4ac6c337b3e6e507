' Stand-in: ersetzt den Assistenten der WinForms-Steuerelementsammlung (DevExpress.XtraWizard:
' WizardControl, seine Seiten und Schaltflächen; DevExpress.Data.Direction), soweit frmAssistent
' ihn benutzt, auf einfachem Windows Forms.

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Data

Namespace DevExpress.Data

  Public Enum Direction
    Forward
    Backward
  End Enum

End Namespace

Namespace DevExpress.XtraWizard

  ''' <summary>
  ''' Zurück, Weiter und Abbrechen; Kindelemente des Assistenten.
  ''' </summary>
  Public Class WizardButton
    Inherits Button
  End Class

  ''' <summary>
  ''' Eine Seite des Assistenten. Ändert sich eine Angabe der angezeigten Seite, zeigt der
  ''' Assistent sie sofort.
  ''' </summary>
  Public MustInherit Class BaseWizardPage
    Inherits Panel

    Private _AllowBack As Boolean = True
    Private _AllowNext As Boolean = True
    Private _AllowCancel As Boolean = True
    Private _AllowFinish As Boolean = False

    Public Property AllowBack As Boolean
      Get
        Return _AllowBack
      End Get
      Set(value As Boolean)
        _AllowBack = value : Geaendert()
      End Set
    End Property

    Public Property AllowNext As Boolean
      Get
        Return _AllowNext
      End Get
      Set(value As Boolean)
        _AllowNext = value : Geaendert()
      End Set
    End Property

    Public Property AllowCancel As Boolean
      Get
        Return _AllowCancel
      End Get
      Set(value As Boolean)
        _AllowCancel = value : Geaendert()
      End Set
    End Property

    Public Property AllowFinish As Boolean
      Get
        Return _AllowFinish
      End Get
      Set(value As Boolean)
        _AllowFinish = value : Geaendert()
      End Set
    End Property

    Protected Overrides Sub OnTextChanged(e As EventArgs)
      MyBase.OnTextChanged(e)
      Geaendert()
    End Sub

    Protected Sub Geaendert()
      Dim Wizard = TryCast(Parent, WizardControl)
      If Wizard IsNot Nothing AndAlso Wizard.SelectedPage Is Me Then Wizard.Anordnen()
    End Sub
  End Class

  ''' <summary>
  ''' Innere Seite mit Kopfzeile (Text, DescriptionText, HeaderImage des Assistenten).
  ''' </summary>
  Public Class WizardPage
    Inherits BaseWizardPage

    Private _DescriptionText As String = ""

    Public Property DescriptionText As String
      Get
        Return _DescriptionText
      End Get
      Set(value As String)
        _DescriptionText = value : Geaendert()
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Außenseite mit dem Bild des Assistenten am Rand, Text, IntroductionText und ProceedText.
  ''' </summary>
  Public Class WelcomeWizardPage
    Inherits BaseWizardPage

    Private _IntroductionText As String = ""
    Private _ProceedText As String = ""

    Public Property IntroductionText As String
      Get
        Return _IntroductionText
      End Get
      Set(value As String)
        _IntroductionText = value : Geaendert()
      End Set
    End Property

    Public Property ProceedText As String
      Get
        Return _ProceedText
      End Get
      Set(value As String)
        _ProceedText = value : Geaendert()
      End Set
    End Property
  End Class

  Public Class CompletionWizardPage
    Inherits WelcomeWizardPage
  End Class

  Public Class WizardPageChangingEventArgs
    Inherits CancelEventArgs

    Friend Sub New(PrevPage As BaseWizardPage, Page As BaseWizardPage, Direction As Direction)
      Me.PrevPage = PrevPage
      Me.Page = Page
      Me.Direction = Direction
    End Sub

    Public ReadOnly Property PrevPage As BaseWizardPage
    Public Property Page As BaseWizardPage
    Public ReadOnly Property Direction As Direction
  End Class

  Public Class WizardPageChangedEventArgs
    Inherits EventArgs

    Friend Sub New(Page As BaseWizardPage)
      Me.Page = Page
    End Sub

    Public ReadOnly Property Page As BaseWizardPage
  End Class

  ''' <summary>
  ''' Zeigt die gewählte Seite aus Pages (zu Beginn die erste) mit Kopf oder Randbild und darunter
  ''' die Schaltflächen Zurück, Weiter (bzw. FinishText) und Abbrechen.
  ''' </summary>
  Public Class WizardControl
    Inherits Control
    Implements ISupportInitialize

    Private Const Rand = 12
    Private Const KopfHoehe = 72
    Private Const LeisteHoehe = 46

    Private ReadOnly pnlBild As New Panel
    Private ReadOnly picKopf As New PictureBox With {.SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.White}
    Private ReadOnly lblTitel As New Label
    Private ReadOnly lblText As New Label
    Private ReadOnly lblWeiterText As New Label
    ''' <summary>
    ''' The texts of Zurück and Abbrechen are fixed in this stub, while DevExpress WizardControl
    ''' lets them be set through PreviousText and CancelText.
    ''' </summary>
    Private ReadOnly btnZurueck As New WizardButton With {.Text = "Zurück"}
    Private ReadOnly btnWeiter As New WizardButton
    Private ReadOnly btnAbbrechen As New WizardButton With {.Text = "Abbrechen"}
    Private ReadOnly GrossFett As New Font(DefaultFont.FontFamily, 14, FontStyle.Bold)
    Private ReadOnly Fett As New Font(DefaultFont, FontStyle.Bold)

    Private _Seite As BaseWizardPage
    Private _NextText As String = "Weiter"
    Private _ImageWidth As Integer = 164
    Private _Initialisierung As Boolean

    Public Event SelectedPageChanging(sender As Object, e As WizardPageChangingEventArgs)
    Public Event SelectedPageChanged(sender As Object, e As WizardPageChangedEventArgs)
    Public Event FinishClick As CancelEventHandler
    Public Event CancelClick As CancelEventHandler

    Public Sub New()
      SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
      Controls.AddRange(New Control() {pnlBild, picKopf, lblTitel, lblText, lblWeiterText, btnZurueck, btnWeiter, btnAbbrechen})

      AddHandler btnZurueck.Click, Sub() Wechseln(Nachbar(-1), Direction.Backward)
      AddHandler btnWeiter.Click, Sub()
                                    If SelectedPage.AllowFinish Then
                                      RaiseEvent FinishClick(Me, New CancelEventArgs)
                                    Else
                                      Wechseln(Nachbar(1), Direction.Forward)
                                    End If
                                  End Sub
      AddHandler btnAbbrechen.Click, Sub() RaiseEvent CancelClick(Me, New CancelEventArgs)
    End Sub

    Public ReadOnly Property Pages As New List(Of BaseWizardPage)

    ''' <summary>
    ''' In this stub this is read-only and always "Fertig stellen". In DevExpress WizardControl,
    ''' FinishText can be set like NextText.
    ''' </summary>
    Public ReadOnly Property FinishText As String = "Fertig stellen"

    Public Property NextText As String
      Get
        Return _NextText
      End Get
      Set(value As String)
        _NextText = value : Anordnen()
      End Set
    End Property

    Public Property Image As Image
      Get
        Return pnlBild.BackgroundImage
      End Get
      Set(value As Image)
        pnlBild.BackgroundImage = value
      End Set
    End Property

    Public Property ImageLayout As ImageLayout
      Get
        Return pnlBild.BackgroundImageLayout
      End Get
      Set(value As ImageLayout)
        pnlBild.BackgroundImageLayout = value
      End Set
    End Property

    Public Property ImageWidth As Integer
      Get
        Return _ImageWidth
      End Get
      Set(value As Integer)
        _ImageWidth = value : Anordnen()
      End Set
    End Property

    Public Property HeaderImage As Image
      Get
        Return picKopf.Image
      End Get
      Set(value As Image)
        picKopf.Image = value
      End Set
    End Property

    ''' <summary>
    ''' Die angezeigte Seite. Setzen wechselt wie Zurück und Weiter mit SelectedPageChanging und
    ''' SelectedPageChanged.
    ''' </summary>
    Public Property SelectedPage As BaseWizardPage
      Get
        If _Seite Is Nothing AndAlso Pages.Count > 0 Then Return Pages(0)
        Return _Seite
      End Get
      Set(value As BaseWizardPage)
        If value Is SelectedPage Then Return
        Wechseln(value, If(Pages.IndexOf(value) < Pages.IndexOf(SelectedPage), Direction.Backward, Direction.Forward))
      End Set
    End Property

    ''' <summary>
    ''' Der Nachbar der angezeigten Seite in der Reihenfolge von Pages oder Nothing.
    ''' </summary>
    Private Function Nachbar(Schritt As Integer) As BaseWizardPage
      Dim Index As Integer = Pages.IndexOf(SelectedPage) + Schritt
      Return If(Index >= 0 AndAlso Index < Pages.Count, Pages(Index), Nothing)
    End Function

    Private Sub Wechseln(Ziel As BaseWizardPage, Richtung As Direction)
      Dim Bisher As BaseWizardPage = SelectedPage
      Dim Wechsel As New WizardPageChangingEventArgs(Bisher, Ziel, Richtung)
      RaiseEvent SelectedPageChanging(Me, Wechsel)
      If Wechsel.Cancel OrElse Wechsel.Page Is Nothing OrElse Wechsel.Page Is Bisher Then Return

      _Seite = Wechsel.Page
      Anordnen()
      RaiseEvent SelectedPageChanged(Me, New WizardPageChangedEventArgs(Wechsel.Page))
    End Sub

    ''' <summary>
    ''' Zeigt nur die gewählte Seite, beschriftet Kopf oder Randbereich, ordnet alles an und
    ''' gibt die Schaltflächen nach den Allow-Angaben der Seite frei.
    ''' </summary>
    Friend Sub Anordnen()
      Dim Seite As BaseWizardPage = SelectedPage
      If _Initialisierung OrElse Seite Is Nothing Then Return

      For Each Eintrag As BaseWizardPage In Pages
        Eintrag.Visible = Eintrag Is Seite
      Next

      Dim Leiste As Integer = ClientSize.Height - LeisteHoehe
      btnAbbrechen.SetBounds(ClientSize.Width - Rand - 88, Leiste + 10, 88, 26)
      btnWeiter.SetBounds(btnAbbrechen.Left - Rand - 88, Leiste + 10, 88, 26)
      btnZurueck.SetBounds(btnWeiter.Left - 4 - 88, Leiste + 10, 88, 26)
      btnZurueck.Enabled = Seite.AllowBack AndAlso Pages.IndexOf(Seite) > 0
      btnWeiter.Text = If(Seite.AllowFinish, FinishText, NextText)
      btnWeiter.Enabled = Seite.AllowFinish OrElse Seite.AllowNext
      btnAbbrechen.Enabled = Seite.AllowCancel

      Dim Aussen = TryCast(Seite, WelcomeWizardPage)
      Dim Innen = TryCast(Seite, WizardPage)
      pnlBild.Visible = Aussen IsNot Nothing
      picKopf.Visible = Aussen Is Nothing
      lblTitel.Text = Seite.Text
      lblTitel.Font = If(Aussen Is Nothing, Fett, GrossFett)
      lblText.Text = If(Aussen IsNot Nothing, Aussen.IntroductionText, If(Innen IsNot Nothing, Innen.DescriptionText, ""))
      lblWeiterText.Text = If(Aussen IsNot Nothing, Aussen.ProceedText, "")
      For Each Beschriftung In {lblTitel, lblText}
        Beschriftung.BackColor = If(Aussen Is Nothing, Color.White, BackColor)
      Next

      Dim Links, Breite, Oben As Integer
      Dim Unten As Integer = Leiste - Rand
      If Aussen IsNot Nothing Then
        pnlBild.SetBounds(0, 0, ImageWidth, Leiste)
        Links = ImageWidth + Rand
        Breite = ClientSize.Width - Links - Rand
        Oben = Beschriften(lblTitel, Links, Rand, Breite)
        Oben = Beschriften(lblText, Links, Oben, Breite)
        Dim Hoehe As Integer = Texthoehe(lblWeiterText, Breite)
        lblWeiterText.SetBounds(Links, Unten - Hoehe, Breite, Hoehe)
        If Hoehe > 0 Then Unten -= Hoehe + Rand
      Else
        picKopf.SetBounds(ClientSize.Width - Rand - 64, (KopfHoehe - 64) \ 2, 64, 64)
        Breite = picKopf.Left - 3 * Rand
        Beschriften(lblText, 2 * Rand, Beschriften(lblTitel, Rand, Rand, Breite), Breite)
        lblWeiterText.SetBounds(0, 0, 0, 0)
        Links = Rand
        Breite = ClientSize.Width - 2 * Rand
        Oben = KopfHoehe + Rand
      End If
      Seite.SetBounds(Links, Oben, Breite, Math.Max(0, Unten - Oben))
      Invalidate()
    End Sub

    Private Shared Function Texthoehe(Beschriftung As Label, Breite As Integer) As Integer
      If Beschriftung.Text = "" Then Return 0
      Return TextRenderer.MeasureText(Beschriftung.Text, Beschriftung.Font, New Size(Breite, 0), TextFormatFlags.WordBreak).Height + 4
    End Function

    'Setzt eine Beschriftung ab Oben und liefert die Höhe darunter.
    Private Shared Function Beschriften(Beschriftung As Label, Links As Integer, Oben As Integer, Breite As Integer) As Integer
      Dim Hoehe As Integer = Texthoehe(Beschriftung, Breite)
      Beschriftung.SetBounds(Links, Oben, Breite, Hoehe)
      Return Oben + Hoehe + If(Hoehe > 0, 6, 0)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)
      Dim Leiste As Integer = ClientSize.Height - LeisteHoehe
      If Not TypeOf SelectedPage Is WelcomeWizardPage Then
        e.Graphics.FillRectangle(Brushes.White, 0, 0, ClientSize.Width, KopfHoehe)
        e.Graphics.DrawLine(SystemPens.ControlDark, 0, KopfHoehe, ClientSize.Width, KopfHoehe)
      End If
      e.Graphics.DrawLine(SystemPens.ControlDark, 0, Leiste, ClientSize.Width, Leiste)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
      MyBase.OnResize(e)
      Anordnen()
    End Sub

    Private Sub BeginInit() Implements ISupportInitialize.BeginInit
      _Initialisierung = True
    End Sub

    Private Sub EndInit() Implements ISupportInitialize.EndInit
      _Initialisierung = False
      Anordnen()
    End Sub

  End Class

End Namespace
