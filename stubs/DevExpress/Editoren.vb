' Stand-in: ersetzt die Eingabe- und Anzeigesteuerelemente der WinForms-Steuerelementsammlung
' (DevExpress.XtraEditors, DevExpress.XtraEditors.Controls), soweit frmAssistent sie benutzt,
' auf einfachem Windows Forms. Jedes Eingabefeld ist ein Rahmen um ein Windows-Forms-Element.

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors

  ''' <summary>
  ''' Basis der Eingabefelder mit ihrem Wert.
  ''' </summary>
  Public MustInherit Class BaseEdit
    Inherits UserControl

    Public Event EditValueChanged As EventHandler

    Public MustOverride Property EditValue As Object

    Protected Sub WertGeaendert()
      RaiseEvent EditValueChanged(Me, EventArgs.Empty)
    End Sub
  End Class

  ''' <summary>
  ''' Einstellungen eines Eingabefelds (Properties). Sie wirken sofort auf das Feld.
  ''' </summary>
  Public Class RepositoryItem
    Implements ISupportInitialize

    Private Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Protected Overridable Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub
  End Class

  Public Class RepositoryItemTextEdit
    Inherits RepositoryItem

    Protected ReadOnly Feld As TextBox

    Friend Sub New(Feld As TextBox)
      Me.Feld = Feld
    End Sub

    Public Property PasswordChar As Char
      Get
        Return Feld.PasswordChar
      End Get
      Set(value As Char)
        Feld.PasswordChar = value
      End Set
    End Property
  End Class

  Public Class RepositoryItemMemoEdit
    Inherits RepositoryItemTextEdit

    Friend Sub New(Feld As TextBox)
      MyBase.New(Feld)
    End Sub

    Public Property [ReadOnly] As Boolean
      Get
        Return Feld.ReadOnly
      End Get
      Set(value As Boolean)
        Feld.ReadOnly = value
      End Set
    End Property
  End Class

  Public Class RepositoryItemButtonEdit
    Inherits RepositoryItemTextEdit

    Private ReadOnly Besitzer As ButtonEdit

    Friend Sub New(Besitzer As ButtonEdit)
      MyBase.New(Besitzer.Feld)
      Me.Besitzer = Besitzer
    End Sub

    ''' <summary>
    ''' In this stub, buttons added to this list appear only when EndInit calls KnoepfeAnlegen. Any
    ''' button added later never shows, and each further EndInit adds the whole list again. In
    ''' DevExpress ButtonEdit, changes to Buttons show at once.
    ''' </summary>
    Public ReadOnly Property Buttons As New List(Of EditorButton)

    'Die Schaltflächen entstehen, wenn der Designer die Einstellungen abschließt.
    Protected Overrides Sub EndInit()
      Besitzer.KnoepfeAnlegen()
    End Sub
  End Class

  Public Class RepositoryItemCheckEdit
    Inherits RepositoryItem

    Private ReadOnly Feld As CheckBox

    Friend Sub New(Feld As CheckBox)
      Me.Feld = Feld
    End Sub

    Public Property Caption As String
      Get
        Return Feld.Text
      End Get
      Set(value As String)
        Feld.Text = value
      End Set
    End Property
  End Class

  Public Class RepositoryItemRadioGroup
    Inherits RepositoryItem

    Private ReadOnly Besitzer As RadioGroup

    Friend Sub New(Besitzer As RadioGroup)
      Me.Besitzer = Besitzer
    End Sub

    Public ReadOnly Property Appearance As New AppearanceObject
    Public Property Columns As Integer
    ''' <summary>
    ''' In this stub, items show only when EndInit runs Aufbauen, and items added later stay hidden
    ''' until it runs again. In DevExpress RadioGroup, changes to Items show at once.
    ''' </summary>
    Public ReadOnly Property Items As New List(Of RadioGroupItem)

    'Die Optionsfelder entstehen, wenn der Designer die Einstellungen abschließt.
    Protected Overrides Sub EndInit()
      Besitzer.Aufbauen()
    End Sub
  End Class

  Public Class TextEdit
    Inherits BaseEdit

    Friend ReadOnly Feld As New TextBox With {.Dock = DockStyle.Fill}

    Public ReadOnly Property Properties As New RepositoryItemTextEdit(Feld)

    Public Sub New()
      Controls.Add(Feld)
      AddHandler Feld.TextChanged, Sub() WertGeaendert()
    End Sub

    ''' <summary>
    ''' In this stub the value always reads back as the text as a String: Nothing reads back as "",
    ''' and 5 reads back as "5". DevExpress TextEdit keeps the object that was assigned to
    ''' EditValue.
    ''' </summary>
    Public Overrides Property EditValue As Object
      Get
        Return Feld.Text
      End Get
      Set(value As Object)
        Feld.Text = If(value Is Nothing, "", value.ToString)
      End Set
    End Property

    Public Overrides Property Text As String
      Get
        Return Feld.Text
      End Get
      Set(value As String)
        Feld.Text = value
      End Set
    End Property

    Public Sub SelectAll()
      Feld.SelectAll()
    End Sub
  End Class

  ''' <summary>
  ''' Textfeld mit Schaltflächen am rechten Rand; sie lösen ButtonClick aus.
  ''' </summary>
  Public Class ButtonEdit
    Inherits TextEdit

    Public Shadows ReadOnly Property Properties As New RepositoryItemButtonEdit(Me)

    Public Event ButtonClick(sender As Object, e As ButtonPressedEventArgs)

    Friend Sub KnoepfeAnlegen()
      'Es gibt nur die Art Ellipsis, daher tragen alle Schaltflächen "...".
      For Each Knopf As EditorButton In Properties.Buttons
        Dim btnKnopf As New Button With {.Text = "...", .Dock = DockStyle.Right, .Width = 24, .TabStop = False}
        ' In this stub the event arguments are empty, so handlers cannot tell the buttons apart.
        ' DevExpress ButtonPressedEventArgs carries the pressed button in its Button property.
        AddHandler btnKnopf.Click, Sub() RaiseEvent ButtonClick(Me, New ButtonPressedEventArgs)
        Controls.Add(btnKnopf)
      Next
    End Sub
  End Class

  ''' <summary>
  ''' Mehrzeiliges Textfeld mit senkrechter Bildlaufleiste.
  ''' </summary>
  Public Class MemoEdit
    Inherits TextEdit

    Public Shadows ReadOnly Property Properties As New RepositoryItemMemoEdit(Feld)

    Public Sub New()
      Feld.Multiline = True
      Feld.ScrollBars = ScrollBars.Vertical
    End Sub

    Public Property SelectionStart As Integer
      Get
        Return Feld.SelectionStart
      End Get
      Set(value As Integer)
        Feld.SelectionStart = value
      End Set
    End Property

    Public Sub ScrollToCaret()
      Feld.ScrollToCaret()
    End Sub
  End Class

  Public Class CheckEdit
    Inherits BaseEdit

    Private ReadOnly Feld As New CheckBox With {.Dock = DockStyle.Fill}

    Public ReadOnly Property Properties As New RepositoryItemCheckEdit(Feld)

    Public Event CheckedChanged As EventHandler

    Public Sub New()
      Controls.Add(Feld)
      AddHandler Feld.CheckedChanged, Sub(sender, e)
                                        RaiseEvent CheckedChanged(Me, e)
                                        WertGeaendert()
                                      End Sub
    End Sub

    Public Property Checked As Boolean
      Get
        Return Feld.Checked
      End Get
      Set(value As Boolean)
        Feld.Checked = value
      End Set
    End Property

    Public Overrides Property EditValue As Object
      Get
        Return Feld.Checked
      End Get
      Set(value As Object)
        Feld.Checked = value IsNot Nothing AndAlso CBool(value)
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Optionsgruppe: ein Optionsfeld je Eintrag, in Properties.Columns Spalten. Der Wert ist der
  ''' Value des gewählten Eintrags.
  ''' </summary>
  Public Class RadioGroup
    Inherits BaseEdit

    Public ReadOnly Property Properties As New RepositoryItemRadioGroup(Me)

    Friend Sub Aufbauen()
      Controls.Clear()
      For Each Eintrag As RadioGroupItem In Properties.Items
        Dim Knopf As New RadioButton With {.Text = Eintrag.Description, .Tag = Eintrag.Value}
        AddHandler Knopf.CheckedChanged, Sub()
                                           If Knopf.Checked Then WertGeaendert()
                                         End Sub
        Controls.Add(Knopf)
      Next
      If Properties.Appearance.Options.UseBackColor Then
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Properties.Appearance.BackColor
      End If
      PerformLayout()
    End Sub

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
      MyBase.OnLayout(e)
      If Properties Is Nothing Then Return
      Dim Spalten As Integer = Math.Max(1, Properties.Columns)
      Dim Zeilen As Integer = Math.Max(1, (Controls.Count + Spalten - 1) \ Spalten)
      For i As Integer = 0 To Controls.Count - 1
        Controls(i).SetBounds((i Mod Spalten) * Width \ Spalten, (i \ Spalten) * Height \ Zeilen, Width \ Spalten, Height \ Zeilen)
      Next
    End Sub

    'Der Fokus geht auf das gewählte Optionsfeld, damit das Betreten die Wahl nicht ändert.
    Protected Overrides Sub [Select](directed As Boolean, forward As Boolean)
      For Each Knopf As RadioButton In Controls
        If Knopf.Checked Then Knopf.Focus() : Return
      Next
      MyBase.Select(directed, forward)
    End Sub

    Public Overrides Property EditValue As Object
      Get
        For Each Knopf As RadioButton In Controls
          If Knopf.Checked Then Return Knopf.Tag
        Next
        Return Nothing
      End Get
      Set(value As Object)
        ' In this stub the value lives only in the checked state of the buttons. A value set
        ' before Aufbauen, or one that matches no item, is lost and reads back as Nothing, whereas
        ' DevExpress keeps EditValue as assigned.
        For Each Knopf As RadioButton In Controls
          Knopf.Checked = Object.Equals(Knopf.Tag, value)
        Next
      End Set
    End Property
  End Class

  Public Class ProgressBarControl
    Inherits BaseEdit

    ''' <summary>
    ''' In this stub the range is fixed at 0 to 100, and EditValue is clamped into it. DevExpress
    ''' ProgressBarControl lets Properties set Minimum and Maximum.
    ''' </summary>
    Private ReadOnly Feld As New ProgressBar With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100}

    Public ReadOnly Property Properties As New RepositoryItem

    Public Sub New()
      Controls.Add(Feld)
    End Sub

    Public Overrides Property EditValue As Object
      Get
        Return Feld.Value
      End Get
      Set(value As Object)
        Feld.Value = Math.Max(0, Math.Min(100, CInt(value)))
      End Set
    End Property
  End Class

  Public Enum LabelAutoSizeMode
    [Default]
    None
  End Enum

  ''' <summary>
  ''' Beschriftung. Sie passt ihre Größe dem Text an, außer bei AutoSizeMode None: dann bricht sie
  ''' den Text innerhalb ihrer Größe um.
  ''' </summary>
  Public Class LabelControl
    Inherits Label

    Public ReadOnly Property Appearance As New AppearanceObject

    Public Sub New()
      AutoSize = True
    End Sub

    Public Property AutoSizeMode As LabelAutoSizeMode
      Get
        Return If(AutoSize, LabelAutoSizeMode.Default, LabelAutoSizeMode.None)
      End Get
      Set(value As LabelAutoSizeMode)
        AutoSize = value <> LabelAutoSizeMode.None
      End Set
    End Property
  End Class

  Public Class SimpleButton
    Inherits Button

    Private Shared ReadOnly Hinweise As New System.Windows.Forms.ToolTip

    Public Property ToolTip As String
      Get
        Return Hinweise.GetToolTip(Me)
      End Get
      Set(value As String)
        Hinweise.SetToolTip(Me, value)
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Liste mit Kästchen; jeder Eintrag trägt einen Wert und eine Beschreibung.
  ''' </summary>
  Public Class CheckedListBoxControl
    Inherits CheckedListBox
    Implements ISupportInitialize

    Public Shadows ReadOnly Property Items As CheckedListBoxItemCollection

    Public Sub New()
      Items = New CheckedListBoxItemCollection(MyBase.Items)
    End Sub

    Public ReadOnly Property ItemCount As Integer
      Get
        Return MyBase.Items.Count
      End Get
    End Property

    Public Function GetItemValue(Index As Integer) As Object
      Return Eintrag(Index).Wert
    End Function

    Public Sub CheckAll()
      For i As Integer = 0 To ItemCount - 1
        SetItemChecked(i, True)
      Next
    End Sub

    Public Sub UnCheckAll()
      For i As Integer = 0 To ItemCount - 1
        SetItemChecked(i, False)
      Next
    End Sub

    'Gesperrte Einträge behalten ihren Zustand.
    Protected Overrides Sub OnItemCheck(ice As ItemCheckEventArgs)
      If Not Eintrag(ice.Index).Aktiv Then ice.NewValue = ice.CurrentValue
      MyBase.OnItemCheck(ice)
    End Sub

    Private Function Eintrag(Index As Integer) As CheckedListBoxItemCollection.clsEintrag
      Return DirectCast(MyBase.Items(Index), CheckedListBoxItemCollection.clsEintrag)
    End Function

    Private Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Private Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub
  End Class

End Namespace

Namespace DevExpress.XtraEditors.Controls

  Public Enum ButtonPredefines
    Ellipsis
  End Enum

  Public Class EditorButton
    Public Sub New(Art As ButtonPredefines)
    End Sub
  End Class

  Public Class ButtonPressedEventArgs
    Inherits EventArgs
  End Class

  Public Class RadioGroupItem
    Friend ReadOnly Value As Object
    Friend ReadOnly Description As String

    Public Sub New(Value As Object, Description As String)
      Me.Value = Value
      Me.Description = Description
    End Sub
  End Class

  Public Class CheckedListBoxItemCollection

    Friend Class clsEintrag
      Friend Wert As Object
      Friend Beschreibung As String
      Friend Aktiv As Boolean

      Public Overrides Function ToString() As String
        Return Beschreibung
      End Function
    End Class

    Private ReadOnly Liste As CheckedListBox.ObjectCollection

    Friend Sub New(Liste As CheckedListBox.ObjectCollection)
      Me.Liste = Liste
    End Sub

    Public Sub Add(Wert As Object, Beschreibung As String, Zustand As CheckState, Aktiv As Boolean)
      Liste.Add(New clsEintrag With {.Wert = Wert, .Beschreibung = Beschreibung, .Aktiv = Aktiv}, Zustand)
    End Sub

    Public Sub Clear()
      Liste.Clear()
    End Sub
  End Class

End Namespace
