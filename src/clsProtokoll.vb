''' <summary>
''' Keeps log lines in memory, each prefixed with the time of day, and once Oeffnen has set a file
''' path inside the package folder it also appends each line to that file as it is written. Oeffnen
''' resets the lines and writes a header, Schreiben and Fehler add lines, Text joins them, and
''' Anzeigen opens the file with the program the shell associates with it.
''' </summary>
Public Class clsProtokoll
    Private ReadOnly _Eintraege As New List(Of String)
    Private _Dateipfad As String = ""

    Public ReadOnly Property Dateipfad As String
        Get
            Return _Dateipfad
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return String.Join(Environment.NewLine, _Eintraege.ToArray)
        End Get
    End Property

    Public Sub Oeffnen(Paketordner As String, Vorgang As String)
        _Eintraege.Clear()
        ' The operation name and a timestamp to the second go into the file name, so runs started
        ' in different seconds write separate files.
        _Dateipfad = IO.Path.Combine(Paketordner, "Umzug_" & Vorgang & "_" & Now.ToString("yyyy-MM-dd_HHmmss") & ".log")
        Schreiben("MultiBaseCS Umzugsassistent - " & Vorgang)
        Schreiben("Rechner: " & Environment.MachineName & "  Benutzer: " & Environment.UserName)
        Schreiben("Programmversion: " & clsVersion.AssistentVersion)
        Schreiben(New String("-"c, 78))
    End Sub

    Public Sub Schreiben(Text As String)
        Dim zeile As String = Now.ToString("HH:mm:ss") & " " & Text
        _Eintraege.Add(zeile)
        ' Lines written before Oeffnen stay in memory only. IO and access errors on append are
        ' swallowed so that logging never interrupts the operation; the line still appears in
        ' Text.
        Try
            If _Dateipfad <> "" Then
                IO.File.AppendAllText(_Dateipfad, zeile & Environment.NewLine, System.Text.Encoding.UTF8)
            End If
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Public Sub Fehler(Text As String)
        Schreiben("FEHLER: " & Text)
    End Sub

    Public Sub Anzeigen()
        ' Does nothing when no log file has been created yet.
        If _Dateipfad <> "" AndAlso IO.File.Exists(_Dateipfad) Then
            Try
                Process.Start(New ProcessStartInfo(_Dateipfad) With {.UseShellExecute = True})
            Catch ex As Exception
                clsTaskMeldung.Zeige(Nothing, "Protokoll nicht geöffnet", "Das Protokoll konnte nicht geöffnet werden." & vbNewLine & vbNewLine & _Dateipfad & vbNewLine & vbNewLine & ex.Message, "Protokoll anzeigen", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End Try
        End If
    End Sub

End Class
