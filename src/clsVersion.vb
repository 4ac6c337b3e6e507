Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

Public Class clsVersion
	''' <summary>
	''' Gibt die Version des Umzugsassistenten zurück (aus den Assembly-Eigenschaften des Assistenten)
	''' </summary>
	Public Shared ReadOnly Property AssistentVersion() As String
		Get
			Try
				Dim Assembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
				Dim VersionAttribut = CType(Attribute.GetCustomAttribute(Assembly, GetType(AssemblyFileVersionAttribute)), AssemblyFileVersionAttribute)
				If VersionAttribut IsNot Nothing AndAlso Not String.IsNullOrEmpty(VersionAttribut.Version) Then
					Return VersionAttribut.Version
				End If
				' Used when the file version attribute is missing or empty.
				Return Assembly.GetName().Version.ToString()
			Catch ex As Exception
				Return ""
			End Try
		End Get
	End Property

	''' <summary>
	''' Ermittelt die Version der MultiBaseCS-Installation im Programmordner
	''' </summary>
	Public Shared Function MultiBaseCSVersion() As String
		Try
			Dim Ordner As String = Path.GetDirectoryName(Application.ExecutablePath)

			' The wildcard also matches other files, so the regex narrows it. The first match in
			' enumeration order wins.
			For Each Pfad In Directory.GetFiles(Ordner, "MultiBaseCS*.exe")
				If IstAnwendung(Path.GetFileName(Pfad)) Then
					Dim Info As FileVersionInfo = FileVersionInfo.GetVersionInfo(Pfad)
					' A major part of 0 is taken as no usable version, so the next file is tried.
					' Only major.minor.build is returned.
					If Info.FileMajorPart > 0 Then
						Return Info.FileMajorPart & "." & Info.FileMinorPart & "." & Info.FileBuildPart
					End If
				End If
			Next

			Return VersionAusIni(Ordner)
		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Prüft ob ein exe-Dateiname zu einer MultiBaseCS-Anwendung passt
	''' </summary>
	''' <param name="Dateiname">Nur der Dateiname ohne Pfad</param>
	Private Shared Function IstAnwendung(Dateiname As String) As Boolean
		Return Regex.IsMatch(Dateiname, "^MultiBaseCS5?(Home|Pro|Server|BirdBase)?(X64)?\.exe$", RegexOptions.IgnoreCase)
	End Function


	''' <summary>
	''' Liest die Version aus einer Version.ini im Installationsordner aus.
	''' Wird als Notlösung genutzt, falls die Version nicht aus der Anwendung gelesen werden konnte.
	''' </summary>
	Private Shared Function VersionAusIni(Ordner As String) As String
		Dim Pfad As String = Path.Combine(Ordner, "Version.ini")
		Dim Assembly As String = ""
		Dim Build As String = ""

		If Not File.Exists(Pfad) Then Return ""

		For Each Zeile In File.ReadAllLines(Pfad)
			Dim Eintrag = Zeile.Trim()

			' A later matching line overwrites an earlier value.
			If Eintrag.StartsWith("AssemblyVersion", StringComparison.OrdinalIgnoreCase) AndAlso Eintrag.Contains("=") Then
				Assembly = Eintrag.Substring(Eintrag.IndexOf("="c) + 1).Trim()
			ElseIf Eintrag.StartsWith("Build", StringComparison.OrdinalIgnoreCase) AndAlso Eintrag.Contains("=") Then
				Build = Eintrag.Substring(Eintrag.IndexOf("="c) + 1).Trim()
			End If
		Next

		' Empty parts are dropped at the edges. For example, "5.3." and "1234" give "5.3.1234", a
		' missing Build gives "5.3", and a file with neither key gives "".
		Return (Assembly.TrimEnd("."c) & "." & Build).Trim("."c)
	End Function

End Class
