Imports Microsoft.Win32

Public Class TranslationClassTests
	Private Const AppName As String = "HintergrdTests"
	''' <summary>
	''' xUnit builds a new instance for each test, so every test writes into its own temporary
	''' folder.
	''' </summary>
	Private ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName

	''' <summary>
	''' Removing the stored settings, without failing when none exist, resets the language.
	''' </summary>
	Public Sub New()
		' Each test starts in the default language, "de".
		Registry.CurrentUser.DeleteSubKeyTree("Software\BraleVo\" & AppName, False)
		' The lines include a comment, a blank line, a repeated id and a line without a comma, and
		' the tests expect the first 14 to win.
		IO.File.WriteAllLines(IO.Path.Combine(Folder, "en.txt"), {"# English", "14, ""OK""", "", "15, ""Cancel""", "14, ""Twice""", "no comma"})
	End Sub

	<Fact>
	Public Sub LanguageLoadsTheTextsOnBothSidesOfABlankLine()
		Dim t As New TranslationClass(Folder, AppName)
		t.Language = "en"
		Assert.Equal("OK", t.late(14, "Ok"))
		Assert.Equal("Cancel", t.late(15, "Abbrechen"))
	End Sub

	<Fact>
	Public Sub UnknownIdsAreAppendedToTheLanguageFile()
		Dim t As New TranslationClass(Folder, AppName)
		Assert.Equal("Neu", t.late(99, "Neu"))
		Assert.Equal("Neu", t.late(99, "Neu"))
		' The id is asked for twice but appended once, into de.txt for the default language.
		Assert.Equal("99, ""Neu""" & Environment.NewLine, IO.File.ReadAllText(IO.Path.Combine(Folder, "de.txt")))
	End Sub

	<Fact>
	Public Sub ASwitchIsStoredOnlyWhenTheLanguageHasAFile()
		Dim t As New TranslationClass(Folder, AppName)
		t.Language = "en"
		Assert.Equal("en", New TranslationClass(Folder, AppName).Language)

		' fr has no file, so the texts and the stored language stay English.
		t.Language = "fr"
		Assert.Equal("OK", t.late(14, "Ok"))
		Assert.Equal("en", New TranslationClass(Folder, AppName).Language)
	End Sub
End Class
