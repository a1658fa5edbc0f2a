' Supplies the public RSA key, holding only the exponent and modulus, that Licence.isSignatureOK
' uses to check licence signatures.
Imports System.Security.Cryptography

Module PublicKey
	Friend Function GetLicencePublicKey() As RSAParameters
		Return New RSAParameters With {
		.D = Nothing,
		.DP = Nothing,
		.DQ = Nothing,
		.Exponent = {1, 0, 1},
		.InverseQ = Nothing,
		.Modulus = New Byte() {&H0}, ' Platzhalter: Modulus des öffentlichen Lizenzschlüssels
		.P = Nothing,
		.Q = Nothing
		}
    End Function
End Module
