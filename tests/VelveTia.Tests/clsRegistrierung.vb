Imports Microsoft.Win32

' The tests set PUBLIC and write the program's registry key, both shared by the whole process, so
' one test class runs at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Keeps the program's registry key as a test found it: Dispose puts back the values of
''' Settings and Settings\Actions (clsEinstellungen) and removes the keys the test created.</summary>
Friend Class clsRegistrierung
    Implements IDisposable

    Public Shared ReadOnly Settings As String = CStr(GetType(clsEinstellungen).GetField("SchluesselSettings",
        Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
    ' The first key on the path to Settings\Actions that was missing, and the values of those before it.
    Private ReadOnly _Fehlend As String
    Private ReadOnly _Werte As New Dictionary(Of String, Dictionary(Of String, Object))

    Public Sub New()
        Dim Pfad As String = Nothing
        For Each Teil As String In (Settings & "\Actions").Split("\"c)
            Pfad = If(Pfad Is Nothing, Teil, Pfad & "\" & Teil)
            Using Schluessel As RegistryKey = Registry.CurrentUser.OpenSubKey(Pfad)
                If Schluessel Is Nothing Then
                    _Fehlend = Pfad
                    Exit For
                End If
                _Werte(Pfad) = Schluessel.GetValueNames.ToDictionary(Function(Name) Name, Function(Name) Schluessel.GetValue(Name))
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Fehlend IsNot Nothing Then Registry.CurrentUser.DeleteSubKeyTree(_Fehlend, False)
        For Each Pfad As String In {Settings, Settings & "\Actions"}.Where(AddressOf _Werte.ContainsKey)
            Using Schluessel As RegistryKey = Registry.CurrentUser.OpenSubKey(Pfad, True)
                For Each Name As String In Schluessel.GetValueNames
                    Schluessel.DeleteValue(Name)
                Next
                For Each Wert In _Werte(Pfad)
                    Schluessel.SetValue(Wert.Key, Wert.Value)
                Next
            End Using
        Next
    End Sub

End Class
