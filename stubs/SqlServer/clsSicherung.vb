' Part of the stand-in SQL Server for tests and tries (stubs/SqlServer), not of the program: the
' backup file that BACKUP DATABASE writes and RESTORE reads. Plain UTF-8 text, one item a line:
'   STANDIN-SQL-SICHERUNG 1
'   Datenbank=<name>
'   Beschreibung=<DESCRIPTION>
'   Datei=<D or L>;<logical name>;<path at backup time>
'   Inhalt=<the file's bytes in Base64>           (a Datei and Inhalt line for each file)
'   Pruefsumme=<SHA-256 in hex of all the text before this line>
' The database's users are in its data file ([Benutzer]), so they travel with it.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Friend Class clsSicherung
    Private Const Kennung As String = "STANDIN-SQL-SICHERUNG 1"
    Public ReadOnly Dateien As New List(Of clsDatei)

    Public Shared Sub Schreiben(Db As clsDatenbank, Angabe As String, Beschreibung As String)
        Dim Text As New StringBuilder(Kennung & vbLf & "Datenbank=" & Db.Name & vbLf &
                                      "Beschreibung=" & If(Beschreibung, "").Replace(vbCr, " ").Replace(vbLf, " ") & vbLf)
        For Each D In Db.Dateien
            Text.Append("Datei=" & D.Typ & ";" & D.Logisch & ";" & D.Pfad & vbLf)
            Text.Append("Inhalt=" & Convert.ToBase64String(If(File.Exists(D.Pfad), File.ReadAllBytes(D.Pfad), {})) & vbLf)
        Next
        Dim Datei = Angabe.Replace("\"c, "/"c)
        If Not Directory.Exists(Path.GetDirectoryName(Datei)) Then
            Throw New clsSqlFehler(3201, 16, "Cannot open backup device '" & Angabe & "'. Operating system error 3(The system cannot find the path specified.).")
        End If
        File.WriteAllText(Datei, Text.ToString & "Pruefsumme=" & Pruefsumme(Text.ToString) & vbLf)
    End Sub

    ''' <summary>Reads and checks a backup. Vorgang names the statement in error 3013, e.g.
    ''' "VERIFY DATABASE".</summary>
    Public Shared Function Lesen(Angabe As String, Vorgang As String) As clsSicherung
        Dim Datei = Angabe.Replace("\"c, "/"c)
        If Not File.Exists(Datei) Then
            Throw New clsSqlFehler(3201, 16, "Cannot open backup device '" & Angabe & "'. Operating system error 2(The system cannot find the file specified.).")
        End If
        Dim Text = File.ReadAllText(Datei)
        ' Without a whole header the file is no backup at all; a cut or changed body fails the checksum.
        If Not Text.StartsWith(Kennung & vbLf) Then
            Throw New clsSqlFehler(3241, 16, "The media family on device '" & Angabe & "' is incorrectly formed. SQL Server cannot process this media family.")
        End If
        Dim Ende = Text.LastIndexOf(vbLf & "Pruefsumme=")
        If Ende < 0 OrElse Text.Substring(Ende + 12).Trim <> Pruefsumme(Text.Substring(0, Ende + 1)) Then
            Throw New clsSqlFehler(3013, 16, Vorgang & " is terminating abnormally.")
        End If
        Dim Sicherung As New clsSicherung
        For Each Zeile In Text.Substring(0, Ende).Split(CChar(vbLf))
            If Zeile.StartsWith("Datei=") Then
                Dim Felder = Zeile.Substring(6).Split({";"c}, 3)
                Sicherung.Dateien.Add(New clsDatei With {.Typ = Felder(0), .Logisch = Felder(1), .Pfad = Felder(2)})
            ElseIf Zeile.StartsWith("Inhalt=") Then
                Sicherung.Dateien.Last.Inhalt = Convert.FromBase64String(Zeile.Substring(7))
            End If
        Next
        Return Sicherung
    End Function

    Private Shared Function Pruefsumme(Text As String) As String
        Using Sha As SHA256 = SHA256.Create
            Return BitConverter.ToString(Sha.ComputeHash(Encoding.UTF8.GetBytes(Text))).Replace("-", "")
        End Using
    End Function
End Class
