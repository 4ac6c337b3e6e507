' Stand-in SQL Server for tests and tries (stubs/SqlServer), not part of the program: one client
' connection speaking TDS 7.4 as far as Microsoft.Data.SqlClient 5.1 needs it (MS-TDS): PRELOGIN
' without encryption, LOGIN7, SQL batches, RPC of sp_executesql, result sets and errors.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class clsTdsVerbindung
    ' Packet types (MS-TDS 2.2.3.1.1) and the status bits of a packet header.
    Private Const PaketBatch As Byte = 1, PaketRpc As Byte = 3, PaketAntwort As Byte = 4
    Private Const PaketLogin7 As Byte = &H10, PaketPrelogin As Byte = &H12
    Private Const StatusEnde As Byte = 1
    ' DONE status bits and the CurCmd of a SELECT.
    Private Const DoneMehr As Integer = 1, DoneFehler As Integer = 2, DoneAnzahl As Integer = &H10
    Private Const BefehlSelect As Integer = &HC1
    Private Const TokenDone As Integer = &HFD, TokenDoneProc As Integer = &HFE, TokenDoneInProc As Integer = &HFF
    ''' <summary>SQL_Latin1_General_CP1_CI_AS, the collation of the instance and of every text column.</summary>
    Private Shared ReadOnly Kollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Tag0 As New DateTime(1900, 1, 1)
    Private Shared LetzteId As Integer = 50

    Private ReadOnly Instanz As clsInstanz
    Private ReadOnly Client As TcpClient
    Private ReadOnly Strom As NetworkStream
    Private ReadOnly Sitzung As New clsSitzung
    Private Paketgroesse As Integer = 4096
    Private Angemeldet As Boolean

    Public Sub New(Instanz As clsInstanz, Client As TcpClient)
        Me.Instanz = Instanz
        Me.Client = Client
        Strom = Client.GetStream
        Sitzung.Id = Interlocked.Increment(LetzteId)
        Sitzung.Trennen = AddressOf Schliessen
    End Sub

    Private ReadOnly Property Servername As String
        Get
            Return If(Instanz.Instanzname = "", Environment.MachineName,
                      Environment.MachineName & "\" & Instanz.Instanzname)
        End Get
    End Property

    ''' <summary>Thread body: answers the client's messages until it closes the connection.</summary>
    Public Sub Bedienen()
        Try
            Do
                Dim Typ As Byte
                Dim Daten = NachrichtLesen(Typ)
                If Daten Is Nothing Then Exit Do

                Select Case Typ
                    Case PaketPrelogin
                        PreloginBeantworten()
                    Case PaketLogin7
                        If Not Login7Beantworten(New clsTdsLeser(Daten)) Then Exit Do
                    Case PaketBatch
                        Dim Leser As New clsTdsLeser(Daten)
                        Leser.Pos = Leser.I32()   ' ALL_HEADERS
                        Ausfuehren(Leser.Text((Daten.Length - Leser.Pos) \ 2),
                                   New Dictionary(Of String, Object), False)
                    Case PaketRpc
                        RpcAusfuehren(New clsTdsLeser(Daten))
                    Case Else
                        ' Attention and the rest are not needed by the program.
                End Select
            Loop
        Catch Ex As Exception When TypeOf Ex Is IOException OrElse TypeOf Ex Is ObjectDisposedException OrElse
                                    TypeOf Ex Is SocketException
            ' The connection broke or was closed by Trennen.
        Catch Ex As Exception
            Console.Error.WriteLine("TDS-Verbindung " & Sitzung.Id & ": " & Ex.ToString)
        Finally
            If Angemeldet Then Instanz.Abmelden(Sitzung)
            Schliessen()
        End Try
    End Sub

    ''' <summary>Closes the client connection (clsSitzung.Trennen); the reading thread then ends.</summary>
    Private Sub Schliessen()
        Try
            Client.Client.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        Client.Close()
    End Sub

    ' ---------- Packets ----------

    ''' <summary>Reads the packets of one message up to the one with the end bit; Nothing at the end
    ''' of the connection.</summary>
    Private Function NachrichtLesen(ByRef Typ As Byte) As Byte()
        Dim Nachricht As New MemoryStream
        Dim Kopf(7) As Byte
        Do
            If Not Lesen(Kopf, 8) Then Return Nothing
            Typ = Kopf(0)
            Dim Laenge = Kopf(2) * 256 + Kopf(3) - 8
            Dim Teil(Laenge - 1) As Byte
            If Not Lesen(Teil, Laenge) Then Return Nothing
            Nachricht.Write(Teil, 0, Laenge)
        Loop Until (Kopf(1) And StatusEnde) <> 0
        Return Nachricht.ToArray
    End Function

    Private Function Lesen(Puffer As Byte(), Anzahl As Integer) As Boolean
        Dim Gelesen = 0
        While Gelesen < Anzahl
            Dim N = Strom.Read(Puffer, Gelesen, Anzahl - Gelesen)
            If N <= 0 Then Return False
            Gelesen += N
        End While
        Return True
    End Function

    ''' <summary>Sends a message, split into packets of the negotiated size.</summary>
    Private Sub Senden(Daten As Byte())
        Dim Pos = 0, Nummer = 1
        Do
            Dim Teil = Math.Min(Paketgroesse - 8, Daten.Length - Pos)
            Dim Paket(Teil + 7) As Byte
            Paket(0) = PaketAntwort
            Paket(1) = If(Pos + Teil >= Daten.Length, StatusEnde, CByte(0))
            Paket(2) = CByte((Teil + 8) >> 8)
            Paket(3) = CByte((Teil + 8) And &HFF)
            Paket(4) = CByte((Sitzung.Id >> 8) And &HFF)
            Paket(5) = CByte(Sitzung.Id And &HFF)
            Paket(6) = CByte(Nummer And &HFF)
            Buffer.BlockCopy(Daten, Pos, Paket, 8, Teil)
            Strom.Write(Paket, 0, Paket.Length)
            Pos += Teil
            Nummer += 1
        Loop While Pos < Daten.Length
    End Sub

    ' ---------- Login ----------

    Private Sub PreloginBeantworten()
        Dim V = Version.Parse(Instanz.Produktversion)
        Dim P As New clsTdsPuffer
        ' Options: token, offset and length (both big endian); the data after the terminator.
        Dim Optionen = {New Byte() {0, CByte(V.Major), CByte(V.Minor), CByte(V.Build >> 8), CByte(V.Build And &HFF),
                                    CByte(Math.Max(V.Revision, 0) >> 8), CByte(Math.Max(V.Revision, 0) And &HFF)},
                        New Byte() {1, 2},   ' ENCRYPTION: ENCRYPT_NOT_SUP
                        New Byte() {2, 0},   ' INSTOPT: the instance matches
                        New Byte() {4, 0}}   ' MARS: off
        Dim Offset = Optionen.Length * 5 + 1
        For Each O In Optionen
            P.B(O(0))
            P.B(Offset >> 8)
            P.B(Offset)
            P.B(0)
            P.B(O.Length - 1)
            Offset += O.Length - 1
        Next
        P.B(&HFF)
        For Each O In Optionen
            P.Bytes(O.Skip(1).ToArray)
        Next
        Senden(P.Daten)
    End Sub

    ''' <summary>LOGIN7 (MS-TDS 2.2.6.4): logs in through the instance. False when it failed.</summary>
    Private Function Login7Beantworten(L As clsTdsLeser) As Boolean
        L.Pos = 8
        Dim GewuenschtePaketgroesse = L.I32()
        L.Pos = 16
        Sitzung.ProzessId = L.I32()
        L.Pos = 27
        Dim MitErweiterung = (L.B() And &H10) <> 0   ' OptionFlags3.fExtension
        ' Offset and length pairs from byte 36 on.
        Dim Feld = Function(Nummer As Integer) As String
                       L.Pos = 36 + Nummer * 4
                       Dim Offset = L.U16()
                       Return L.TextBei(Offset, L.U16())
                   End Function
        Sitzung.Rechnername = Feld(0)
        Sitzung.Anmeldename = Feld(1)
        Sitzung.Programmname = Feld(3)
        Dim Datenbank = Feld(8)
        ' The password: every byte had its nibbles swapped and was XORed with 0xA5.
        L.Pos = 44
        Dim PwOffset = L.U16(), PwLaenge = L.U16()
        L.Pos = PwOffset
        Dim Pw = L.Bytes(PwLaenge * 2)
        For I = 0 To Pw.Length - 1
            Dim Z = Pw(I) Xor &HA5
            Pw(I) = CByte(((Z << 4) Or (Z >> 4)) And &HFF)
        Next
        Dim Kennwort = Encoding.Unicode.GetString(Pw)

        Dim P As New clsTdsPuffer
        Try
            Instanz.Anmelden(Sitzung.Anmeldename, Kennwort, Datenbank, Sitzung)
        Catch F As clsSqlFehler
            Fehler(P, F.Nummer, F.Klasse, F.Message)
            Done(P, TokenDone, DoneFehler, 0, 0)
            Senden(P.Daten)
            Return False
        End Try
        Angemeldet = True

        UmgebungAendern(P, 1, Sitzung.Datenbank, "master")
        P.B(&HE3)   ' ENVCHANGE collation
        Dim Beginn = P.LaengeBeginnen()
        P.B(7)
        P.B(Kollation.Length)
        P.Bytes(Kollation)
        P.B(0)
        P.LaengeSetzen(Beginn)

        Dim V = Version.Parse(Instanz.Produktversion)
        P.B(&HAD)   ' LOGINACK: SQL_TSQL, TDS 7.4, name and version
        Beginn = P.LaengeBeginnen()
        P.B(1)
        P.Bytes({&H74, 0, 0, 4})
        P.BText("Microsoft SQL Server")
        P.Bytes({CByte(V.Major), CByte(V.Minor), CByte(V.Build >> 8), CByte(V.Build And &HFF)})
        P.LaengeSetzen(Beginn)

        Dim Neu = If(GewuenschtePaketgroesse >= 512 AndAlso GewuenschtePaketgroesse <= 32767,
                     GewuenschtePaketgroesse, 4096)
        UmgebungAendern(P, 4, Neu.ToString, Paketgroesse.ToString)
        If MitErweiterung Then
            P.B(&HAE)   ' FEATUREEXTACK: no feature acknowledged, only the terminator
            P.B(&HFF)
        End If
        Done(P, TokenDone, 0, 0, 0)
        Senden(P.Daten)
        Paketgroesse = Neu
        Return True
    End Function

    ' ---------- Requests ----------

    ''' <summary>RPC (MS-TDS 2.2.6.6) of sp_executesql: statement, parameter list, named parameters.</summary>
    Private Sub RpcAusfuehren(L As clsTdsLeser)
        L.Pos = L.I32()   ' ALL_HEADERS
        L.Pos += 6        ' &HFFFF and ProcID 10 (sp_executesql, the only RPC the client sends), OptionFlags

        Dim Sql = ""
        Dim Parameter As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim Nummer = 0
        While Not L.AmEnde
            Dim Name = L.Text(L.B())
            L.B()   ' StatusFlags
            Dim Wert = WertLesen(L)
            If Nummer = 0 Then
                Sql = CStr(Wert)
            ElseIf Nummer > 1 Then
                Parameter(Name) = Wert   ' Nummer 1 is the declaration list (@params)
            End If
            Nummer += 1
        End While
        Ausfuehren(Sql, Parameter, True)
    End Sub

    ''' <summary>TYPE_INFO and value of one RPC parameter, for the types AddWithValue sends:
    ''' int (INTN) and nvarchar.</summary>
    Private Function WertLesen(L As clsTdsLeser) As Object
        Dim Typ = L.B()
        Select Case Typ
            Case &H26   ' INTN
                L.Pos += 2   ' maximum length and length, both 4
                Return L.I32()

            Case &HE7   ' NVARCHAR
                L.Pos += 7   ' maximum length and collation
                Dim Laenge = L.U16()
                Return If(Laenge = &HFFFF, DBNull.Value, CObj(L.Text(Laenge \ 2)))

            Case Else
                Throw New clsSqlFehler(8016, 16, "The stand-in does not support parameter type 0x" & Typ.ToString("X2") & ".")
        End Select
    End Function

    ''' <summary>Runs a batch or sp_executesql through the instance and sends the token stream.</summary>
    Private Sub Ausfuehren(Sql As String, Parameter As Dictionary(Of String, Object), Rpc As Boolean)
        Dim P As New clsTdsPuffer
        Dim Ende = If(Rpc, TokenDoneProc, TokenDone)
        Try
            Dim Antwort = Instanz.Ausfuehren(Sitzung, Sql, Parameter)
            For Each Menge In Antwort.Mengen
                MengeSchreiben(P, Menge)
                Done(P, If(Rpc, TokenDoneInProc, TokenDone), DoneMehr Or DoneAnzahl, BefehlSelect, Menge.Zeilen.Count)
            Next
            Dim Anzahl = Antwort.BetroffeneZeilen
            If Rpc Then
                If Anzahl >= 0 Then Done(P, TokenDoneInProc, DoneMehr Or DoneAnzahl, 0, Anzahl)
                P.B(&H79)   ' RETURNSTATUS 0
                P.I32(0)
                Done(P, TokenDoneProc, 0, 0, 0)
            Else
                Done(P, TokenDone, If(Anzahl >= 0, DoneAnzahl, 0), 0, Math.Max(Anzahl, 0))
            End If
        Catch F As clsSqlFehler
            P = New clsTdsPuffer
            Fehler(P, F.Nummer, F.Klasse, F.Message)
            Done(P, Ende, DoneFehler, 0, 0)
        Catch Ex As Exception When Not TypeOf Ex Is IOException
            ' A fault of the stand-in itself: shown as an error, so the client does not hang.
            Console.Error.WriteLine("Ausfuehren: " & Ex.ToString)
            P = New clsTdsPuffer
            Fehler(P, 50000, 16, "Stand-in: " & Ex.Message)
            Done(P, Ende, DoneFehler, 0, 0)
        End Try
        Senden(P.Daten)
    End Sub

    ' ---------- Tokens ----------

    Private Sub Done(P As clsTdsPuffer, Token As Integer, Status As Integer, Befehl As Integer, Anzahl As Long)
        P.B(Token)
        P.U16(Status)
        P.U16(Befehl)
        P.I64(Anzahl)
    End Sub

    Private Sub Fehler(P As clsTdsPuffer, Nummer As Integer, Klasse As Integer, Meldung As String)
        P.B(&HAA)
        Dim Beginn = P.LaengeBeginnen()
        P.I32(Nummer)
        P.B(1)   ' state
        P.B(Klasse)
        P.UsText(Meldung)
        P.BText(Servername)
        P.BText("")   ' procedure
        P.I32(1)      ' line
        P.LaengeSetzen(Beginn)
    End Sub

    ''' <summary>ENVCHANGE with B_VARCHAR values: 1 database, 4 packet size.</summary>
    Private Sub UmgebungAendern(P As clsTdsPuffer, Art As Integer, Neu As String, Alt As String)
        P.B(&HE3)
        Dim Beginn = P.LaengeBeginnen()
        P.B(Art)
        P.BText(Neu)
        P.BText(Alt)
        P.LaengeSetzen(Beginn)
    End Sub

    ''' <summary>COLMETADATA and ROW tokens of one result set.</summary>
    Private Sub MengeSchreiben(P As clsTdsPuffer, Menge As clsErgebnismenge)
        Dim Anzahl = Menge.Spalten.Count
        P.B(&H81)
        P.U16(Anzahl)
        For I = 0 To Anzahl - 1
            P.I32(0)   ' UserType
            P.U16(1)   ' Flags: nullable
            Select Case Menge.Spalten(I).Typ
                Case eSpaltentyp.Text
                    P.B(&HE7)
                    P.U16(8000)
                    P.Bytes(Kollation)
                Case eSpaltentyp.Ganzzahl : P.B(&H26) : P.B(4)
                Case eSpaltentyp.Gleitkomma : P.B(&H6D) : P.B(8)
                Case eSpaltentyp.Datum : P.B(&H6F) : P.B(8)
            End Select
            P.BText(Menge.Spalten(I).Name)
        Next

        For Each Zeile In Menge.Zeilen
            P.B(&HD1)
            For I = 0 To Anzahl - 1
                Dim Wert = Zeile(I)
                Dim Null = IstNull(Wert)
                Select Case Menge.Spalten(I).Typ
                    Case eSpaltentyp.Text
                        Dim Bytes = If(Null, Nothing, Encoding.Unicode.GetBytes(Convert.ToString(Wert, CultureInfo.InvariantCulture)))
                        P.U16(If(Null, &HFFFF, Bytes.Length))
                        If Not Null Then P.Bytes(Bytes)
                    Case Else
                        If Null Then
                            P.B(0)
                            Continue For
                        End If
                        Select Case Menge.Spalten(I).Typ
                            Case eSpaltentyp.Ganzzahl : P.B(4) : P.I32(Convert.ToInt32(Wert))
                            Case eSpaltentyp.Gleitkomma : P.B(8) : P.F64(Convert.ToDouble(Wert))
                            Case eSpaltentyp.Datum
                                Dim Zeit = Convert.ToDateTime(Wert)
                                Dim Tage = (Zeit.Date - Tag0).Days
                                Dim Teile = CLng(Math.Round((Zeit - Zeit.Date).Ticks * 300.0 / 10000000))
                                If Teile >= 300L * 86400 Then Tage += 1 : Teile = 0
                                P.B(8)
                                P.I32(Tage)
                                P.I32(CInt(Teile))
                        End Select
                End Select
            Next
        Next
    End Sub

    Private Shared Function IstNull(Wert As Object) As Boolean
        Return Wert Is Nothing OrElse TypeOf Wert Is DBNull
    End Function
End Class
