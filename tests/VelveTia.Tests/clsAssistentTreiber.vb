Imports DevExpress.XtraWizard

''' <summary>
''' Drives frmAssistent as a user does: it clicks the wizard's own buttons and answers each dialog
''' that comes up with the next queued answer, or with its default button.
''' </summary>
Friend Class clsAssistentTreiber
    Implements IDisposable

    Public ReadOnly Form As New frmAssistent
    ''' <summary>Every dialog shown: its title, heading and text, joined by "|".</summary>
    Public ReadOnly Meldungen As New List(Of String)
    Private ReadOnly _Antworten As New Queue(Of String)
    Private WithEvents _Uhr As New Timer With {.Interval = 20}

    Public Sub New(Optional Instanz As clsTestInstanz = Nothing)
        Form.Show()
        _Uhr.Start()
        Application.DoEvents()
        If Instanz IsNot Nothing Then Form.txtInstanz.EditValue = "127.0.0.1," & Instanz.Port
    End Sub

    Public ReadOnly Property Seite As BaseWizardPage
        Get
            Return Form.wizard.SelectedPage
        End Get
    End Property

    Public ReadOnly Property LetzteMeldung As String
        Get
            Return If(Meldungen.Count = 0, "", Meldungen(Meldungen.Count - 1))
        End Get
    End Property

    ''' <summary>Clicks a button; the answers are given, in order, to the dialogs it brings up.</summary>
    Public Sub Klicken(Knopf As Button, ParamArray Antworten As String())
        For Each Antwort As String In Antworten
            _Antworten.Enqueue(Antwort)
        Next
        Knopf.PerformClick()
        Application.DoEvents()
        Assert.Empty(_Antworten)
    End Sub

    Public Function WizardKnopf(Beschriftung As String) As Button
        Return CType(Form.wizard, Control).Controls.OfType(Of WizardButton).Single(Function(K) K.Text = Beschriftung)
    End Function

    Public Sub Weiter(ParamArray Antworten As String())
        Klicken(WizardKnopf(Form.wizard.NextText), Antworten)
    End Sub

    Public Sub Zurueck()
        Klicken(WizardKnopf("Zurück"))
    End Sub

    Private Sub _Uhr_Tick(sender As Object, e As EventArgs) Handles _Uhr.Tick
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not Dialog.Modal OrElse Not Dialog.Visible Then Continue For
            Meldungen.Add(Dialog.Text & "|" & String.Join("|", Dialog.Controls.OfType(Of Label).Select(Function(L) L.Text)))
            Dim Knopf As Button = If(_Antworten.Count = 0, CType(Dialog.AcceptButton, Button),
                                     Dialog.Controls.OfType(Of Button).Single(Function(K) K.Text = _Antworten.Peek()))
            If _Antworten.Count > 0 Then _Antworten.Dequeue()
            Knopf.PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Uhr.Dispose()
        Form.Dispose()
    End Sub

End Class
