' Stand-in SQL Server for tests and tries (stubs/SqlServer), not part of the program: the start.
' mono SqlServer.exe <instance folder> loads the instance, listens on TCP 127.0.0.1 and ::1 at its
' port, answers SQL Server Browser requests on UDP 1434 and prints "bereit <port>" once ready.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module modProgramm
    Sub Main(Argumente As String())
        If Argumente.Length < 1 Then
            Console.Error.WriteLine("Aufruf: SqlServer.exe <Instanzordner>")
            Environment.Exit(2)
        End If
        Dim Instanz As New clsInstanz(Argumente(0))

        Dim Hoerer As New List(Of TcpListener)
        Dim Port = Instanz.Port
        For Each Adresse In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Try
                Dim H As New TcpListener(Adresse, Port)
                H.Start()
                Port = CType(H.LocalEndpoint, IPEndPoint).Port
                Hoerer.Add(H)
            Catch Ex As SocketException When Hoerer.Count > 0
                Console.Error.WriteLine("TCP " & Adresse.ToString & ":" & Port & " nicht möglich: " & Ex.Message)
            End Try
        Next

        clsBrowser.Starten(Instanz, Port)

        For Each H In Hoerer
            Dim Thread As New Thread(Sub() Annehmen(Instanz, H))
            Thread.Start()
        Next
        Console.WriteLine("bereit " & Port)
        Console.Out.Flush()
    End Sub

    ''' <summary>Accepts connections for ever, one thread each.</summary>
    Private Sub Annehmen(Instanz As clsInstanz, Hoerer As TcpListener)
        Do
            Dim Client = Hoerer.AcceptTcpClient()
            Client.NoDelay = True
            Dim Verbindung As New clsTdsVerbindung(Instanz, Client)
            Dim Thread As New Thread(AddressOf Verbindung.Bedienen) With {.IsBackground = True}
            Thread.Start()
        Loop
    End Sub
End Module
