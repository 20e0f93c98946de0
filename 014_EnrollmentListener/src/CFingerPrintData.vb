''' <summary>
''' Splits a CBEFF fingerprint record into the signed part and the signature block. Also extracts
''' the FASC-N, validity dates and signer certificate.
''' </summary>
Public Class CFingerPrintData

	Private _CBEFF_Data As Byte()
	Private _CBEFF_SignatureBlock As Byte()

	'
	' Parsed values from _CBEFF_Data
	'
	Private _FASCN As String
	Private _Certificate As Security.Cryptography.X509Certificates.X509Certificate2
	Private _ValidityPeriodEnd As Date
	Private _ValidityPeriodStart As Date

	Public Property ValidityPeriodStart As Date
		Get
			Return _ValidityPeriodStart
		End Get
		Set(value As Date)
			_ValidityPeriodStart = value
		End Set
	End Property

	Public Property ValidityPeriodEnd As Date
		Get
			Return _ValidityPeriodEnd
		End Get
		Set(value As Date)
			_ValidityPeriodEnd = value
		End Set
	End Property

	Public Property FASCN As String
		Get
			Return _FASCN
		End Get
		Set(value As String)
			_FASCN = value
		End Set
	End Property

	Public Property Certificate As Security.Cryptography.X509Certificates.X509Certificate2
		Get
			Return _Certificate
		End Get
		Set(value As Security.Cryptography.X509Certificates.X509Certificate2)
			_Certificate = value
		End Set
	End Property

	Public Property SignedData As Byte()
		Get
			Return _CBEFF_Data
		End Get
		Set(value As Byte())
			_CBEFF_Data = value
		End Set
	End Property

	Public Property Signature As Byte()
		Get
			Return _CBEFF_SignatureBlock
		End Get
		Set(value As Byte())
			_CBEFF_SignatureBlock = value
		End Set
	End Property

	Public Function IsValidDate() As Boolean
		' Both bounds are exclusive and compared with local Now. Without parsed data, the default
		' end date makes this False.
		If _ValidityPeriodStart < Now And _ValidityPeriodEnd > Now Then
			Return True
		Else
			Return False
		End If
	End Function
	'
	' CBEFF 2.0 Format
	'
	' PH: 5 Bytes
	'		2 Bytes Signature
	'		1 Byte  Version
	'		4 Bytes Length
	'	SBH: 12 Bytes
	'   BDB: 71 Bytes
	'       1 Byte: BDB Format Owner
	'       1 Byte: BDB Format Type
	'       8 Bytes: Validity Period (Start, End)
	'       1 Byte: Reserved for Future Use
	'       2 Bytes: BIP ID Group
	'       25 Bytes: FASCN
	'       32 Bytes: FIPS 201 BioAPI Product ID
	'		1 Byte: CBEFF Patron ID
	'       1 Byte: CBEFF Patron Header Version
	' SB: 2 Bytes
	Public Sub ProcessData(ByVal data As Byte())
		Try
			Dim CBEFF_LenghData As Integer = 0
			Dim CBEFF_LenghSig As Integer = 0
			' Data length is 4 big-endian bytes at offset 2, signature length 2 bytes at offset 6.
			' Hex parsing turns a top-bit value negative, e.g. FFFFFFFF gives -1, which the check
			' below rejects.
			CBEFF_LenghData = getLength(data, 2, 4)
			CBEFF_LenghSig = getLength(data, 6, 2)

			' 88L keeps the sum in Long so it cannot overflow. Example: data length 300 and
			' signature 2000 need at least 2388 bytes; the signature starts at 388.
			If CBEFF_LenghData < 0 OrElse CBEFF_LenghSig < 0 OrElse 88L + CBEFF_LenghData + CBEFF_LenghSig > data.Length Then
				Throw New ArgumentException("CBEFF lengths exceed the size of the data buffer")
			End If

			ReDim _CBEFF_Data(88 + CBEFF_LenghData - 1)
			ReDim _CBEFF_SignatureBlock(CBEFF_LenghSig - 1)

			Buffer.BlockCopy(data, 0, _CBEFF_Data, 0, 88 + CBEFF_LenghData)
			Buffer.BlockCopy(data, 88 + CBEFF_LenghData, _CBEFF_SignatureBlock, 0, CBEFF_LenghSig)

			Dim b(24) As Byte
			' 25 FASC-N bytes at offset 59 become a 50-character hex string.
			Buffer.BlockCopy(data, 59, b, 0, 25)
			_FASCN = MyGlobals.getHexString(b)

			b = New Byte(7) {}
			' b is reused: start date at offset 20, end date at offset 28, 8 bytes each.
			Buffer.BlockCopy(data, 20, b, 0, 8)
			_ValidityPeriodStart = MyGlobals.HexStringToDate(b)
			Buffer.BlockCopy(data, 28, b, 0, 8)
			_ValidityPeriodEnd = MyGlobals.HexStringToDate(b)

			Log(String.Format("Fasc-N: {0}", _FASCN), enLogLevels.logDEBUG, 1)
			Log(String.Format("In validity period={2}, Period Range: {0} to {1}", _ValidityPeriodStart.ToString, _ValidityPeriodEnd.ToString, IsValidDate()), enLogLevels.logDEBUG, 1)

			Dim signed As New Security.Cryptography.Pkcs.SignedCms
			signed.Decode(Signature)

			' Kept unchanged unless the signature carries exactly one certificate.
			If signed.Certificates.Count = 1 Then
				_Certificate = signed.Certificates(0)
			End If

		Catch ex As Exception
			' Errors are logged and rethrown. Fields assigned before the failure keep their new
			' values.
			MyGlobals.WriteToLog("An exception occured in ProcessData: " & ex.Message, True)
			Throw
		End Try

	End Sub

	''' <summary>
	''' Big-endian hex join, e.g. bytes 01 2C give 300.
	''' </summary>
	Private Function getLength(ByVal data As Byte(), ByVal offset As Integer, ByVal length As Integer) As Integer
		Dim tmp As String = ""
		For i = 0 To length - 1
			tmp += data(offset + i).ToString("X2")
		Next

		Return Integer.Parse(tmp, System.Globalization.NumberStyles.HexNumber)
	End Function

End Class
