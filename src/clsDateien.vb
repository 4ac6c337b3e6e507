Imports System.IO

Public Class clsDateien

    Public Delegate Sub FortschrittHandler(Datei As String, KopiertBytes As Long, GesamtBytes As Long, ByRef Abbrechen As Boolean)

    ' Gesamtgröße eines Ordners (rekursiv) ermitteln
    Public Shared Function OrdnerGroesse(Ordner As String) As Long
        Dim Summe As Long = 0
        ' Unreadable files are skipped, so the result can be too low. If listing the folder fails,
        ' the result is 0.
        If Ordner.Trim = "" OrElse Directory.Exists(Ordner) = False Then Return 0
        Try
            For Each Datei As String In Directory.GetFiles(Ordner, "*", SearchOption.AllDirectories)
                Try
                    Summe += New FileInfo(Datei).Length
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                End Try
            Next
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
        Return Summe
    End Function

    ' Freien Speicherplatz auf dem Laufwerk eines Pfads ermitteln (-1 bei Fehler)
    Public Shared Function FreierSpeicher(Pfad As String) As Long
        Try
            Dim Laufwerk As String = Path.GetPathRoot(Path.GetFullPath(Pfad))
            If Laufwerk.Trim = "" Then Return -1
            Return New DriveInfo(Laufwerk).AvailableFreeSpace
        Catch ex As Exception
            ' -1 means unknown, and GroesseFormatieren shows it as "unbekannt".
            Return -1
        End Try
    End Function

    ' Ordner rekursiv kopieren; Fortschritt wird pro Datei gemeldet (Abbrechen kann ihn stoppen)
    Public Shared Function OrdnerKopieren(Quelle As String, Ziel As String, Fortschritt As FortschrittHandler) As Boolean
        ' A missing source means there is nothing to copy, so this counts as success.
        If Directory.Exists(Quelle) = False Then Return True
        If Directory.Exists(Ziel) = False Then Directory.CreateDirectory(Ziel)
        ' Gesamtgröße vorab ermitteln
        Dim GesamtBytes As Long = 0
        ' The file list is read once and reused for the copy loop, so the total and the copied sum
        ' cover the same files. Files added during the copy are not copied.
        Dim Dateien() As String = Directory.GetFiles(Quelle, "*", SearchOption.AllDirectories)
        For Each Datei As String In Dateien
            Try
                GesamtBytes += New FileInfo(Datei).Length
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        Next
        Dim KopiertBytes As Long = 0
        Dim Abbrechen As Boolean = False
        For Each Datei As String In Dateien
            ' Strips the source prefix to get the path relative to Quelle, so Quelle works with or
            ' without a trailing separator ("\" or "/"). Example: Quelle "C:\A\" and Datei
            ' "C:\A\x\y.txt" give "x\y.txt"; Quelle "/a" and Datei "/a/x/y.txt" give "x/y.txt".
            Dim Relativ As String = Datei.Substring(Quelle.TrimEnd("\"c, "/"c).Length).TrimStart("\"c, "/"c)
            Dim Zieldatei As String = Path.Combine(Ziel, Relativ)
            Dim ZielOrdner As String = Path.GetDirectoryName(Zieldatei)
            If Directory.Exists(ZielOrdner) = False Then Directory.CreateDirectory(ZielOrdner)
            ' Existing target files are overwritten. Copy errors are not caught here and reach the
            ' caller.
            File.Copy(Datei, Zieldatei, True)
            Try
                ' Counts the size of the copy. A file whose size cannot be read is left out of
                ' this sum, so KopiertBytes can end below GesamtBytes.
                KopiertBytes += New FileInfo(Zieldatei).Length
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
            If Fortschritt IsNot Nothing Then
                Fortschritt.Invoke(Relativ, KopiertBytes, GesamtBytes, Abbrechen)
                ' Cancel is checked only after a whole file is copied. Files already copied stay
                ' in Ziel.
                If Abbrechen Then Return False
            End If
        Next
        Return True
    End Function

    ' Byte-Anzahl als lesbaren Text formatieren
    Public Shared Function GroesseFormatieren(Bytes As Long) As String
        If Bytes < 0 Then Return "unbekannt"
        If Bytes < 1024 Then Return Bytes.ToString & " Byte"
        ' Uses the current culture's decimal separator. Example: 1536 bytes give "1.5 KB", or "1,5
        ' KB" under German settings.
        If Bytes < 1024 * 1024 Then Return (Bytes / 1024).ToString("N1") & " KB"
        If Bytes < 1024 * 1024 * 1024 Then Return (Bytes / 1024 / 1024).ToString("N1") & " MB"
        Return (Bytes / 1024 / 1024 / 1024).ToString("N1") & " GB"
    End Function

    ' Prüfen ob zwei Ordner ineinander liegen oder denselben Pfad haben
    Public Shared Function OrdnerUeberschneidenSich(Ordner1 As String, Ordner2 As String) As Boolean
        Try
            If Ordner1.Trim = "" OrElse Ordner2.Trim = "" Then Return False
            ' The appended separator keeps "C:\Daten" from matching "C:\Daten2", because
            ' "C:\Daten\" is not a prefix of "C:\Daten2\" (on Linux "/" stands for "\").
            Dim Pfad1 As String = Path.GetFullPath(Ordner1).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
            Dim Pfad2 As String = Path.GetFullPath(Ordner2).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
            If Pfad1.StartsWith(Pfad2, StringComparison.OrdinalIgnoreCase) Then Return True
            If Pfad2.StartsWith(Pfad1, StringComparison.OrdinalIgnoreCase) Then Return True
            Return False
        Catch ex As Exception
            ' Any path error counts as no overlap.
            Return False
        End Try
    End Function

    ' Prüfen ob ein Ordner schreibbar ist (legt ihn ggf. an, entfernt Prüfdatei sofort)
    Public Shared Function OrdnerBeschreibbar(Ordner As String) As Boolean
        Try
            ' Creating the folder is a side effect, and the folder remains even if the write test
            ' fails.
            If Directory.Exists(Ordner) = False Then Directory.CreateDirectory(Ordner)
            ' A random name avoids clashing with an existing file.
            Dim Pruefdatei As String = Path.Combine(Ordner, "Umzug_" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".tmp")
            File.WriteAllText(Pruefdatei, "")
            File.Delete(Pruefdatei)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
