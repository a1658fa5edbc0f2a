''' <summary>
''' Maps numeric ids to user-interface texts read from a file named after the current language in a
''' given folder, and stores the chosen language per user in the registry. Setting Language reloads
''' the table and records the choice. late returns a loaded text or the caller's default. It also
''' appends each unknown id with its default to the language file, so the file gains a line to
''' translate.
''' </summary>
Public Class TranslationClass
    Private _List As New Dictionary(Of Integer, String) ' id, Default-Text
    Private _Path As String
    Const QuoteChar As Char = ControlChars.Quote
    Private neueZeile As String = Environment.NewLine
Private _Language As String = ""

Private _Company As String
Private _AppName As String

Sub New(path As String, Optional AppName As String = "", Optional Company As String = "BraleVo")
_Path = path
_AppName = AppName
_Company = Company

Dim tmp As String
Try
' CreateSubKey opens the key or creates it; any registry error falls back to "de".
Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & _Company & "\" & _AppName)
	tmp = key.GetValue("Language", "de").ToString
End Using
Catch ex As Exception
tmp = "de"
End Try

Language = tmp
End Sub

Public Property Language() As String
Get
Return _Language
End Get
Set(value As String)
' Setting the same language again does nothing; if the file is missing, the new name is kept but
' the old texts remain and the choice is not saved.
If value.Equals(_Language) Then Return
_Language = value
Dim f As String = _Path & "\" & _Language & ".txt"
If IO.File.Exists(f) = False Then Return

Using r As New IO.StreamReader(f)
	Dim s As String = Nothing
	_List.Clear()

	Do
		s = r.ReadLine
		' Comparing with Nothing also matches an empty line; Continue Do goes to the Loop Until
		' test, which ends the loop at end of file.
		If s = Nothing Then Continue Do
		If s.Length = 0 Then Continue Do
		If s.StartsWith("#") Then Continue Do

		' A line such as 14, "Ok" gives id 14 and the text between the first quote after the comma
		' and the last character of the trimmed line, here Ok.
		Dim p As Integer = s.IndexOf(",")
		If p = -1 Then Continue Do ' keine gültige Zeile
		Dim id As Integer
		If Integer.TryParse(s.Substring(0, p), id) = False Then Continue Do
		p = s.IndexOf(QuoteChar, p + 1)
		Dim v As String = s.TrimEnd.Substring(p + 1)
		Try
			' For a duplicate id the first text is kept; the failed add is only written to the
			' debug output.
			_List.Add(id, v.Substring(0, v.Length - 1))
		Catch ex As Exception
			Debug.WriteLine(Now & ": " & id.ToString & " " & v.Substring(0, v.Length - 1))
		End Try
	Loop Until s Is Nothing
End Using

            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & _Company & "\" & _AppName)
                key.SetValue("Language", value)
            End Using
End Set
End Property

Public Function late(id As Integer, [default] As String) As String
If _List.ContainsKey(id) Then Return _List(id)
' An unknown id is added to the table, so later calls find it there, and it is appended to the
' language file in the same id, "text" format; with no language set, only the default is returned.
If _Language.Length > 0 Then
            _List.Add(id, [default])
            Dim f As String = _Path & "\" & _Language & ".txt"
            My.Computer.FileSystem.WriteAllText(f, id & ", " & QuoteChar & [default] & QuoteChar & neueZeile, True)
End If
Return [default]
End Function
End Class
