Imports System.Security.Cryptography

Public Class LicenceTests
	Private Shared ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName

	''' <summary>A key of the test's own, not the product's, so no licence signed with it can pass.</summary>
	Private Shared ReadOnly TestKey As RSAParameters = New RSACryptoServiceProvider(1024).ExportParameters(True)

	Private Shared Function Written(name As String, content As String) As String
		Dim file As String = IO.Path.Combine(Folder, name)
		IO.File.WriteAllText(file, content)
		Return file
	End Function

	<Fact>
	Public Sub IssuedLicencesAreWrittenAndReadBack()
		Dim file As String = IO.Path.Combine(Folder, "eval.xml")
		Assert.True(New Licence(TestKey, Licence.eKind.Evaluation, #1/2/2026#, #3/4/2027#, "Kunde GmbH", 7).writeToFile(file))
		With New Licence(file)
			Assert.Equal(Licence.eKind.Evaluation, .Kind)
			Assert.Equal("Kunde GmbH", .Customer)
			Assert.Equal(7, .SEVersion)
			Assert.Equal(#1/2/2026#, .Start)
			Assert.Equal(#3/4/2027#, .end)
		End With

		Dim full As New Licence(TestKey, Licence.eKind.Full, #1/2/2026#, #3/4/2027#, "Voll AG", 2)
		Assert.DoesNotContain("begin", full.GetXMLRepresentation)
		Assert.True(full.writeToFile(file))
		With New Licence(file)
			Assert.Equal(Licence.eKind.Full, .Kind)
			Assert.Equal("Voll AG", .Customer)
			Assert.Equal(DateTime.MinValue, .Start)
		End With

		Assert.False(full.writeToFile(IO.Path.Combine(Folder, "fehlt", "full.xml")))
	End Sub

	<Fact>
	Public Sub VerifyLicenceRefusesBadFilesAndForeignSignatures()
		Dim xml As String = New Licence(TestKey, Licence.eKind.Full, Nothing, Nothing, "Fremd", 3).GetXMLRepresentation
		' Read in full, then refused: under Mono the placeholder key makes the check throw.
		Dim accepted As Boolean = False
		Record.Exception(Sub() accepted = Licence.VerifyLicence(Written("foreign.xml", xml), 3, True))
		Assert.False(accepted)
		Assert.Equal("Fremd", Licence.d.Customer)
		Assert.Equal(3, Licence.d.SEVersion)

		' A file without a signature clears the cached licence, so the missing file finds none.
		Assert.False(Licence.VerifyLicence(Written("plain.xml", "<Licence Version=""4"" kind=""1"" />"), 3, True))
		Assert.False(Licence.VerifyLicence(IO.Path.Combine(Folder, "missing.xml"), 3, True))
		Assert.Null(Licence.d)
		Assert.False(Licence.VerifyLicence(Written("v5.xml", xml.Replace("Version=""4""", "Version=""5""")), 3, True))
	End Sub
End Class
