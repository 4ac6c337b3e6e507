Imports Microsoft.Data.SqlClient

''' <summary>
''' A scratch instance of the stand-in SQL Server (stubs/SqlServer, format at the top of its
''' clsInstanz.vb), started as its own process on a free port and reached as clsSqlServer does, by
''' 127.0.0.1,&lt;port&gt;.
''' </summary>
Public Class clsTestInstanz
    Implements IDisposable

    Public Const Kennwort As String = "multibasecs"
    Public ReadOnly Property Ordner As String = Path.Combine(Path.GetTempPath(), "Instanz_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Property Port As Integer
    Private ReadOnly _Prozess As Process

    Public Sub New(Optional Version As String = "16.0.1000.6", Optional Datenbanken As String() = Nothing, Optional Bildpfad As String = "")
        Directory.CreateDirectory(Ordner)
        ' Port=0 makes the server choose its own port, which it reports on standard output. The
        ' three logins give sa sysadmin rights, then add the program's database user and a guest.
        File.WriteAllLines(Path.Combine(Ordner, "Instanz.txt"), {"Name=TEST", "Port=0", "Version=" & Version,
            "Edition=Express Edition (64-bit)", "Sicherungsordner=Backup", "Datenordner=DATA",
            "Anmeldung=sa;" & Kennwort & ";sysadmin", "Anmeldung=" & clsSqlServer.DatenbankBenutzer & ";HomeUser", "Anmeldung=Gast;gast"})
        If Datenbanken IsNot Nothing Then
            For i As Integer = 0 To Datenbanken.Length - 1
                ' Row counts rise by four from 3, so two databases get 3 and 7 rows.
                DatenbankAnlegen(Datenbanken(i), 3 + i * 4, Bildpfad)
            Next
        End If
        ' Starts SqlServer.exe from the test output folder under mono and passes the instance
        ' folder. Both paths are quoted in case they hold spaces.
        _Prozess = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe") & """ """ & Ordner & """") With {
                                 .UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the server writes its first line. The constructor therefore
        ' returns only once the server is listening.
        Dim Zeile As String = _Prozess.StandardOutput.ReadLine()
        Assert.StartsWith("bereit ", Zeile)
        ' "bereit " is seven characters, so "bereit 51234" yields port 51234.
        Port = CInt(Zeile.Substring(7))
    End Sub

    ''' <summary>A database with the given number of rows in tblDaten and, where Bildpfad is set,
    ''' the picture path in tblParameter.</summary>
    Public Sub DatenbankAnlegen(Name As String, Zeilen As Integer, Optional Bildpfad As String = "")
        Directory.CreateDirectory(Path.Combine(Ordner, "DATA"))
        ' A description file that names the data file and the log file, each with its logical
        ' name.
        File.WriteAllLines(Path.Combine(Ordner, Name & ".db"), {"Datei=D;" & Name & ";DATA/" & Name & ".mdf", "Datei=L;" & Name & "_log;DATA/" & Name & "_log.ldf"})
        Dim Inhalt As New List(Of String) From {"[tblDaten]"}
        For i As Integer = 1 To Zeilen
            Inhalt.Add(i & ";Beobachtung " & i)
        Next
        Inhalt.Add("[tblParameter]")
        If Bildpfad <> "" Then Inhalt.Add("57;Pfad für Bilder und Dokumente;" & Bildpfad)
        Inhalt.Add("[Benutzer]")
        File.WriteAllLines(Path.Combine(Ordner, "DATA", Name & ".mdf"), Inhalt)
        ' The log file is 8192 zero bytes.
        File.WriteAllBytes(Path.Combine(Ordner, "DATA", Name & "_log.ldf"), New Byte(8191) {})
    End Sub

    Public Function Server(Optional Benutzer As String = "sa", Optional Kennwort As String = Kennwort) As clsSqlServer
        Return New clsSqlServer With {.Instanz = "127.0.0.1," & Port, .Benutzer = Benutzer, .Kennwort = Kennwort}
    End Function

    ''' <summary>An open connection of another client (another computer and program) on the database.</summary>
    Public Function FremdeVerbindung(Datenbank As String) As SqlConnection
        ' Uses the default sa login. Pooling is off so that Dispose really closes the session, and
        ' the workstation and application names are what OffeneVerbindungen reports.
        Dim Builder As New SqlConnectionStringBuilder(Server.VerbindungsZeichenfolge(Datenbank)) With {
            .WorkstationID = "ANDERER-PC", .ApplicationName = "Auswertung", .Pooling = False}
        Dim Verbindung As New SqlConnection(Builder.ConnectionString)
        Verbindung.Open()
        Return Verbindung
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears pooled connections before the process dies, so none to this port outlives it.
        SqlConnection.ClearAllPools()
        _Prozess.Kill()
        ' Waits for the process to exit so its files are released before the folder is deleted.
        _Prozess.WaitForExit()
        Directory.Delete(Ordner, True)
    End Sub

End Class
