' Stand-in SQL Server for tests and tries (stubs/SqlServer), not part of the program: the SQL Server
' Browser (MC-SQLR) on UDP 1434, so that "Rechner\Instanz" resolves to the instance's TCP port.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class clsBrowser
    ''' <summary>Listens on 127.0.0.1 and ::1; where UDP 1434 is taken, goes on without it.</summary>
    Public Shared Sub Starten(Instanz As clsInstanz, Port As Integer)
        Dim Antwort = "ServerName;" & Environment.MachineName & ";InstanceName;" & Instanz.Instanzname &
                      ";IsClustered;No;Version;" & Instanz.Produktversion & ";tcp;" & Port & ";;"
        For Each Adresse In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Try
                ' Mono sets SO_REUSEADDR on new sockets; without clearing it a second stand-in could
                ' bind the same port too and take the requests meant for this one.
                Dim Udp As New UdpClient(Adresse.AddressFamily)
                Udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
                Udp.Client.Bind(New IPEndPoint(Adresse, 1434))
                Dim Thread As New Thread(Sub() Beantworten(Udp, Instanz.Instanzname, Antwort)) With {.IsBackground = True}
                Thread.Start()
            Catch Ex As SocketException
                Console.Error.WriteLine("UDP 1434 auf " & Adresse.ToString & " nicht verfügbar (" & Ex.Message &
                                        "): ohne SQL Server Browser weiter.")
            End Try
        Next
    End Sub

    ''' <summary>CLNT_UCAST_INST (4), the request the client sends, gets the instance when it names
    ''' this one. The answer is SVR_RESP (5), its length, then the text.</summary>
    Private Shared Sub Beantworten(Udp As UdpClient, Instanzname As String, Antwort As String)
        Do
            Dim Absender As IPEndPoint = Nothing
            Dim Anfrage As Byte()
            Try
                Anfrage = Udp.Receive(Absender)
            Catch Ex As SocketException
                Continue Do   ' e.g. ICMP port unreachable of an earlier answer
            End Try
            If Anfrage.Length = 0 OrElse Anfrage(0) <> 4 OrElse Not Encoding.ASCII.GetString(Anfrage, 1, Anfrage.Length - 1).
                TrimEnd(Chr(0)).Equals(Instanzname, StringComparison.OrdinalIgnoreCase) Then Continue Do
            Dim Text = Encoding.ASCII.GetBytes(Antwort)
            Dim Paket(Text.Length + 2) As Byte
            Paket(0) = 5
            Paket(1) = CByte(Text.Length And &HFF)
            Paket(2) = CByte(Text.Length >> 8)
            Text.CopyTo(Paket, 3)
            Try
                Udp.Send(Paket, Paket.Length, Absender)
            Catch Ex As SocketException
            End Try
        Loop
    End Sub
End Class
