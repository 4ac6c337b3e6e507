' Shows a message as a task dialog while taking and returning the same types as MessageBox.Show,
' so callers can use it in its place. The MessageBoxButtons value decides which task-dialog
' buttons are added. The MessageBoxDefaultButton value picks the preselected one, and the pressed
' button is mapped back to a DialogResult. If building or showing the dialog throws, a plain
' MessageBox is shown instead, with the heading and the content joined by a blank line.
Imports System.Windows.Forms

''' <summary>
''' Zentrale Meldungsrichtlinie: Hauptanweisung (fett) und Inhalt als Aufgabendialog.
''' Wird mit MessageBoxButtons und DefaultButton aufgerufen, liefert DialogResult.
''' Funktioniert auch ohne Eigentümerfenster; bei Fehlern wird eine MessageBox angezeigt.
''' </summary>
Friend NotInheritable Class clsTaskMeldung

    ''' <summary>
    ''' The private constructor prevents instances; only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function Zeige(Wirt As IWin32Window _
                                , Hauptanweisung As String _
                                , Inhalt As String _
                                , Optional Titel As String = "" _
                                , Optional Schaltflaechen As MessageBoxButtons = MessageBoxButtons.OK _
                                , Optional Symbol As MessageBoxIcon = MessageBoxIcon.Information _
                                , Optional Vorgabe As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
        Try
            Dim Dialog As New TaskDialogPage()
            ' If(x, "") turns Nothing arguments into empty strings, so the page properties never
            ' receive Nothing.
            Dialog.Caption = If(Titel, "")
            Dialog.Heading = If(Hauptanweisung, "")
            Dialog.Text = If(Inhalt, "")
            Dialog.Icon = Symbolwert(Symbol)
            Dialog.SizeToContent = True

            ' Schaltflächen entsprechend der MessageBoxButtons-Kombination aufbauen
            Dim DialogSchaltflaechen As New List(Of TaskDialogButton)
            Select Case Schaltflaechen
                Case MessageBoxButtons.YesNoCancel
                    DialogSchaltflaechen.AddRange(New TaskDialogButton() {TaskDialogButton.Yes, TaskDialogButton.No, TaskDialogButton.Cancel})
                Case MessageBoxButtons.YesNo
                    DialogSchaltflaechen.AddRange(New TaskDialogButton() {TaskDialogButton.Yes, TaskDialogButton.No})
                Case MessageBoxButtons.OKCancel
                    DialogSchaltflaechen.AddRange(New TaskDialogButton() {TaskDialogButton.OK, TaskDialogButton.Cancel})
                Case MessageBoxButtons.RetryCancel
                    DialogSchaltflaechen.AddRange(New TaskDialogButton() {TaskDialogButton.Retry, TaskDialogButton.Cancel})
                Case MessageBoxButtons.AbortRetryIgnore
                    DialogSchaltflaechen.AddRange(New TaskDialogButton() {TaskDialogButton.Abort, TaskDialogButton.Retry, TaskDialogButton.Ignore})
                ' The Else branch covers OK and any combination not listed above, all of which get
                ' a single OK button.
                Case Else
                    DialogSchaltflaechen.Add(TaskDialogButton.OK)
            End Select
            For Each Schaltflaeche As TaskDialogButton In DialogSchaltflaechen
                Dialog.Buttons.Add(Schaltflaeche)
            Next

            ' Vorgabe-Schaltfläche aus dem .NET-DefaultButton-Enum ableiten
            Dim Vorgabeindex As Integer = CInt(Vorgabe) \ &H100
            ' If the index is out of range, for example Button3 with YesNo, no default is set and
            ' the task dialog's own choice applies.
            If Vorgabeindex < DialogSchaltflaechen.Count Then Dialog.DefaultButton = DialogSchaltflaechen(Vorgabeindex)

            ' Abbrechen ist nur dann sinnvoll, wenn die Schaltflächenmenge es vorsieht
            Dialog.AllowCancel = Schaltflaechen = MessageBoxButtons.OK OrElse DialogSchaltflaechen.Contains(TaskDialogButton.Cancel)

            Dim Ergebnis As TaskDialogButton
            ' Without an owner, the overload that takes no window is used.
            If Wirt Is Nothing Then
                Ergebnis = TaskDialog.ShowDialog(Dialog, TaskDialogStartupLocation.CenterOwner)
            Else
                Ergebnis = TaskDialog.ShowDialog(Wirt, Dialog, TaskDialogStartupLocation.CenterOwner)
            End If

            ' Ergebnis wieder auf DialogResult abbilden
            If Ergebnis = TaskDialogButton.Yes Then Return DialogResult.Yes
            If Ergebnis = TaskDialogButton.No Then Return DialogResult.No
            ' With OK alone, cancelling is allowed, so Escape or closing the dialog returns
            ' Cancel. That case is reported as OK, matching what MessageBox returns for an OK-only
            ' box.
            If Ergebnis = TaskDialogButton.Cancel Then Return If(Schaltflaechen = MessageBoxButtons.OK, DialogResult.OK, DialogResult.Cancel)
            If Ergebnis = TaskDialogButton.Retry Then Return DialogResult.Retry
            If Ergebnis = TaskDialogButton.Abort Then Return DialogResult.Abort
            If Ergebnis = TaskDialogButton.Ignore Then Return DialogResult.Ignore
            ' OK and any other button fall through to OK.
            Return DialogResult.OK
        Catch ex As Exception
            ' Fallback: klassisches MessageBox-Verhalten
            Dim Text As String = If(Hauptanweisung, "")
            ' (Inhalt & "") turns Nothing into "" before Trim. The blank-line separator is added
            ' only when a heading is already present.
            If (Inhalt & "").Trim <> "" Then Text &= If(Text = "", "", vbCrLf & vbCrLf) & Inhalt
            If Wirt Is Nothing Then Return MessageBox.Show(Text, If(Titel, ""), Schaltflaechen, Symbol, Vorgabe)
            Return MessageBox.Show(Wirt, Text, If(Titel, ""), Schaltflaechen, Symbol, Vorgabe)
        End Try
    End Function

    ''' <summary>
    ''' MessageBoxIcon members share values (Hand/Stop equal Error, Exclamation equals Warning), so
    ''' those also match here. Question and Asterisk fall into Else and show the information icon.
    ''' </summary>
    Private Shared Function Symbolwert(Symbol As MessageBoxIcon) As TaskDialogIcon
        Select Case Symbol
            Case MessageBoxIcon.Error : Return TaskDialogIcon.Error
            Case MessageBoxIcon.Warning : Return TaskDialogIcon.Warning
            Case MessageBoxIcon.None : Return TaskDialogIcon.None
            Case Else : Return TaskDialogIcon.Information
        End Select
    End Function

End Class
