Imports System.Security.Cryptography

Module Program
	Sub Main()
		' Passing True allows Cancel, which returns Nothing; VB's & treats Nothing as an empty
		' string, so the line still prints.
		Dim name As String = InputBox.EingabeText("Your name:", True, "Example")
		Console.WriteLine("Name: " & name)
		Dim kind As String = InputBox.AuswahlListe("Licence kind:", True, New List(Of String) From {"Evaluation", "Full"})
		Console.WriteLine("Kind: " & kind)
		Dim folder As String = InputBox.InputPath("Folder for the licence:", True, DefaultValue:=Environment.CurrentDirectory)
		Console.WriteLine("Folder: " & folder)
		Dim file As String = InputBox.InputFileName("Any file:", True)
		Console.WriteLine("File: " & file)

		' The key pair is new on each run and includes the private part; any choice but "Full", a
		' cancelled one included, gives an Evaluation licence valid for 30 days from today.
		Dim licence As New Licence(New RSACryptoServiceProvider(2048).ExportParameters(True),
			If(kind = "Full", Licence.eKind.Full, Licence.eKind.Evaluation), Today, Today.AddDays(30), name, 1)
		Dim licenceFile As String = IO.Path.Combine(folder, "licence.xml")
		' writeToFile reports a failed write, such as to a missing folder, as False.
		Console.WriteLine("Written to " & licenceFile & ": " & licence.writeToFile(licenceFile))
		Try
			Console.WriteLine("Licence accepted: " & Licence.VerifyLicence(licenceFile, 1, True))
		Catch ex As Exception
			Console.WriteLine("Licence refused: " & ex.Message)
		End Try
		If Licence.d IsNot Nothing Then Console.WriteLine("Read back: " & Licence.d.Customer & ", " & Licence.d.Kind.ToString)
	End Sub
End Module
