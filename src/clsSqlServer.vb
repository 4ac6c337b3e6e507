' Wraps maintenance work on a SQL Server instance for the databases whose names start with
' DatenbankPraefix: it checks the connection, lists databases and open sessions, reads and writes
' one parameter row, and backs up, verifies and restores databases. Every operation builds its
' connection string from the four connection properties through VerbindungsZeichenfolge and opens
' a fresh connection through Verbinden, so a changed property takes effect on the next call.
' Backup files pass through the server's backup directory. Sichern writes there and then moves the
' result out. SicherungPruefen and Wiederherstellen first copy an outside file in through
' ArbeitsdateiBereitstellen and remove that copy afterwards through ArbeitsdateiEntfernen.
Imports Microsoft.Data.SqlClient

Public Class clsSqlServer
  ' Standardwerte zur Voreinstellung der Sitzung
  Public Const StandardInstanz As String = "localhost\MultiBaseCS"
  Public Const StandardBenutzer As String = "sa"
  Public Const StandardKennwort As String = "<Kennwort>"

  ' Die von MultiBase angelegten Datenbanken tragen dieses Namenspräfix.
  Public Const DatenbankBenutzer As String = "MultiBaseCS_HomeUser"
  Public Const DatenbankPraefix As String = "MultiBaseCS"

  ' Kennung des Parameters "Pfad für Bilder und Dokumente" in der Tabelle "tblParameter".
  Private Const ParameterPicturePath As Integer = 57

  ' Die Instanz und die SQL-Anmeldung, unter der die Wartungsarbeiten
  ' (Sichern, Wiederherstellen, Besitzer umhängen) ausgeführt werden.
  Private _Instanz As String
  Private _Benutzer As String
  Private _Kennwort As String
  Private _IntegrierteSicherheit As Boolean

  ''' <summary>
  ''' Starts with the standard instance and a SQL login (not Windows authentication); callers
  ''' overwrite the properties before connecting when other values are needed.
  ''' </summary>
  Public Sub New()

    Instanz = StandardInstanz
    Benutzer = StandardBenutzer
    Kennwort = StandardKennwort
    IntegrierteSicherheit = False
  End Sub

  Public Property Instanz As String
    Get
      Return _Instanz
    End Get
    Set(value As String)
      _Instanz = value
    End Set
  End Property

  Public Property Benutzer As String
    Get
      Return _Benutzer
    End Get
    Set(value As String)
      _Benutzer = value
    End Set
  End Property

  Public Property Kennwort As String
    Get
      Return _Kennwort
    End Get
    Set(value As String)
      _Kennwort = value
    End Set
  End Property

  Public Property IntegrierteSicherheit As Boolean
    Get
      Return _IntegrierteSicherheit
    End Get
    Set(value As Boolean)
      _IntegrierteSicherheit = value
    End Set
  End Property

  ''' <summary>
  ''' Builds the connection string for the given database from the current property values. The user
  ''' name and password are only written when IntegrierteSicherheit is off, so with Windows
  ''' authentication any stored login is ignored.
  ''' </summary>
  Public Function VerbindungsZeichenfolge(Datenbank As String) As String
    Dim Builder As New SqlConnectionStringBuilder

    Builder.DataSource = Instanz
    ' An empty or all-blank name falls back to master, so callers can pass "" to reach the server
    ' without a specific database.
    Builder.InitialCatalog = If(Datenbank.Trim = "", "master", Datenbank)
    Builder.ConnectTimeout = 15

    If IntegrierteSicherheit Then
      Builder.IntegratedSecurity = True
    Else
      Builder.IntegratedSecurity = False
      Builder.UserID = Benutzer
      Builder.Password = Kennwort
    End If

    ' Optional lets the connection go ahead unencrypted when the server does not demand
    ' encryption.
    Builder.Encrypt = SqlConnectionEncryptOption.Optional

    Return Builder.ConnectionString
  End Function

  ''' <summary>
  ''' Returns an already opened connection; the caller owns it and must dispose it, which every
  ''' caller in this class does with Using.
  ''' </summary>
  Public Function Verbinden(Optional Datenbank As String = "master") As SqlConnection
    Dim Verbindung As New SqlConnection(VerbindungsZeichenfolge(Datenbank))
    Verbindung.Open()

    Return Verbindung
  End Function

  ''' <summary>
  ''' Reports success as the return value and puts a message for the user into Fehlertext. Known
  ''' connection errors get German explanations and all others pass the driver message through, so
  ''' this method never throws.
  ''' </summary>
  Public Function VerbindungPruefen(ByRef Fehlertext As String) As Boolean
    Fehlertext = ""
    Try
      ' Opening and immediately disposing a connection to master is the whole test; no query is
      ' sent.
      Using Verbinden("master")
      End Using

      Return True
    Catch Ex As SqlException
      Select Case Ex.Number
        ' These driver error numbers all come from failing to reach the instance, so they share
        ' one "instance not found" message.
        Case -1, 2, 53
          Fehlertext = "Die Instanz """ & Instanz & """ wurde nicht gefunden. Bitte prüfen, " &
                       "ob die MultiBaseCS-Datenbankkomponente auf diesem Rechner installiert " &
                       "ist und der SQL-Server-Dienst läuft."

        Case 18456
          Fehlertext = "Anmeldung fehlgeschlagen. Bitte Benutzername und Kennwort prüfen."

        Case Else
          Fehlertext = Ex.Message
      End Select

      Return False
    Catch Ex As Exception
      Fehlertext = Ex.Message
      Return False
    End Try
  End Function

  Public Function ProduktVersion() As String
    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand("SELECT CAST(SERVERPROPERTY('ProductVersion') AS nvarchar(128))", Verbindung)
        Return CStr(Befehl.ExecuteScalar)
      End Using
    End Using
  End Function

  Public Function Edition() As String
    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand("SELECT CAST(SERVERPROPERTY('Edition') AS nvarchar(128))", Verbindung)
        Return CStr(Befehl.ExecuteScalar)
      End Using
    End Using
  End Function

  ''' <summary>
  ''' IS_SRVROLEMEMBER yields 1, 0 or NULL, and only 1 counts as membership, so NULL (for example an
  ''' unknown role) gives False.
  ''' </summary>
  Public Function IstSysadmin() As Boolean
    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand("SELECT IS_SRVROLEMEMBER('sysadmin')", Verbindung)
        Dim Wert = Befehl.ExecuteScalar
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then
          Return False
        Else
          Return CInt(Wert) = 1
        End If
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Compares two dotted version strings numerically, so "16.0.1000.6" against "15.0.4000.1" gives
  ''' 1. If either string does not parse, the result is 0, the same as for equal versions.
  ''' </summary>
  Public Shared Function VersionVergleichen(Version1 As String, Version2 As String) As Integer
    Dim V1, V2 As Version

    V1 = Nothing : V2 = Nothing

    If Version.TryParse(Version1.Trim, V1) = False Then
      Return 0
    ElseIf Version.TryParse(Version2.Trim, V2) = False Then
      Return 0
    Else
      Return V1.CompareTo(V2)
    End If
  End Function

  ''' <summary>
  ''' One row of the database list. AnzahlBeobachtungen starts at -1, which is the same value
  ''' AnzahlBeobachtungen returns when counting fails, and PicturePath starts empty;
  ''' DatenbankenErmitteln leaves both at these defaults.
  ''' </summary>
  Public Class clsDatenbank
    Public Property Name As String = ""
    Public Property GroesseMB As Double = 0
    Public Property Erstellt As Date = Nothing
    Public Property AnzahlBeobachtungen As Integer = -1
    Public Property PicturePath As String = ""
  End Class

  ''' <summary>
  ''' Lists the online user databases carrying the MultiBase prefix, sorted by name. Ids up to 4 are
  ''' the system databases and state 0 means ONLINE, so restoring or offline databases are not
  ''' listed.
  ''' </summary>
  Public Function DatenbankenErmitteln() As List(Of clsDatenbank)
    Dim Ergebnis As New List(Of clsDatenbank)

    Dim Text As String = "SELECT d.name AS Name, " &
                         "       SUM(CAST(mf.size AS float)) * 8.0 / 1024.0 AS GroesseMB, " &
                         "       d.create_date AS Erstellt " &
                         "FROM sys.databases d " &
                         "INNER JOIN sys.master_files mf ON mf.database_id = d.database_id " &
                         "WHERE d.name LIKE @Praefix + '%' AND d.database_id > 4 AND d.state = 0 " &
                         "GROUP BY d.name, d.create_date " &
                         "ORDER BY d.name"

    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand(Text, Verbindung)
        Befehl.Parameters.AddWithValue("@Praefix", DatenbankPraefix)
        Using Zeile = Befehl.ExecuteReader
          Do While Zeile.Read
            Ergebnis.Add(New clsDatenbank With {.Name = CStr(Zeile("Name")),
                                                .GroesseMB = CDbl(Zeile("GroesseMB")),
                                                .Erstellt = CDate(Zeile("Erstellt"))})
          Loop
        End Using
      End Using
    End Using

    Return Ergebnis
  End Function

  Public Function DatenbankVorhanden(Datenbank As String) As Boolean
    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @Name", Verbindung)
        Befehl.Parameters.AddWithValue("@Name", Datenbank)
        Return CInt(Befehl.ExecuteScalar) > 0
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Returns one text line per host and program for the other user sessions in the database, such
  ''' as "PC1, Excel (2 Verbindungen)". Sessions of this process on this host are excluded, so the
  ''' caller's own connections do not count.
  ''' </summary>
  Public Function OffeneVerbindungen(Datenbank As String) As List(Of String)
    Dim Ergebnis As New List(Of String)

    Dim Text As String = "SELECT ISNULL(NULLIF(s.host_name, ''), 'unbekannter Rechner') AS Rechner, " &
                         "       CASE WHEN s.program_name LIKE '%SqlClient Data Provider%' THEN '' " &
                         "            ELSE ISNULL(s.program_name, '') END AS Programm, " &
                         "       COUNT(*) AS Anzahl " &
                         "FROM sys.dm_exec_sessions s " &
                         "WHERE s.database_id = DB_ID(@Name) AND s.is_user_process = 1 " &
                         "  AND NOT (s.host_name = HOST_NAME() AND s.host_process_id = @Prozess) " &
                         "GROUP BY s.host_name, CASE WHEN s.program_name LIKE '%SqlClient Data Provider%' THEN '' " &
                         "                           ELSE ISNULL(s.program_name, '') END " &
                         "ORDER BY 1, 2"

    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand(Text, Verbindung)
        Befehl.Parameters.AddWithValue("@Name", Datenbank)
        Befehl.Parameters.AddWithValue("@Prozess", Process.GetCurrentProcess.Id)
        Using Zeile = Befehl.ExecuteReader
          Do While Zeile.Read
            Dim Anzahl As Integer = CInt(Zeile("Anzahl"))
            Dim Programm As String = CStr(Zeile("Programm")).Trim

            Ergebnis.Add(CStr(Zeile("Rechner")) & If(Programm = "", "", ", " & Programm) &
                         " (" & Anzahl.ToString & If(Anzahl = 1, " Verbindung)", " Verbindungen)"))
          Loop
        End Using
      End Using
    End Using

    Return Ergebnis
  End Function

  ''' <summary>
  ''' Connects to the target database itself, so a database that cannot be opened also ends in -1.
  ''' The 120-second timeout gives COUNT(*) on a large table more than the default.
  ''' </summary>
  Public Function AnzahlBeobachtungen(Datenbank As String) As Integer
    ' Ist die Tabelle "tblDaten" in der angegebenen Datenbank nicht vorhanden oder tritt ein Fehler
    ' auf, kann die Anzahl der Beobachtungen nicht ermittelt werden. In diesem Fall wird -1
    ' zurückgegeben
    Try
      Using Verbindung = Verbinden(Datenbank)
        Using Befehl As New SqlCommand("IF OBJECT_ID('tblDaten', 'U') IS NULL SELECT -1 " &
          "ELSE SELECT COUNT(*) FROM tblDaten", Verbindung)
          Befehl.CommandTimeout = 120

          Return CInt(Befehl.ExecuteScalar)
        End Using
      End Using
    Catch Ex As Exception
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' MAX(Wert) picks a single value if several rows share the id and yields NULL when none exists,
  ''' which ISNULL turns into an empty string.
  ''' </summary>
  Public Function PicturePathLesen(Datenbank As String) As String
    ' Der Parameter "Pfad für Bilder und Dokumente". Ist die Tabelle nicht vorhanden oder tritt ein
    ' Fehler auf, wird ein leerer Pfad zurückgegeben
    Try
      Using Verbindung = Verbinden(Datenbank)
        Using Befehl As New SqlCommand("IF OBJECT_ID('tblParameter', 'U') IS NULL SELECT '' " &
          "ELSE SELECT ISNULL(MAX(Wert), '') FROM tblParameter WHERE ID_Parameter = @ID", Verbindung)
          Befehl.Parameters.AddWithValue("@ID", ParameterPicturePath)

          Return CStr(Befehl.ExecuteScalar).Trim
        End Using
      End Using
    Catch Ex As Exception
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Updates the row when it exists and inserts it otherwise. When tblParameter is missing, nothing
  ''' happens. Unlike PicturePathLesen, errors are not caught here and reach the caller.
  ''' </summary>
  Public Sub PicturePathSchreiben(Datenbank As String, Pfad As String)
    Dim Text As String = "IF OBJECT_ID('tblParameter', 'U') IS NOT NULL BEGIN " &
                         "  IF EXISTS (SELECT 1 FROM tblParameter WHERE ID_Parameter = @ID) " &
                         "    UPDATE tblParameter SET Wert = @Wert WHERE ID_Parameter = @ID; " &
                         "  ELSE " &
                         "    INSERT INTO tblParameter (ID_Parameter, Parameter, Wert) " &
                         "VALUES (@ID, @Bezeichnung, @Wert); END"

    Using Verbindung = Verbinden(Datenbank)
      Using Befehl As New SqlCommand(Text, Verbindung)
        Befehl.Parameters.AddWithValue("@ID", ParameterPicturePath)
        Befehl.Parameters.AddWithValue("@Bezeichnung", "Pfad für Bilder und Dokumente")
        Befehl.Parameters.AddWithValue("@Wert", Pfad)
        Befehl.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Reads the BackupDirectory registry value of the instance through the server, so the path is as
  ''' the service sees it; an empty string means no value is set.
  ''' </summary>
  Public Function SicherungsVerzeichnis() As String
    Dim Text As String = "DECLARE @Pfad nvarchar(512); " &
                         "EXEC master.dbo.xp_instance_regread N'HKEY_LOCAL_MACHINE', " &
                         "     N'Software\Microsoft\MSSQLServer\MSSQLServer', N'BackupDirectory', @Pfad OUTPUT; " &
                         "SELECT ISNULL(@Pfad, '')"

    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand(Text, Verbindung)
        Return CStr(Befehl.ExecuteScalar).Trim
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Returns the default data directory of the instance without a trailing backslash, or an empty
  ''' string when neither source has a value.
  ''' </summary>
  Public Function DatenVerzeichnis() As String
    Dim Text As String = "SELECT ISNULL(CAST(SERVERPROPERTY('InstanceDefaultDataPath') AS nvarchar(512)), '')"
    Dim Ergebnis As String

    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand(Text, Verbindung)
        Ergebnis = CStr(Befehl.ExecuteScalar).Trim
      End Using
      ' Bei Instanzen ohne Standarddatenpfad ergibt die zweite Abfrage das Installationsverzeichnis;
      ' das Datenverzeichnis wird dann als Unterordner "DATA" davon abgeleitet
      If Ergebnis = "" Then
        Text = "DECLARE @Pfad nvarchar(512); " &
               "EXEC master.dbo.xp_instance_regread N'HKEY_LOCAL_MACHINE', " &
               "     N'Software\Microsoft\MSSQLServer\Setup', N'SQLDataRoot', @Pfad OUTPUT; " &
               "SELECT ISNULL(@Pfad, '')"

        Using Befehl2 As New SqlCommand(Text, Verbindung)
          Ergebnis = CStr(Befehl2.ExecuteScalar).Trim
          ' An install root of "D:\SQL\" becomes "D:\SQL\DATA", and the trailing backslash is
          ' removed first to avoid a double separator.
          If Ergebnis <> "" Then Ergebnis = Ergebnis.TrimEnd("\"c) & "\DATA"
        End Using
      End If
    End Using

    ' InstanceDefaultDataPath can end with a backslash; removing it makes both sources return the
    ' same form for Path.Combine.
    Return Ergebnis.TrimEnd("\"c)
  End Function


  ''' <summary>
  ''' Creates a full backup under a random name in the service's backup directory, then moves it to
  ''' ZielDatei. The move runs in this process, so the backup directory must be reachable under the
  ''' same path here.
  ''' </summary>
  Public Sub Sichern(Datenbank As String, ZielDatei As String, Beschreibung As String)
    ' Die Sicherung wird vom SQL-Server-Dienst in dessen Sicherungsverzeichnis angelegt und
    ' anschließend an den gewählten Ort verschoben
    Dim SicherungsDatei As String = IO.Path.Combine(SicherungsVerzeichnis,
      Datenbank & "_Umzug_" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".bak")
    ' The database name cannot be passed as a parameter in BACKUP, so it is inserted as a
    ' bracket-quoted identifier, while the file and description stay parameters.
    Dim Text As String = "BACKUP DATABASE " & NameMaskieren(Datenbank) & " TO DISK = @Datei " &
                         "WITH INIT, FORMAT, DESCRIPTION = @Beschreibung"

    Try
      Using Verbindung = Verbinden("master")
        Using Befehl As New SqlCommand(Text, Verbindung)
          ' Zero disables the command timeout, because a backup of a large database can run for
          ' any length of time.
          Befehl.CommandTimeout = 0
          Befehl.Parameters.AddWithValue("@Datei", SicherungsDatei)
          Befehl.Parameters.AddWithValue("@Beschreibung", Beschreibung)
          Befehl.ExecuteNonQuery()
        End Using
      End Using

      ' Die vom Dienst angelegte Sicherungsdatei wird an den ausgewählten Ort verschoben; eine
      ' dort bereits vorhandene Datei wird ersetzt
      If IO.File.Exists(ZielDatei) Then IO.File.Delete(ZielDatei)
      IO.File.Move(SicherungsDatei, ZielDatei)
    Finally
      Try
        ' Removes the temporary file when the backup or the move failed part way. File errors at
        ' this point are ignored so that they do not hide the original exception.
        If IO.File.Exists(SicherungsDatei) Then IO.File.Delete(SicherungsDatei)
      Catch Ex As Exception When TypeOf Ex Is IO.IOException OrElse TypeOf Ex Is UnauthorizedAccessException
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Checks that the backup file is readable and complete without restoring it. Any failure,
  ''' including the copy into the backup directory, is reported through Fehlertext and False.
  ''' </summary>
  Public Function SicherungPruefen(SicherungsDatei As String, ByRef Fehlertext As String) As Boolean
    Dim Arbeitsdatei As String = ""
    Fehlertext = ""

    Try
      Arbeitsdatei = ArbeitsdateiBereitstellen(SicherungsDatei)

      Using Verbindung = Verbinden("master")
        Using Befehl As New SqlCommand("RESTORE VERIFYONLY FROM DISK = @Datei", Verbindung)
          Befehl.CommandTimeout = 0
          Befehl.Parameters.AddWithValue("@Datei", Arbeitsdatei)
          Befehl.ExecuteNonQuery()
        End Using
      End Using

      Return True
    Catch Ex As Exception
      Fehlertext = Ex.Message
      Return False
    Finally
      ' Arbeitsdatei is still empty when the copy failed, and ArbeitsdateiEntfernen then does
      ' nothing.
      ArbeitsdateiEntfernen(SicherungsDatei, Arbeitsdatei)
    End Try
  End Function

  ''' <summary>
  ''' Restores the backup file over the named database and places all of its files in the data
  ''' directory. Both the data directory and the existence check are read before the Try, so a
  ''' failure there throws before any working copy exists.
  ''' </summary>
  Public Sub Wiederherstellen(Datenbank As String, SicherungsDatei As String)
    Dim Arbeitsdatei As String = ""

    Dim DatenVerzeichnis As String = Me.DatenVerzeichnis
    Dim Text As String
    Dim Dateien As List(Of KeyValuePair(Of String, String))
    Dim Verschiebungen As New List(Of String)
    Dim DateiNummer As Integer = 0
    Dim DatenbankVorhanden As Boolean = Me.DatenbankVorhanden(Datenbank)

    Try
      Arbeitsdatei = ArbeitsdateiBereitstellen(SicherungsDatei)
      ' The logical file names and types must come from the backup itself, because every file
      ' needs its own MOVE clause.
      Dateien = SicherungsDateienErmitteln(Arbeitsdatei)

      ' Die Dateien der wiederhergestellten Datenbank werden in das Datenverzeichnis der Instanz
      ' gelegt. Die erste Datendatei erhält den Namen "<Datenbank>.mdf", weitere Datendateien werden
      ' durchgehend nummeriert, Protokolldateien lauten auf "<Datenbank>[_<N>]_log.ldf"
      For Each Datei In Dateien
        Dim Neuname As String
        If Datei.Value = "L" Then
          ' The counter is shared by data and log files. For the list data, log, data the names
          ' are "X.mdf", "X_1_log.ldf" and "X_2.ndf".
          Neuname = Datenbank & If(DateiNummer = 0, "", "_" & DateiNummer.ToString) & "_log.ldf"
        Else
          Neuname = If(DateiNummer = 0,
                       Datenbank & ".mdf", Datenbank & "_" & DateiNummer.ToString & ".ndf")
        End If

        ' MOVE takes string literals here, so single quotes in the logical name and the path are
        ' doubled.
        Verschiebungen.Add("MOVE '" & Datei.Key.Replace("'", "''") & "' TO '" &
          IO.Path.Combine(DatenVerzeichnis, Neuname).Replace("'", "''") & "'")
        DateiNummer += 1
      Next

      ' All steps run on this one connection, because after SINGLE_USER it holds the only allowed
      ' session; a second connection would be refused.
      Using Verbindung = Verbinden("master")
        ' Bestehende Verbindungen würden RESTORE abbrechen lassen. Eine vorhandene Datenbank wird
        ' daher zuvor in den Einzelbenutzermodus geschaltet, offene Transaktionen werden dabei
        ' sofort zurückgesetzt
        If DatenbankVorhanden Then
          Using Befehl As New SqlCommand("ALTER DATABASE " & NameMaskieren(Datenbank) &
            " SET SINGLE_USER WITH ROLLBACK IMMEDIATE", Verbindung)
            Befehl.CommandTimeout = 600
            Befehl.ExecuteNonQuery()
          End Using
        End If

        Try
          Text = "RESTORE DATABASE " & NameMaskieren(Datenbank) & " FROM DISK = @Datei " &
                 "WITH REPLACE, RECOVERY, " & String.Join(", ", Verschiebungen.ToArray)

          Using Befehl As New SqlCommand(Text, Verbindung)
            Befehl.CommandTimeout = 0
            Befehl.Parameters.AddWithValue("@Datei", Arbeitsdatei)
            Befehl.ExecuteNonQuery()
          End Using
        Catch Ex As Exception
          ' Bei einem Fehler wird die vorhandene Datenbank wieder für alle Benutzer freigegeben
          If DatenbankVorhanden Then
            Try
              ' Errors from resetting the access mode are swallowed so that the rethrow below
              ' reports the restore error itself.
              Using Befehl As New SqlCommand("ALTER DATABASE " & NameMaskieren(Datenbank) & " SET MULTI_USER", Verbindung)
                Befehl.CommandTimeout = 600
                Befehl.ExecuteNonQuery()
              End Using
            Catch Ex2 As Exception
            End Try
          End If
          Throw
        End Try

        ' Abschließend wird die Datenbank für alle Benutzer freigegeben
        Using Befehl As New SqlCommand("ALTER DATABASE " & NameMaskieren(Datenbank) & " SET MULTI_USER", Verbindung)
          Befehl.CommandTimeout = 600
          Befehl.ExecuteNonQuery()
        End Using
      End Using
    Finally
      ArbeitsdateiEntfernen(SicherungsDatei, Arbeitsdatei)
    End Try
  End Sub

  ''' <summary>
  ''' Links the database user of the same name to the MultiBase login, creating the user when it is
  ''' missing, and makes it a member of db_owner. The login must exist on the server, otherwise the
  ''' method stops with a message.
  ''' </summary>
  Public Function BenutzerReparieren(Datenbank As String, ByRef Fehlertext As String) As Boolean
    Fehlertext = ""

    If AnmeldungVorhanden(DatenbankBenutzer) = False Then
      Fehlertext = "Der Anmeldename ""MultiBaseCS_HomeUser"" ist auf dieser Instanz nicht vorhanden. " &
                   "Die MultiBaseCS-Datenbankkomponente scheint nicht vollständig installiert zu sein."
      Return False
    End If

    ' Der Datenbankbenutzer wird mit dem Anmeldenamen verknüpft und erhält db_owner-Rechte
    Dim Text As String = "IF EXISTS (SELECT 1 FROM sys.database_principals WHERE name = @Benutzer AND type = 'S') " &
                         "  ALTER USER " & NameMaskieren(DatenbankBenutzer) & " WITH LOGIN = " & NameMaskieren(DatenbankBenutzer) & "; " &
                         "ELSE " &
                         "  CREATE USER " & NameMaskieren(DatenbankBenutzer) & " FOR LOGIN " & NameMaskieren(DatenbankBenutzer) & "; " &
                         "IF IS_ROLEMEMBER('db_owner', @Benutzer) = 0 " &
                         "  ALTER ROLE db_owner ADD MEMBER " & NameMaskieren(DatenbankBenutzer) & ";"

    Try
      Using Verbindung = Verbinden(Datenbank)
        Using Befehl As New SqlCommand(Text, Verbindung)
          Befehl.CommandTimeout = 300
          Befehl.Parameters.AddWithValue("@Benutzer", DatenbankBenutzer)
          Befehl.ExecuteNonQuery()
        End Using
      End Using

      Return True
    Catch Ex As Exception
      Fehlertext = Ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Looks the name up among the server-level principals (logins), not the users of a database.
  ''' </summary>
  Public Function AnmeldungVorhanden(Anmeldename As String) As Boolean
    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand("SELECT COUNT(*) FROM sys.server_principals WHERE name = @Name", Verbindung)
        Befehl.Parameters.AddWithValue("@Name", Anmeldename)
        Return CInt(Befehl.ExecuteScalar) > 0
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Returns pairs of logical file name and upper-cased file type from the backup; Wiederherstellen
  ''' treats type "L" as log and every other type as data.
  ''' </summary>
  Private Function SicherungsDateienErmitteln(SicherungsDatei As String) As List(Of KeyValuePair(Of String, String))
    Dim Ergebnis As New List(Of KeyValuePair(Of String, String))

    Using Verbindung = Verbinden("master")
      Using Befehl As New SqlCommand("RESTORE FILELISTONLY FROM DISK = @Datei", Verbindung)
        Befehl.CommandTimeout = 600
        Befehl.Parameters.AddWithValue("@Datei", SicherungsDatei)
        Using Zeile = Befehl.ExecuteReader
          Do While Zeile.Read
            Ergebnis.Add(New KeyValuePair(Of String, String)(CStr(Zeile("LogicalName")), CStr(Zeile("Type")).ToUpper))
          Loop
        End Using
      End Using
    End Using

    Return Ergebnis
  End Function

  ''' <summary>
  ''' Returns a path the SQL Server service can read. An unknown backup directory or a file already
  ''' inside it is returned unchanged; otherwise the path of a fresh copy is returned.
  ''' </summary>
  Private Function ArbeitsdateiBereitstellen(SicherungsDatei As String) As String
    ' Liegt die gewählte Sicherungsdatei nicht im Sicherungsverzeichnis des SQL-Servers, wird sie
    ' unter einem eindeutigen Namen dorthin kopiert, damit der Dienst sie lesen kann
    Dim SicherungsVerzeichnis As String = Me.SicherungsVerzeichnis
    If SicherungsVerzeichnis = "" Then
      Return SicherungsDatei
    ElseIf String.Equals(IO.Path.GetDirectoryName(SicherungsDatei).TrimEnd("\"c), SicherungsVerzeichnis.TrimEnd("\"c),
      StringComparison.OrdinalIgnoreCase) Then
      Return SicherungsDatei
    Else
      Dim Arbeitsdatei As String = IO.Path.Combine(SicherungsVerzeichnis,
        "Umzug_" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".bak")
      IO.File.Copy(SicherungsDatei, Arbeitsdatei, True)
      Return Arbeitsdatei
    End If
  End Function

  ''' <summary>
  ''' Deletes the working copy made by ArbeitsdateiBereitstellen, and never the user's own file.
  ''' Errors during deletion are ignored.
  ''' </summary>
  Private Sub ArbeitsdateiEntfernen(Originaldatei As String, Arbeitsdatei As String)
    ' Eine Arbeitsdatei wird nur entfernt, wenn sie eine Kopie der Originaldatei ist
    If Arbeitsdatei = "" Then Exit Sub

    If String.Equals(Arbeitsdatei, Originaldatei, StringComparison.OrdinalIgnoreCase) Then Exit Sub

    Try
      If IO.File.Exists(Arbeitsdatei) Then IO.File.Delete(Arbeitsdatei)
    Catch Ex As Exception When TypeOf Ex Is IO.IOException OrElse TypeOf Ex Is UnauthorizedAccessException
    End Try
  End Sub


  ''' <summary>
  ''' Quotes a name as a SQL Server identifier by doubling closing brackets, so "a]b" becomes
  ''' "[a]]b]".
  ''' </summary>
  Private Shared Function NameMaskieren(Bezeichner As String) As String
    Return "[" & Bezeichner.Replace("]", "]]") & "]"
  End Function
End Class
