Imports System.Text

''' <summary>
''' Same CBEFF layout as the fingerprint record, but for the facial image. It has no validity check
''' of its own.
''' </summary>
Public Class CFacialImageData

	Private _CBEFF_Data As Byte()
	Private _CBEFF_SignatureBlock As Byte()

	'
	' Parsed values from _CBEFF_Data
	'
	Private _FASCN As String
	Private _Certificate As Security.Cryptography.X509Certificates.X509Certificate2
	Private _ValidityPeriodStart As Date
	Private _ValidityPeriodEnd As Date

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
			' 4-byte data length at offset 2, 2-byte signature length at offset 6. Parsed top-bit
			' values come out negative and are rejected below.
			CBEFF_LenghData = getLength(data, 2, 4)
			CBEFF_LenghSig = getLength(data, 6, 2)

			' The signed part is the 88-byte prefix plus the data length, and the signature
			' follows directly. Long arithmetic avoids Integer overflow.
			If CBEFF_LenghData < 0 OrElse CBEFF_LenghSig < 0 OrElse 88L + CBEFF_LenghData + CBEFF_LenghSig > data.Length Then
				Throw New ArgumentException("CBEFF lengths exceed the size of the data buffer")
			End If

			ReDim _CBEFF_Data(88 + CBEFF_LenghData - 1)
			ReDim _CBEFF_SignatureBlock(CBEFF_LenghSig - 1)

			Buffer.BlockCopy(data, 0, _CBEFF_Data, 0, 88 + CBEFF_LenghData)
			Buffer.BlockCopy(data, 88 + CBEFF_LenghData, _CBEFF_SignatureBlock, 0, CBEFF_LenghSig)

			Dim b(24) As Byte
			' FASC-N: 25 bytes at offset 59, formatted by this class's own getHexString.
			Buffer.BlockCopy(data, 59, b, 0, 25)
			_FASCN = getHexString(b)

			b = New Byte(7) {}
			' Dates are assigned through the properties: start at offset 20, end at offset 28.
			Buffer.BlockCopy(data, 20, b, 0, 8)
			ValidityPeriodStart = MyGlobals.HexStringToDate(b)
			Buffer.BlockCopy(data, 28, b, 0, 8)
			ValidityPeriodEnd = MyGlobals.HexStringToDate(b)

			Dim signed As New Security.Cryptography.Pkcs.SignedCms
			signed.Decode(Signature)

			' With zero or several certificates, the previous value is kept.
			If signed.Certificates.Count = 1 Then
				_Certificate = signed.Certificates(0)
			End If

		Catch ex As Exception
			' Logged and rethrown. Fields set before the failure keep their new values.
			MyGlobals.WriteToLog("An exception occured in ProcessData: " & ex.Message, True)
			Throw
		End Try

	End Sub

	Private Function getLength(ByVal data As Byte(), ByVal offset As Integer, ByVal length As Integer) As Integer
		Dim tmp As String = ""
		For i = 0 To length - 1
			tmp += data(offset + i).ToString("X2")
		Next

		Return Integer.Parse(tmp, System.Globalization.NumberStyles.HexNumber)
	End Function

	Public Function getHexString(ByVal arr As Byte()) As String
		Dim hex As New StringBuilder(arr.Length * 2)
		For Each b In arr
			hex.AppendFormat("{0:X2}", b)
		Next
		Return hex.ToString()
	End Function
End Class
