' Stand-in SQL Server for tests and tries (stubs/SqlServer), not part of the program: the byte
' buffers of the TDS layer. clsTdsPuffer builds a message (little endian), clsTdsLeser reads one.
Imports System.IO
Imports System.Text

Public Class clsTdsPuffer
    Private ReadOnly Strom As New MemoryStream
    Private ReadOnly Schreiber As New BinaryWriter(Strom)

    Public Sub B(Wert As Integer)
        Schreiber.Write(CByte(Wert And &HFF))
    End Sub

    Public Sub U16(Wert As Integer)
        Schreiber.Write(CUShort(Wert And &HFFFF))
    End Sub

    Public Sub I32(Wert As Integer)
        Schreiber.Write(Wert)
    End Sub

    Public Sub I64(Wert As Long)
        Schreiber.Write(Wert)
    End Sub

    Public Sub F64(Wert As Double)
        Schreiber.Write(Wert)
    End Sub

    Public Sub Bytes(Werte As Byte())
        Schreiber.Write(Werte)
    End Sub

    Public Sub Text(Wert As String)
        Schreiber.Write(Encoding.Unicode.GetBytes(Wert))
    End Sub

    ''' <summary>B_VARCHAR: length in characters as one byte, then UCS-2.</summary>
    Public Sub BText(Wert As String)
        B(Wert.Length)
        Text(Wert)
    End Sub

    ''' <summary>US_VARCHAR: length in characters as two bytes, then UCS-2.</summary>
    Public Sub UsText(Wert As String)
        U16(Wert.Length)
        Text(Wert)
    End Sub

    ''' <summary>Writes a two-byte length placeholder; LaengeSetzen fills it in.</summary>
    Public Function LaengeBeginnen() As Long
        U16(0)
        Return Strom.Position
    End Function

    Public Sub LaengeSetzen(Beginn As Long)
        Dim Laenge = Strom.Position - Beginn
        Strom.Position = Beginn - 2
        U16(CInt(Laenge))
        Strom.Position = Strom.Length
    End Sub

    Public Function Daten() As Byte()
        Schreiber.Flush()
        Return Strom.ToArray
    End Function
End Class

Public Class clsTdsLeser
    Private ReadOnly Daten As Byte()
    Public Property Pos As Integer

    Public Sub New(Daten As Byte())
        Me.Daten = Daten
    End Sub

    Public ReadOnly Property AmEnde As Boolean
        Get
            Return Pos >= Daten.Length
        End Get
    End Property

    Public Function B() As Integer
        Pos += 1
        Return Daten(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Daten, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Daten, Pos - 4)
    End Function

    Public Function Bytes(Anzahl As Integer) As Byte()
        Dim Teil(Anzahl - 1) As Byte
        Buffer.BlockCopy(Daten, Pos, Teil, 0, Anzahl)
        Pos += Anzahl
        Return Teil
    End Function

    ''' <summary>UCS-2 text of the given number of characters.</summary>
    Public Function Text(Zeichen As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(Zeichen * 2))
    End Function

    ''' <summary>UCS-2 text at an offset with a length in characters (LOGIN7), Pos unchanged.</summary>
    Public Function TextBei(Offset As Integer, Zeichen As Integer) As String
        Return Encoding.Unicode.GetString(Daten, Offset, Zeichen * 2)
    End Function
End Class
