' Stand-in: ersetzt System.Windows.Forms.TaskDialog, TaskDialogPage, TaskDialogButton,
' TaskDialogIcon und TaskDialogStartupLocation (.NET 5 und neuer), die .NET Framework und Mono
' fehlen. Nur die Teile, die clsTaskMeldung aufruft, auf einfachem Windows Forms.

Imports System.Collections.Generic
Imports System.Drawing

Namespace System.Windows.Forms

  Public Enum TaskDialogIcon
    None
    Information
    Warning
    [Error]
  End Enum

  Public Enum TaskDialogStartupLocation
    CenterOwner
  End Enum

  ''' <summary>
  ''' Eine Schaltfläche des Dialogs. Die vorgegebenen Schaltflächen sind je eine gemeinsame
  ''' Instanz, daher vergleichen = und List.Contains sie über ihre Identität.
  ''' </summary>
  Public NotInheritable Class TaskDialogButton

    Friend ReadOnly Beschriftung As String

    Private Sub New(Beschriftung As String)
      Me.Beschriftung = Beschriftung
    End Sub

    Public Shared ReadOnly Property Yes As New TaskDialogButton("Ja")
    Public Shared ReadOnly Property No As New TaskDialogButton("Nein")
    Public Shared ReadOnly Property OK As New TaskDialogButton("OK")
    Public Shared ReadOnly Property Cancel As New TaskDialogButton("Abbrechen")
    Public Shared ReadOnly Property Retry As New TaskDialogButton("Wiederholen")
    Public Shared ReadOnly Property Abort As New TaskDialogButton("Abbrechen")
    Public Shared ReadOnly Property Ignore As New TaskDialogButton("Ignorieren")

    Public Shared Operator =(Links As TaskDialogButton, Rechts As TaskDialogButton) As Boolean
      Return Links Is Rechts
    End Operator

    Public Shared Operator <>(Links As TaskDialogButton, Rechts As TaskDialogButton) As Boolean
      Return Links IsNot Rechts
    End Operator

  End Class

  ''' <summary>
  ''' Inhalt des Dialogs: Titel, fette Hauptanweisung, Text und Schaltflächen.
  ''' </summary>
  Public Class TaskDialogPage
    Public Property Caption As String = ""
    Public Property Heading As String = ""
    Public Property Text As String = ""
    ' Das Symbol steht links neben der Hauptanweisung. Die Größe folgt immer dem Inhalt.
    Public Property Icon As TaskDialogIcon
    Public Property SizeToContent As Boolean
    Public ReadOnly Property Buttons As New List(Of TaskDialogButton)
    Public Property DefaultButton As TaskDialogButton
    Public Property AllowCancel As Boolean
  End Class

  Public NotInheritable Class TaskDialog

    Private Const Rand = 16
    Private Const MinBreite = 300
    Private Const MaxBreite = 520

    Private Sub New()
    End Sub

    Public Shared Function ShowDialog(Seite As TaskDialogPage, Ort As TaskDialogStartupLocation) As TaskDialogButton
      Return ShowDialog(Nothing, Seite, Ort)
    End Function

    ''' <summary>
    ''' Zeigt den Dialog modal, mittig über dem Eigentümer, falls es einen gibt.
    ''' </summary>
    ''' <returns>Die angeklickte Schaltfläche oder Cancel, wenn der Dialog geschlossen wurde.</returns>
    Public Shared Function ShowDialog(Wirt As IWin32Window, Seite As TaskDialogPage, Ort As TaskDialogStartupLocation) As TaskDialogButton

      Dim Ergebnis As TaskDialogButton = Nothing

      Using Fenster As New Form, Fett As New Font(Control.DefaultFont.FontFamily, Control.DefaultFont.Size * 1.25F, FontStyle.Bold)

        Fenster.Text = Seite.Caption
        Fenster.FormBorderStyle = FormBorderStyle.FixedDialog
        Fenster.MinimizeBox = False
        Fenster.MaximizeBox = False
        Fenster.ShowInTaskbar = False
        Fenster.ControlBox = Seite.AllowCancel
        Fenster.KeyPreview = True
        Fenster.StartPosition = If(Wirt Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)

        'Breite nach der längsten Zeile, in Grenzen; Höhe nach dem umbrochenen Text.
        Dim Breite As Integer = Math.Max(TextRenderer.MeasureText(Seite.Heading, Fett).Width,
                                         TextRenderer.MeasureText(Seite.Text, Fenster.Font).Width) + 8
        Breite = Math.Min(MaxBreite, Math.Max(MinBreite, Breite))

        'Das Systemsymbol links oben; Text und Schaltflächen rücken daneben ein.
        Dim Symbol As Icon = Nothing
        Select Case Seite.Icon
          Case TaskDialogIcon.Error : Symbol = SystemIcons.Error
          Case TaskDialogIcon.Warning : Symbol = SystemIcons.Warning
          Case TaskDialogIcon.Information : Symbol = SystemIcons.Information
        End Select
        Dim Einzug As Integer = Rand
        If Symbol IsNot Nothing Then
          Einzug += Symbol.Width + Rand
          AddHandler Fenster.Paint, Sub(sender, e) e.Graphics.DrawIcon(Symbol, Rand, Rand)
        End If

        Dim Oben As Integer = Rand
        For Each Teil In {New With {.Text = Seite.Heading, .Schrift = Fett},
                          New With {.Text = Seite.Text, .Schrift = Fenster.Font}}
          If Teil.Text = "" Then Continue For
          Dim Hoehe As Integer = TextRenderer.MeasureText(Teil.Text, Teil.Schrift, New Size(Breite, 0), TextFormatFlags.WordBreak).Height + 4
          Fenster.Controls.Add(New Label With {.Text = Teil.Text, .Font = Teil.Schrift, .Bounds = New Rectangle(Einzug, Oben, Breite, Hoehe)})
          Oben += Hoehe + 10
        Next

        'Schaltflächen in ihrer Reihenfolge rechtsbündig unter Text und Symbol.
        If Symbol IsNot Nothing Then Oben = Math.Max(Oben, Rand + Symbol.Height + 10)
        Dim Links As Integer = Einzug + Breite - Seite.Buttons.Count * 94 + 6
        For Each Knopf As TaskDialogButton In Seite.Buttons
          Dim btnKnopf As New Button With {.Text = Knopf.Beschriftung, .Bounds = New Rectangle(Links, Oben + 6, 88, 26)}
          AddHandler btnKnopf.Click, Sub()
                                       Ergebnis = Knopf
                                       Fenster.Close()
                                     End Sub
          Fenster.Controls.Add(btnKnopf)
          If Knopf Is Seite.DefaultButton OrElse Fenster.AcceptButton Is Nothing Then
            Fenster.AcceptButton = btnKnopf
            Fenster.ActiveControl = btnKnopf
          End If
          Links += 94
        Next
        Fenster.ClientSize = New Size(Einzug + Breite + Rand, Oben + 6 + 26 + Rand)

        'Schließen ohne Schaltfläche (Esc, Titelleiste) nur, wenn Abbrechen erlaubt ist.
        AddHandler Fenster.KeyDown, Sub(sender, e)
                                      If e.KeyCode = Keys.Escape AndAlso Seite.AllowCancel Then Fenster.Close()
                                    End Sub
        AddHandler Fenster.FormClosing, Sub(sender, e)
                                          If Ergebnis Is Nothing AndAlso Not Seite.AllowCancel Then e.Cancel = True
                                        End Sub

        If Wirt Is Nothing Then Fenster.ShowDialog() Else Fenster.ShowDialog(Wirt)
      End Using

      Return If(Ergebnis, TaskDialogButton.Cancel)
    End Function

  End Class

End Namespace
