' Reads and writes per-user settings under the current user's registry hive, and works out which
' picture folder to use. PicturePathErmitteln tries the database value, then the per-user registry
' value, then the fixed default under %PUBLIC%, and returns the first that exists on disk. Reads
' go through WertLesen, which turns every failure into an empty string. Writes go through
' WertSchreiben, which creates the key when it is missing. PicturePathBenutzerEntfernen deletes
' the per-user value, so later lookups fall back to the default.
Imports Microsoft.Win32
Imports System.IO
Imports System.Environment

Public Class clsEinstellungen

    ' Einstellungsschlüssel im Benutzer-Hive von MultiBaseCS
    Private Const SchluesselSettings As String = "Software\melrevik GmbH\MultiBaseCS\Settings"
    Private Const SchluesselActions As String = "Software\melrevik GmbH\MultiBaseCS\Settings\Actions"

    ' Fester Standardpfad für Bilder unter %PUBLIC%
    Public Shared Function PicturePathStandard() As String
        ' If PUBLIC is not defined, ExpandEnvironmentVariables leaves "%PUBLIC%" in the text, and
        ' the resulting path will not exist.
        Return ExpandEnvironmentVariables("%PUBLIC%\melrevik GmbH\MultiBaseCS\Dokumente")
    End Function

    ' Benutzerspezifischer Bildpfad aus der Registry (leer wenn nicht gesetzt)
    Public Shared Function PicturePathBenutzer() As String
        Return WertLesen(SchluesselActions, "PicturePath")
    End Function

    ' Effektiven Bildpfad ermitteln: Datenbankeinstellung -> Benutzerwert -> Standard
    Public Shared Function PicturePathErmitteln(PfadAusDatenbank As String) As String
        ' The value is trimmed before the existence check and is returned trimmed, so stray spaces
        ' from the database don't produce a false miss.
        If PfadAusDatenbank.Trim <> "" AndAlso Directory.Exists(PfadAusDatenbank.Trim) Then Return PfadAusDatenbank.Trim
        Dim PfadBenutzer As String = PicturePathBenutzer()
        If PfadBenutzer.Trim <> "" AndAlso Directory.Exists(PfadBenutzer.Trim) Then Return PfadBenutzer.Trim
        If Directory.Exists(PicturePathStandard) Then Return PicturePathStandard
        ' An empty result means none of the three candidate folders exists.
        Return ""
    End Function

    ' Verbindungsdaten in den Benutzer-Hive schreiben
    Public Shared Sub VerbindungSchreiben(Instanz As String, Datenbank As String, Benutzer As String, Kennwort As String)
        WertSchreiben(SchluesselSettings, "DataBase_ServerName", Instanz)
        WertSchreiben(SchluesselSettings, "DataBase_InitialCatalog", Datenbank)
        WertSchreiben(SchluesselSettings, "DataBase_IntegratedSecurity", "False") ' Anmeldung per SQL-Login
        WertSchreiben(SchluesselSettings, "DataBase_UserID", Benutzer)
        WertSchreiben(SchluesselSettings, "DataBase_Password", Kennwort)
    End Sub

    ' Benutzerwert für den Bildpfad entfernen, damit der Standardpfad greift
    Public Shared Sub PicturePathBenutzerEntfernen()
        ' The key is opened writable, because DeleteValue needs write access; a missing key simply
        ' means there is nothing to remove.
        Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(SchluesselActions, True)
            If Key Is Nothing Then Exit Sub
            ' The name is checked first because DeleteValue(name) throws when the value is absent.
            If Array.IndexOf(Key.GetValueNames, "PicturePath") >= 0 Then Key.DeleteValue("PicturePath")
        End Using
    End Sub

    Private Shared Function WertLesen(Schluessel As String, Name As String) As String
        Try
            Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(Schluessel)
                If Key Is Nothing Then Return ""
                ' The "" default covers a missing value. ToString also turns non-string value
                ' kinds into text.
                Dim Ergebnis As Object = Key.GetValue(Name, "")
                If Ergebnis Is Nothing Then Return ""
                Return Ergebnis.ToString
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Sub WertSchreiben(Schluessel As String, Name As String, Wert As String)
        ' CreateSubKey opens the key if it exists, or otherwise creates the whole path including
        ' intermediate keys, and returns it writable.
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(Schluessel)
            If Key Is Nothing Then Exit Sub
            ' Every value is stored as a string kind, so the flag "False" is saved as text, not as
            ' a number.
            Key.SetValue(Name, Wert, RegistryValueKind.String)
        End Using
    End Sub

End Class
