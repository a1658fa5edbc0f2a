' Creates, signs, loads and checks a licence that is stored as an XML signature. The signed object
' of that signature holds a Licence element with a version, kind, customer, SEVersion and, for
' evaluations, begin and end dates. The signing constructor builds that element and signs it with
' an RSA private key; the file constructor loads a signed file and reads the same fields back.
' VerifyLicence caches one loaded licence in a shared field. Verify checks that licence's
' signature against GetLicencePublicKey and then checks its dates and version number.
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml

Public Class Licence

	''' <summary>
	''' The licence last loaded by VerifyLicence, or Nothing if none has been loaded or loading
	''' failed.
	''' </summary>
	Public Shared ReadOnly Property d() As Licence
		Get
			Return _currentLicence
		End Get
	End Property

	Enum eKind As Integer
		Evaluation
		Full
	End Enum

	''' <summary>
	''' Serves as the id of the signed object, the reference URI and the XML namespace, so changing
	''' it makes existing licence files unreadable.
	''' </summary>
	Public Const ProgID As String = "Hintergrd"
	''' <summary>
	''' When loading, a file whose Version attribute differs from this is rejected.
	''' </summary>
	Private Const LicenceVersion As String = "4"

	Private _EvaluationBegin as DateTime
	Private _EvaluationEnd As DateTime
	Private _Kind As eKind
	Private _Customer As String
	Private _SEVersion As Integer

	Private _XMLDocument As XmlDocument

	Private Shared ObjectXmlID As String = ProgID
	Private Shared XmlNamespace As String = ProgID

	Private Shared _currentLicence As Licence = Nothing

	''' <summary>
	''' If the file is missing, a previously cached licence stays in place, while a load error
	''' clears it; the result is True only when Verify returns 0.
	''' </summary>
	Public Shared Function VerifyLicence(FileName As String, SEVersion As Integer, reRead As Boolean) As Boolean
		If _currentLicence Is Nothing OrElse reRead Then
			Try
				If IO.File.Exists(FileName) Then
					_currentLicence = New Licence(FileName)
				End If
			Catch ex As Exception
				_currentLicence = Nothing
			End Try
		End If
		Return _currentLicence IsNot Nothing AndAlso _currentLicence.Verify(SEVersion) = 0
	End Function

	Public ReadOnly Property Start As DateTime
		Get
			Return _EvaluationBegin
		End Get
	End Property

	Public ReadOnly Property [end] As DateTime
		Get
			Return _EvaluationEnd
		End Get
	End Property

	Public ReadOnly Property Kind() As eKind
		Get
			Return _Kind
		End Get
	End Property

	Public ReadOnly Property Customer() As String
		Get
			Return _Customer
		End Get
	End Property

	Public ReadOnly Property SEVersion() As Integer
		Get
			Return _SEVersion
		End Get
	End Property

	Public Sub New(Filename As String)
		Dim _xmlDoc As New XmlDocument
		_xmlDoc.PreserveWhitespace = True
		_xmlDoc.XmlResolver = Nothing
		' Resolvers are turned off on both the document and the reader, so no external resources
		' are fetched during loading.
		Dim reader As New XmlTextReader(Filename)
		reader.XmlResolver = Nothing
		_xmlDoc.Load(reader)
		reader.Close()

		Dim xmlSignatureList As XmlNodeList 
		xmlSignatureList = _xmlDoc.GetElementsByTagName("Signature")

        Dim SignedXml As New System.Security.Cryptography.Xml.SignedXml
		' Only the first Signature element is used; for a file with none, LoadXml receives Nothing
		' and the constructor throws.
		SignedXml.LoadXml(xmlSignatureList(0))

		_XMLDocument = new XmlDocument
		_XMLDocument.PreserveWhitespace = True
		' Copies the signature into a fresh document, so isSignatureOK checks exactly this element
		' and GetIdElement can find the object by its Id.
		_XMLDocument.AppendChild(_XMLDocument.ImportNode(SignedXml.GetXml, True))

		' The first child of the object with Id ObjectXmlID is the Licence element.
		Dim XmlData As XmlElement = SignedXml.GetIdElement(_XMLDocument, ObjectXmlID).FirstChild
		If XmlData.GetAttribute("Version").Equals(LicenceVersion) = False Then
			Throw New Exception("Ungültige Version der Lizenz-Datei.")
		End If

        ' The kind is stored as a number, for example "1" for Full; a non-numeric value or one
        ' above 255 throws.
        _Kind = Byte.Parse(XmlData.GetAttribute("kind"))

		' Only evaluation licences carry dates; every other kind gets DateTime.MinValue for both.
		If _Kind = eKind.Evaluation Then
			_EvaluationBegin = ReadDateNode(XmlData.GetElementsByTagName("begin")(0))
			_EvaluationEnd = ReadDateNode(XmlData.GetElementsByTagName("end")(0))
		Else
			_EvaluationBegin = DateTime.MinValue
			_EvaluationEnd = DateTime.MinValue
		End If
        _Customer = XmlData.GetAttribute("customer")
        Try
			' A missing or non-numeric SEVersion gives 0, which then fails any Verify call that
			' requires a version above 0.
			If Int32.TryParse(XmlData.GetAttribute("SEVersion"), _SEVersion) = False Then
				_SEVersion = 0
			End If
		Catch ex As Exception
			_SEVersion = 0
		End Try
	End Sub


	''' <summary>
	''' The key must contain the private parts; the signed result is kept only in _XMLDocument, for
	''' writeToFile or GetXMLRepresentation.
	''' </summary>
	Public Sub New(PrivateKey As RSAParameters, Kind As eKind, EvaluationBegin As DateTime,EvaluationEnd As DateTime, Customer As String, SEVersion As Integer)
		_Kind = Kind
		_EvaluationBegin = EvaluationBegin
		_EvaluationEnd = EvaluationEnd
		_Customer = Customer
		_SEVersion = SEVersion

		Dim Document As New XmlDocument

		Dim LicenceNode As XmlElement = Document.CreateNode(XmlNodeType.Element, "Licence", XmlNamespace)
		LicenceNode.SetAttribute("Version", LicenceVersion)
		Select Case Kind
			Case eKind.Full
				' The enum is written as its number, which the file constructor reads back with
				' Byte.Parse.
				LicenceNode.SetAttribute("kind", _Kind)
			Case eKind.Evaluation
				LicenceNode.SetAttribute("kind", _Kind)
				LicenceNode.AppendChild(CreateDateNode(Document, "begin", _EvaluationBegin))
				LicenceNode.AppendChild(CreateDateNode(Document, "end", _EvaluationEnd))
		End Select
		LicenceNode.SetAttribute("customer", _Customer)
		LicenceNode.SetAttribute("SEVersion", _SEVersion)

		Document.AppendChild(LicenceNode)

		Dim SignedXml As New SignedXml
		Dim rsaKey As RSA = RSA.Create
		rsaKey.ImportParameters(PrivateKey)
		SignedXml.SigningKey = rsaKey

		Dim ObjectXml As New System.Security.Cryptography.Xml.DataObject
		' The Licence element becomes the content of the signed object, and the reference "#" &
		' ProgID points at it, so the signature covers exactly that element.
		ObjectXml.Data = Document.ChildNodes
		ObjectXml.Id = ObjectXmlID

		SignedXml.AddObject(ObjectXml)

		Dim Reference As New System.Security.Cryptography.Xml.Reference
		Reference.Uri = "#" & ProgID
		SignedXml.AddReference(Reference)
		SignedXml.ComputeSignature()

		Dim XmlSigned As XmlElement = SignedXml.GetXml
		_XMLDocument = new XmlDocument
		_XMLDocument.AppendChild(_XMLDocument.ImportNode(XmlSigned, True))
	End Sub

	''' <summary>
	''' Dates are kept as separate year, month and day attributes, so any time of day is lost and
	''' the date reads back as midnight.
	''' </summary>
	Private Shared Function ReadDateNode(element As XmlElement) As DateTime
		Dim year As Integer = Integer.Parse(element.GetAttribute("year"))
		Dim month As Integer = Integer.Parse(element.GetAttribute("month"))
		Dim day As Integer = Integer.Parse(element.GetAttribute("day"))
		Return New Date(year, month, day)
	End Function

	Private Shared Function CreateDateNode(document As XmlDocument, Name As String, Value As DateTime) As XmlNode
		Dim Node As XmlElement = document.CreateNode(XmlNodeType.Element, Name, XmlNamespace)
		Node.SetAttribute("year", Value.Year.ToString)
		Node.SetAttribute("month", Value.Month.ToString)
		Node.SetAttribute("day", Value.Day.ToString)
		Return Node
	End Function

	Public Function GetXMLRepresentation() As String
		Return _XMLDocument.OuterXml
	End Function

	''' <summary>
	''' Checks the signature against the built-in public key, supplied as KeyInfo, rather than
	''' against any key carried in the file.
	''' </summary>
	Private Function isSignatureOK( ) As Boolean
		Dim xmlSignature As New SignedXml
		xmlSignature.LoadXml(_XMLDocument.DocumentElement)

		Dim rsaKey As RSA = RSA.Create
		rsaKey.ImportParameters(GetLicencePublicKey)

		xmlSignature.KeyInfo = New KeyInfo()
		xmlSignature.KeyInfo.AddClause(New RSAKeyValue(rsaKey))

		Return xmlSignature.CheckSignature
	End Function

	''' <summary>
	''' Returns 0 if the licence is usable, 1 for a bad signature, 2 if an evaluation has ended or
	''' SEVersion is below the required one, and 3 before an evaluation begins; the version check
	''' runs after the date check and overrides its result.
	''' </summary>
	Public Function Verify(SEVersion As Integer) As Integer
		Dim result As Integer = 0

		If isSignatureOK() Then
			Select Case _Kind
				Case eKind.Evaluation
					If _EvaluationBegin < Now Then
						If Now < _EvaluationEnd Then
							If (_EvaluationEnd - Now).Days < 30 Then
								result = 0
							Else
								result = 0
							End If
						Else
							result = 2
						End If
					Else
						result = 3
					End If
				Case Else
					result = 0
				End Select
			If _SEVersion < SEVersion Then result = 2
		Else
			result = 1
		End If
		Return result
	End Function

	Public Function writeToFile(PathAndName As String) as Boolean
		' UTF8Encoding(false) writes no byte order mark.
		Dim UTF8 As System.Text.Encoding = new System.Text.UTF8Encoding(false)
        Dim fs As IO.StreamWriter
		Try
			fs = New IO.StreamWriter(PathAndName, false, UTF8)
			fs.Write(GetXMLRepresentation)
			fs.Close
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

End Class
