' Part of the stand-in SQL Server for tests and tries (stubs/SqlServer), not of the program: one
' database of the instance, read from its descriptor <Name>.db, and the tables in its data file.
' The format is described at the top of clsInstanz.vb.
Imports System.Globalization
Imports System.IO

''' <summary>A file of a database or of a backup: type D or L, logical name, full path, and in a
''' backup its content.</summary>
Friend Class clsDatei
    Public Typ As String = "D"
    Public Logisch As String = ""
    Public Pfad As String = ""
    Public Inhalt As Byte() = {}
End Class

Friend Class clsDatenbank
    Public ReadOnly Beschreibungsdatei As String
    Public ReadOnly Name As String
    Public ReadOnly Erstellt As Date
    Public ReadOnly Dateien As New List(Of clsDatei)

    Public Sub New(Datei As String, Instanzordner As String)
        Beschreibungsdatei = Datei
        Name = Path.GetFileNameWithoutExtension(Datei)
        Erstellt = File.GetLastWriteTime(Datei)
        For Each Zeile In File.ReadAllLines(Datei)
            Dim Teile = Zeile.Split({"="c}, 2)
            If Zeile.TrimStart.StartsWith("#") OrElse Teile.Length < 2 Then Continue For
            Select Case Teile(0).Trim.ToLowerInvariant
                Case "erstellt"
                    Erstellt = Date.Parse(Teile(1).Trim, CultureInfo.InvariantCulture)
                Case "datei"
                    Dim Felder = Teile(1).Split({";"c}, 3)
                    Dateien.Add(New clsDatei With {.Typ = Felder(0).Trim.ToUpperInvariant, .Logisch = Felder(1).Trim,
                                                   .Pfad = clsInstanz.Pfad(Instanzordner, Felder(2))})
            End Select
        Next
    End Sub

    ''' <summary>Writes the descriptor of a restored database, created now.</summary>
    Public Shared Sub Anlegen(Datei As String, Dateien As List(Of clsDatei))
        File.WriteAllLines(Datei, {"Erstellt=" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}.
            Concat(From D In Dateien Select "Datei=" & D.Typ & ";" & D.Logisch & ";" & D.Pfad))
    End Sub

    ''' <summary>The size in 8 KB pages, as sys.master_files counts it.</summary>
    Public ReadOnly Property Seiten As Double
        Get
            Return Dateien.Sum(Function(D) If(File.Exists(D.Pfad), Math.Ceiling(New FileInfo(D.Pfad).Length / 8192.0), 0.0))
        End Get
    End Property

    Private ReadOnly Property Datendatei As String
        Get
            Return Dateien.Find(Function(D) D.Typ = "D")?.Pfad
        End Get
    End Property

    ''' <summary>The sections of the data file by table name, in file order; empty without one.</summary>
    Public Function TabellenLesen() As Dictionary(Of String, List(Of String))
        Dim Inhalt As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        If Datendatei Is Nothing OrElse Not File.Exists(Datendatei) Then Return Inhalt
        Dim Tabelle As List(Of String) = Nothing
        For Each Zeile In File.ReadAllLines(Datendatei)
            If Zeile.Trim = "" Then Continue For
            If Zeile.StartsWith("[") AndAlso Zeile.TrimEnd.EndsWith("]") Then
                Tabelle = New List(Of String)
                Inhalt(Zeile.Trim.Trim("["c, "]"c)) = Tabelle
            ElseIf Tabelle IsNot Nothing Then
                Tabelle.Add(Zeile)
            End If
        Next
        Return Inhalt
    End Function

    Public Sub TabellenSchreiben(Inhalt As Dictionary(Of String, List(Of String)))
        File.WriteAllLines(Datendatei, Inhalt.SelectMany(Function(T) {"[" & T.Key & "]"}.Concat(T.Value)))
    End Sub
End Class
