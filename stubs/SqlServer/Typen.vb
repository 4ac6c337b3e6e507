' Stand-in SQL Server (stubs/SqlServer): types shared by the TDS layer (clsTds*) and the instance
' that runs the statements (clsInstanz). Not part of the program; see README.

''' <summary>The column types the stand-in sends: nvarchar, int, float, datetime.</summary>
Public Enum eSpaltentyp
    Text
    Ganzzahl
    Gleitkomma
    Datum
End Enum

Public Class clsSpalte
    Public Property Name As String = ""
    Public Property Typ As eSpaltentyp = eSpaltentyp.Text

    Public Sub New(Name As String, Typ As eSpaltentyp)
        Me.Name = Name
        Me.Typ = Typ
    End Sub
End Class

''' <summary>One result set. A value of Nothing or DBNull in a row is sent as NULL.</summary>
Public Class clsErgebnismenge
    Public ReadOnly Property Spalten As New List(Of clsSpalte)
    Public ReadOnly Property Zeilen As New List(Of Object())
End Class

''' <summary>The answer to one batch or RPC: its result sets in order, and the row count of the
''' last statement that changed rows (-1 when none did).</summary>
Public Class clsAntwort
    Public ReadOnly Property Mengen As New List(Of clsErgebnismenge)
    Public Property BetroffeneZeilen As Integer = -1
End Class

''' <summary>An error the stand-in reports to the client as an ERROR token (state 1).</summary>
Public Class clsSqlFehler
    Inherits Exception

    Public ReadOnly Property Nummer As Integer
    Public ReadOnly Property Klasse As Byte

    Public Sub New(Nummer As Integer, Klasse As Byte, Text As String)
        MyBase.New(Text)
        Me.Nummer = Nummer
        Me.Klasse = Klasse
    End Sub
End Class

''' <summary>One live client connection, filled by the TDS layer from LOGIN7.</summary>
Public Class clsSitzung
    Public Property Id As Integer
    Public Property Anmeldename As String = ""
    ''' <summary>The database of the login (ENVCHANGE after login).</summary>
    Public Property Datenbank As String = "master"
    Public Property Rechnername As String = ""
    Public Property Programmname As String = ""
    Public Property ProzessId As Integer
    ''' <summary>Set by the TDS layer: closes this connection (KILL, ROLLBACK IMMEDIATE).</summary>
    Public Property Trennen As Action = Nothing
End Class
