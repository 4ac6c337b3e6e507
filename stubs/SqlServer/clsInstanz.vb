' Part of the stand-in SQL Server for tests and tries (stubs/SqlServer), not of the program: the
' instance. It loads an instance folder, checks logins, keeps the live sessions and runs exactly
' the statements that src/clsSqlServer.vb sends; any other statement fails with error 102.
'
' The instance folder holds plain UTF-8 text files; paths in them are relative to the instance
' folder or absolute, "\" counts as "/", and a line starting with "#" is a comment:
'   Instanz.txt     Name=MultiBaseCS                     instance name
'                   Port=51433                           TCP port
'                   Version=16.0.1000.6                  SERVERPROPERTY('ProductVersion')
'                   Edition=Express Edition (64-bit)     SERVERPROPERTY('Edition')
'                   Sicherungsordner=Backup              BackupDirectory (empty: none)
'                   Datenordner=DATA                     InstanceDefaultDataPath (empty: none; then
'                                                        SQLDataRoot is the instance folder itself)
'                   Anmeldung=sa;multibasecs;sysadmin    one line per login: name;password[;sysadmin]
'   <Name>.db       one descriptor per database, the file name is the database name:
'                   Erstellt=2024-05-01 10:00:00         create_date (missing: the file's time)
'                   Datei=D;MultiBaseCS_Home;DATA/MultiBaseCS_Home.mdf   type D or L;logical name;path
'                   Datei=L;MultiBaseCS_Home_log;DATA/MultiBaseCS_Home_log.ldf
'   the first D file of a database holds its tables as sections, one row a line:
'                   [tblDaten]          any text per row
'                   [tblParameter]      ID_Parameter;Parameter;Wert
'                   [Benutzer]          user;login (empty: orphaned);roles separated by commas
'                   A missing section is a missing table. Other files (the log) may hold anything.
'                   A database's size is the real length of its files.
' The backup and data folders are created when the instance is loaded. master, tempdb, model and
' msdb exist without files. The databases are read from the folder for every statement, so a test
' may add one while the server runs.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class clsInstanz
    Public ReadOnly Property Instanzname As String = ""
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Produktversion As String = ""

    Private ReadOnly _Ordner As String
    Private ReadOnly _Edition As String = ""
    Private ReadOnly _Sicherungsordner As String = ""
    Private ReadOnly _Datenordner As String = ""
    ' Name, Kennwort and optionally "sysadmin" of each login.
    Private ReadOnly _Anmeldungen As New List(Of String())
    Private ReadOnly _Sitzungen As New List(Of clsSitzung)
    ' Databases in SINGLE_USER mode and the session that set it.
    Private ReadOnly _Einzelbenutzer As New Dictionary(Of String, clsSitzung)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _Sperre As New Object
    Private Shared ReadOnly Systemdatenbanken As String() = {"master", "tempdb", "model", "msdb"}

    ' Parts of the statement patterns: a bracketed name and a string literal.
    Private Const N As String = "\[((?:[^\]]|\]\])+)\]"
    Private Const L As String = "'((?:[^']|'')*)'"

    ' The long queries of clsSqlServer, whitespace collapsed.
    Private Const DatenbankenText As String = "SELECT d.name AS Name, SUM(CAST(mf.size AS float)) * 8.0 / 1024.0 AS GroesseMB, " &
        "d.create_date AS Erstellt FROM sys.databases d INNER JOIN sys.master_files mf ON mf.database_id = d.database_id " &
        "WHERE d.name LIKE @Praefix + '%' AND d.database_id > 4 AND d.state = 0 GROUP BY d.name, d.create_date ORDER BY d.name"
    Private Const ProgrammAusdruck As String = "CASE WHEN s.program_name LIKE '%SqlClient Data Provider%' THEN '' ELSE ISNULL(s.program_name, '') END"
    Private Const VerbindungenText As String = "SELECT ISNULL(NULLIF(s.host_name, ''), 'unbekannter Rechner') AS Rechner, " &
        ProgrammAusdruck & " AS Programm, COUNT(*) AS Anzahl FROM sys.dm_exec_sessions s WHERE s.database_id = DB_ID(@Name) " &
        "AND s.is_user_process = 1 AND NOT (s.host_name = HOST_NAME() AND s.host_process_id = @Prozess) " &
        "GROUP BY s.host_name, " & ProgrammAusdruck & " ORDER BY 1, 2"
    Private Const ParameterSchreibenText As String = "IF OBJECT_ID('tblParameter', 'U') IS NOT NULL BEGIN IF EXISTS " &
        "(SELECT 1 FROM tblParameter WHERE ID_Parameter = @ID) UPDATE tblParameter SET Wert = @Wert WHERE ID_Parameter = @ID; " &
        "ELSE INSERT INTO tblParameter (ID_Parameter, Parameter, Wert) VALUES (@ID, @Bezeichnung, @Wert); END"

    Public Sub New(Ordner As String)
        _Ordner = Path.GetFullPath(Ordner)
        For Each Zeile In File.ReadAllLines(Path.Combine(_Ordner, "Instanz.txt"))
            Dim Teile = Zeile.Split({"="c}, 2)
            If Zeile.TrimStart.StartsWith("#") OrElse Teile.Length < 2 Then Continue For
            Dim Wert = Teile(1).Trim
            Select Case Teile(0).Trim.ToLowerInvariant
                Case "name" : _Instanzname = Wert
                Case "port" : _Port = CInt(Wert)
                Case "version" : _Produktversion = Wert
                Case "edition" : _Edition = Wert
                Case "sicherungsordner" : _Sicherungsordner = Pfad(_Ordner, Wert)
                Case "datenordner" : _Datenordner = Pfad(_Ordner, Wert)
                Case "anmeldung" : _Anmeldungen.Add(Wert.Split({";"c}, 3))
            End Select
        Next
        For Each Unterordner In {_Sicherungsordner, Datenordner}
            If Unterordner <> "" Then Directory.CreateDirectory(Unterordner)
        Next
    End Sub

    ''' <summary>A path from the instance's files or a statement: relative ones are taken from
    ''' Ordner, and "\" is a separator. "" stays "".</summary>
    Friend Shared Function Pfad(Ordner As String, Angabe As String) As String
        If Angabe.Trim = "" Then Return ""
        Return Path.GetFullPath(Path.Combine(Ordner, Angabe.Trim.Replace("\"c, "/"c)))
    End Function

    ''' <summary>Where the data files go: the setting, or DATA in the instance folder.</summary>
    Private ReadOnly Property Datenordner As String
        Get
            Return If(_Datenordner <> "", _Datenordner, Path.Combine(_Ordner, "DATA"))
        End Get
    End Property

    Public Sub Anmelden(Anmeldename As String, Kennwort As String, Datenbank As String, Sitzung As clsSitzung)
        SyncLock _Sperre
            Dim Konto = Anmeldung(Anmeldename)
            If Konto Is Nothing OrElse If(Konto.Length > 1, Konto(1), "") <> Kennwort Then
                Throw New clsSqlFehler(18456, 14, "Login failed for user '" & Anmeldename & "'.")
            End If
            Dim Name = Betreten(Sitzung, If(String.IsNullOrEmpty(Datenbank), "master", Datenbank))
            Sitzung.Anmeldename = Konto(0)
            Sitzung.Datenbank = Name
            If Not _Sitzungen.Contains(Sitzung) Then _Sitzungen.Add(Sitzung)
        End SyncLock
    End Sub

    Public Sub Abmelden(Sitzung As clsSitzung)
        SyncLock _Sperre
            _Sitzungen.Remove(Sitzung)
        End SyncLock
    End Sub

    Public Function Ausfuehren(Sitzung As clsSitzung, Sql As String, Parameter As Dictionary(Of String, Object)) As clsAntwort
        ' Sessions ended by ROLLBACK IMMEDIATE are closed after the lock is released.
        Dim Getrennt As New List(Of clsSitzung)
        Try
            SyncLock _Sperre
                Return Anweisung(Sitzung, Normalisieren(Sql), If(Parameter, New Dictionary(Of String, Object)), Getrennt)
            End SyncLock
        Catch Ex As Exception When TypeOf Ex Is IOException OrElse TypeOf Ex Is UnauthorizedAccessException
            Throw New clsSqlFehler(3634, 16, "The operating system returned the error '" & Ex.Message & "'.")
        Finally
            For Each Andere In Getrennt
                Try
                    Andere.Trennen?.Invoke()
                Catch
                End Try
            Next
        End Try
    End Function

    Private Function Anweisung(Sitzung As clsSitzung, T As String, P As Dictionary(Of String, Object),
                               Getrennt As List(Of clsSitzung)) As clsAntwort
        Dim Db = Datenbank(Sitzung.Datenbank)
        Dim Tabellen = Function() If(Db Is Nothing, New Dictionary(Of String, List(Of String)), Db.TabellenLesen)
        Dim Zeilen As List(Of String) = Nothing
        Dim M As Match

        M = Passt(T, "SELECT (ISNULL\()?CAST\(SERVERPROPERTY\('(\w+)'\) AS nvarchar\(\d+\)\)(, ''\))?")
        If M.Success AndAlso M.Groups(1).Success = M.Groups(3).Success Then
            Dim Wert As Object = DBNull.Value
            Select Case M.Groups(2).Value.ToLowerInvariant
                Case "productversion" : Wert = Produktversion
                Case "edition" : Wert = _Edition
                Case "instancedefaultdatapath" : If _Datenordner <> "" Then Wert = _Datenordner & "/"
            End Select
            If M.Groups(1).Success AndAlso Wert Is DBNull.Value Then Wert = ""
            Return Skalar(Wert, eSpaltentyp.Text)
        End If

        If Passt(T, "SELECT IS_SRVROLEMEMBER\('sysadmin'\)").Success Then
            Dim Konto = Anmeldung(Sitzung.Anmeldename)
            Return Skalar(If(Konto IsNot Nothing AndAlso Konto.Length > 2 AndAlso Gleich(Konto(2).Trim, "sysadmin"), 1, 0), eSpaltentyp.Ganzzahl)
        End If

        M = Passt(T, "SELECT COUNT\(\*\) FROM sys\.(databases|server_principals) WHERE name = @Name")
        If M.Success Then
            Dim Name = Wert(P, "@Name")
            Dim Gefunden = If(Gleich(M.Groups(1).Value, "databases"), DatenbankName(Name) IsNot Nothing, Anmeldung(Name) IsNot Nothing)
            Return Skalar(If(Gefunden, 1, 0), eSpaltentyp.Ganzzahl)
        End If

        M = Passt(T, "DECLARE @Pfad nvarchar\(512\); EXEC master\.dbo\.xp_instance_regread N'HKEY_LOCAL_MACHINE', N{L}, N{L}, @Pfad OUTPUT; SELECT ISNULL\(@Pfad, ''\)")
        If M.Success Then
            Dim Schluessel = M.Groups(1).Value & "\" & M.Groups(2).Value
            Dim Wert = ""
            If Gleich(Schluessel, "Software\Microsoft\MSSQLServer\MSSQLServer\BackupDirectory") Then Wert = _Sicherungsordner
            If Gleich(Schluessel, "Software\Microsoft\MSSQLServer\Setup\SQLDataRoot") Then Wert = Path.GetDirectoryName(Datenordner)
            Return Skalar(Wert, eSpaltentyp.Text)
        End If

        If Gleich(T, DatenbankenText) Then
            Dim Muster = "^" & Regex.Escape(CStr(Wert(P, "@Praefix"))).Replace("%", ".*").Replace("_", ".") & ".*$"
            Return Ergebnis("Name,GroesseMB,Erstellt", {eSpaltentyp.Text, eSpaltentyp.Gleitkomma, eSpaltentyp.Datum},
                From D In Datenbanken() Where D.Dateien.Count > 0 AndAlso Regex.IsMatch(D.Name, Muster, RegexOptions.IgnoreCase)
                Order By D.Name Select New Object() {D.Name, D.Seiten * 8.0 / 1024.0, D.Erstellt})
        End If

        If Gleich(T, VerbindungenText) Then
            ' Grouped by host and shown program name, leaving out the caller's own process.
            Dim Name = DatenbankName(Wert(P, "@Name"))
            Dim Prozess = CInt(Wert(P, "@Prozess"))
            Dim Gruppen As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
            For Each S In InDatenbank(Name, Nothing)
                If Gleich(S.Rechnername, Sitzung.Rechnername) AndAlso S.ProzessId = Prozess Then Continue For
                Dim Programm = If(S.Programmname.IndexOf("SqlClient Data Provider", StringComparison.OrdinalIgnoreCase) >= 0, "", S.Programmname)
                Dim Schluessel = S.Rechnername & vbTab & Programm
                If Not Gruppen.ContainsKey(Schluessel) Then
                    Gruppen(Schluessel) = {If(S.Rechnername = "", "unbekannter Rechner", S.Rechnername), Programm, 0}
                End If
                Gruppen(Schluessel)(2) = CInt(Gruppen(Schluessel)(2)) + 1
            Next
            Return Ergebnis("Rechner,Programm,Anzahl", {eSpaltentyp.Text, eSpaltentyp.Text, eSpaltentyp.Ganzzahl},
                From G In Gruppen.Values Order By CStr(G(0)), CStr(G(1)))
        End If

        If Passt(T, "IF OBJECT_ID\('tblDaten', 'U'\) IS NULL SELECT -1 ELSE SELECT COUNT\(\*\) FROM tblDaten").Success Then
            Return Skalar(If(Tabellen().TryGetValue("tblDaten", Zeilen), Zeilen.Count, -1), eSpaltentyp.Ganzzahl)
        End If

        If Passt(T, "IF OBJECT_ID\('tblParameter', 'U'\) IS NULL SELECT '' ELSE SELECT ISNULL\(MAX\(Wert\), ''\) FROM tblParameter WHERE ID_Parameter = @ID").Success Then
            Dim Id = CLng(Wert(P, "@ID"))
            Dim Werte = If(Tabellen().TryGetValue("tblParameter", Zeilen), Zeilen, New List(Of String)).
                Select(Function(Z) Z.Split({";"c}, 3)).Where(Function(Z) ZeilenId(Z) = Id).Select(Function(Z) If(Z.Length > 2, Z(2), ""))
            Return Skalar(If(Werte.Any, Werte.Max, ""), eSpaltentyp.Text)
        End If

        If Gleich(T, ParameterSchreibenText) Then
            Dim Antwort As New clsAntwort
            Dim Inhalt = Tabellen()
            If Inhalt.TryGetValue("tblParameter", Zeilen) Then
                Dim Id = CLng(Wert(P, "@ID"))
                Dim Neu = CStr(Wert(P, "@Wert"))
                Antwort.BetroffeneZeilen = 0
                For I = 0 To Zeilen.Count - 1
                    Dim Teile = Zeilen(I).Split({";"c}, 3)
                    If ZeilenId(Teile) = Id Then
                        Zeilen(I) = Teile(0) & ";" & If(Teile.Length > 1, Teile(1), "") & ";" & Neu
                        Antwort.BetroffeneZeilen += 1
                    End If
                Next
                If Antwort.BetroffeneZeilen = 0 Then
                    Zeilen.Add(Id & ";" & CStr(Wert(P, "@Bezeichnung")) & ";" & Neu)
                    Antwort.BetroffeneZeilen = 1
                End If
                Db.TabellenSchreiben(Inhalt)
            End If
            Return Antwort
        End If

        ' The user and its login have the name of @Benutzer.
        If Passt(T, "IF EXISTS \(SELECT 1 FROM sys\.database_principals WHERE name = @Benutzer AND type = 'S'\) ALTER USER {N} WITH LOGIN = \[\1\]; " &
                    "ELSE CREATE USER \[\1\] FOR LOGIN \[\1\]; IF IS_ROLEMEMBER\('db_owner', @Benutzer\) = 0 ALTER ROLE db_owner ADD MEMBER \[\1\];").Success Then
            Benutzereinrichten(Db, Tabellen(), CStr(Wert(P, "@Benutzer")))
            Return New clsAntwort
        End If

        M = Passt(T, "BACKUP DATABASE {N} TO DISK = @Datei WITH INIT, FORMAT, DESCRIPTION = @Beschreibung")
        If M.Success Then
            Dim Name = Entmaskieren(M.Groups(1).Value, "]")
            Dim Quelle = Datenbank(Name)
            If Quelle Is Nothing Then Throw New clsSqlFehler(911, 16, "Database '" & Name & "' does not exist. Make sure that the name is entered correctly.")
            clsSicherung.Schreiben(Quelle, CStr(Wert(P, "@Datei")), CStr(Wert(P, "@Beschreibung")))
            Return New clsAntwort
        End If

        M = Passt(T, "RESTORE (VERIFYONLY|FILELISTONLY) FROM DISK = @Datei")
        If M.Success Then
            Dim Pruefen = Gleich(M.Groups(1).Value, "VERIFYONLY")
            Dim Sicherung = clsSicherung.Lesen(CStr(Wert(P, "@Datei")), If(Pruefen, "VERIFY DATABASE", "RESTORE FILELIST"))
            If Pruefen Then Return New clsAntwort
            Return Ergebnis("LogicalName,Type", {eSpaltentyp.Text, eSpaltentyp.Text},
                From D In Sicherung.Dateien Select New Object() {D.Logisch, D.Typ})
        End If

        M = Passt(T, "ALTER DATABASE {N} SET (SINGLE_USER WITH ROLLBACK IMMEDIATE|MULTI_USER)")
        If M.Success Then
            Dim Name = DatenbankName(Entmaskieren(M.Groups(1).Value, "]"))
            If Name Is Nothing Then
                Throw New clsSqlFehler(5011, 14, "User does not have permission to alter database '" & Entmaskieren(M.Groups(1).Value, "]") &
                                       "', the database does not exist, or the database is not in a state that allows access checks.")
            End If
            If Gleich(M.Groups(2).Value, "MULTI_USER") Then
                _Einzelbenutzer.Remove(Name)
            Else
                For Each Andere In InDatenbank(Name, Sitzung)
                    _Sitzungen.Remove(Andere)
                    Getrennt.Add(Andere)
                Next
                _Einzelbenutzer(Name) = Sitzung
            End If
            Return New clsAntwort
        End If

        M = Passt(T, "RESTORE DATABASE {N} FROM DISK = @Datei WITH REPLACE, RECOVERY((?:, MOVE {L} TO {L})*)")
        If M.Success Then
            Dim Ziel = Entmaskieren(M.Groups(1).Value, "]")
            Dim Sicherung = clsSicherung.Lesen(CStr(Wert(P, "@Datei")), "RESTORE DATABASE")
            Dim Alt = Datenbank(Ziel)
            If Alt IsNot Nothing AndAlso InDatenbank(Alt.Name, Sitzung).Count > 0 Then
                Throw New clsSqlFehler(3101, 16, "Exclusive access could not be obtained because the database is in use.")
            End If
            ' Each MOVE names a logical file of the backup and its new place.
            For Each Verschiebung As Match In Regex.Matches(M.Groups(2).Value, "MOVE " & L & " TO " & L)
                Dim Logisch = Entmaskieren(Verschiebung.Groups(1).Value, "'")
                Dim Datei = Sicherung.Dateien.Find(Function(D) Gleich(D.Logisch, Logisch))
                If Datei Is Nothing Then
                    Throw New clsSqlFehler(3234, 16, "Logical file '" & Logisch & "' is not part of database '" & Ziel &
                                           "'. Use RESTORE FILELISTONLY to list the logical file names.")
                End If
                Datei.Pfad = Pfad(_Ordner, Entmaskieren(Verschiebung.Groups(2).Value, "'"))
            Next
            If Alt IsNot Nothing Then
                For Each Datei In Alt.Dateien
                    If Not Sicherung.Dateien.Exists(Function(D) D.Pfad = Datei.Pfad) Then File.Delete(Datei.Pfad)
                Next
                File.Delete(Alt.Beschreibungsdatei)
            End If
            For Each Datei In Sicherung.Dateien
                File.WriteAllBytes(Datei.Pfad, Datei.Inhalt)
            Next
            clsDatenbank.Anlegen(Path.Combine(_Ordner, Ziel & ".db"), Sicherung.Dateien)
            Return New clsAntwort
        End If

        Throw New clsSqlFehler(102, 15, "Incorrect syntax near '" & T.Split(" "c)(0) & "'.")
    End Function

    ''' <summary>The batch of clsSqlServer.BenutzerReparieren: the user Benutzer is created where
    ''' it is missing, tied to the login of that name and made a member of db_owner.</summary>
    Private Sub Benutzereinrichten(Db As clsDatenbank, Inhalt As Dictionary(Of String, List(Of String)), Benutzer As String)
        If Anmeldung(Benutzer) Is Nothing Then Throw New clsSqlFehler(15007, 16, "'" & Benutzer & "' is not a valid login or you do not have permission.")
        If Not Inhalt.ContainsKey("Benutzer") Then Inhalt("Benutzer") = New List(Of String)
        Dim Zeilen = Inhalt("Benutzer")
        Dim I = Zeilen.FindIndex(Function(Z) Gleich(Z.Split(";"c)(0), Benutzer))
        If I < 0 Then
            Zeilen.Add(Benutzer)
            I = Zeilen.Count - 1
        End If
        Dim Teile = (Zeilen(I) & ";;").Split(";"c)
        Dim Rollen = Teile(2).Trim
        If Not Rollen.Split(","c).Any(Function(R) Gleich(R.Trim, "db_owner")) Then Rollen = If(Rollen = "", "", Rollen & ",") & "db_owner"
        Zeilen(I) = Teile(0) & ";" & Anmeldung(Benutzer)(0) & ";" & Rollen
        Db.TabellenSchreiben(Inhalt)
    End Sub

    ''' <summary>The canonical name of a database a login may enter; else 4060, or 924 while another
    ''' session holds it in SINGLE_USER mode.</summary>
    Private Function Betreten(Sitzung As clsSitzung, Name As String) As String
        Dim Gefunden = DatenbankName(Name)
        If Gefunden Is Nothing Then
            Throw New clsSqlFehler(4060, 11, "Cannot open database """ & Name & """ requested by the login. The login failed.")
        End If
        Dim Inhaber As clsSitzung = Nothing
        ' A SINGLE_USER database whose owner is gone is open to the first one who comes.
        If _Einzelbenutzer.TryGetValue(Gefunden, Inhaber) AndAlso Inhaber IsNot Sitzung AndAlso
           (_Sitzungen.Contains(Inhaber) OrElse InDatenbank(Gefunden, Sitzung).Count > 0) Then
            Throw New clsSqlFehler(924, 14, "Database '" & Gefunden & "' is already open and can only have one user at a time.")
        End If
        Return Gefunden
    End Function

    Private Function Datenbanken() As List(Of clsDatenbank)
        Return (From Datei In Directory.GetFiles(_Ordner, "*.db") Select New clsDatenbank(Datei, _Ordner)).ToList
    End Function

    ''' <summary>The user database of that name, or Nothing (also for the system databases).</summary>
    Private Function Datenbank(Name As String) As clsDatenbank
        Return Datenbanken.Find(Function(D) Gleich(D.Name, Name))
    End Function

    ''' <summary>The name as the instance spells it, or Nothing where there is no such database.</summary>
    Private Function DatenbankName(Name As String) As String
        Dim System = Systemdatenbanken.FirstOrDefault(Function(S) Gleich(S, Name))
        Return If(System, Datenbank(Name)?.Name)
    End Function

    ''' <summary>The live sessions in that database, except Ausser.</summary>
    Private Function InDatenbank(Name As String, Ausser As clsSitzung) As List(Of clsSitzung)
        Return _Sitzungen.FindAll(Function(S) S IsNot Ausser AndAlso Name IsNot Nothing AndAlso Gleich(S.Datenbank, Name))
    End Function

    Private Function Anmeldung(Name As String) As String()
        Return _Anmeldungen.Find(Function(A) Gleich(A(0).Trim, Name))
    End Function

    ''' <summary>Collapses whitespace outside string literals and bracketed names.</summary>
    Private Shared Function Normalisieren(Sql As String) As String
        Return Regex.Replace(Sql, "('(?:[^']|'')*'|\[(?:[^\]]|\]\])*\])|\s+", Function(M) If(M.Groups(1).Success, M.Value, " ")).Trim
    End Function

    Private Shared Function Passt(Text As String, Muster As String) As Match
        Return Regex.Match(Text, "^" & Muster.Replace("{N}", N).Replace("{L}", L) & "$", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function Entmaskieren(Text As String, Zeichen As String) As String
        Return Text.Replace(Zeichen & Zeichen, Zeichen)
    End Function

    Private Shared Function Gleich(A As String, B As String) As Boolean
        Return String.Equals(A, B, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>A parameter by its name; DBNull becomes Nothing.</summary>
    Private Shared Function Wert(P As Dictionary(Of String, Object), Name As String) As Object
        For Each Eintrag In P
            If Gleich(Eintrag.Key, Name) Then Return If(TypeOf Eintrag.Value Is DBNull, Nothing, Eintrag.Value)
        Next
        Throw New clsSqlFehler(137, 15, "Must declare the scalar variable """ & Name & """.")
    End Function

    Private Shared Function ZeilenId(Teile As String()) As Long
        Dim Id As Long
        Return If(Long.TryParse(Teile(0).Trim, Id), Id, Long.MinValue)
    End Function

    Private Shared Function Skalar(Wert As Object, Typ As eSpaltentyp) As clsAntwort
        Return Ergebnis("", {Typ}, {New Object() {Wert}})
    End Function

    Private Shared Function Ergebnis(Namen As String, Typen As eSpaltentyp(), Zeilen As IEnumerable(Of Object())) As clsAntwort
        Dim Menge As New clsErgebnismenge
        Dim Teile = Namen.Split(","c)
        For I = 0 To Typen.Length - 1
            Menge.Spalten.Add(New clsSpalte(Teile(I), Typen(I)))
        Next
        Menge.Zeilen.AddRange(Zeilen)
        Dim Antwort As New clsAntwort
        Antwort.Mengen.Add(Menge)
        Return Antwort
    End Function
End Class
