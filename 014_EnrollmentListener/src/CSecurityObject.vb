Imports System.Text

'
' Reference: TX 201 – Signed and Activated Form Factors, Section 2.2.1 Printing and Personalization of a Password Credential – PIV Only 
'
''' <summary>
''' Splits a base64 TLV security object into the BA payload, BB signature block and FE byte.
''' </summary>
Public Class CSecurityObject

	Private _BA As Byte()
	Private _BB As Byte()
	Private _FE As Byte

	' Specs use BER-TLV tags
	Private Const BER_TLV_TAG As Byte = &H53
	Private Const BA_TAG As Byte = &HBA
	Private Const BB_TAG As Byte = &HBB
	Private Const FE_TAG As Byte = &HFE
	Private Const XTRA_LARGE_TAG As Byte = &H82

	Public Property Signature As Byte()
		Get
			Return _BB
		End Get
		Set(value As Byte())
			_BB = value
		End Set
	End Property




	'
	' Returns base64 encoded password SecurityObject
	'   - BA bytes contain data in a signed Secure Object i.e. Buffer containing hash of unsigned Password
	'   - BB bytes contain the signature block of a signed Secure Object i.e. signed CMS message
	'   - FE bytes contain binary time (TX 201 indicates should be BinaryTime-6)
	'
	'
	' Example data
	'<PasswordData>
	' DIM-6 sent on 6/26/2018 2:22:32 PM (represented in sign message 6/26/2018 8:22:32 PM) 130 bytes from the DIM                                                   15 bytes from the DIM signature including signing time
	'   <UnsignedBuffer>UwSCACUwKwYJYIZIAWUDBAICBSAeHAAtAG8AaQBkAC4AMgAuADYAMAAuADEALgAzAC4ANgAuADEALgA0AC4AMQAuADYAMwAzADcALgAyAC4AMgAuADQ=</UnsignedBuffer>
	'   <SecurityObject>U3eCASmgggENMIIBCTAMBgMqAwQFAAUABAgdjkPS6U9X0wAAMIGcMAwGAyoDBAICBSAljZH9B+fKt4PWoqSarvO0QTMzgwagfbcleLK0CgvFJy4MIbfcFOqS875VoyksIVat2L5FmIKiOwsjgVnSZ28ZDABBhom/RShOv5DL8W7alRijtMBdsRowBgYqAwQCAQodNwR1MwF2BgxQQVNTV09SRC1JRDEGDFBBU1NXT1JELVNUMRChid0CBQAF+3T39jBtAAwNKy4yLjYwLjEuMy42AQ0rLjIuNjAuMS40LjEuNjMzNwIBAzYAAAA8oIIFhzCCAyEwggIJAgkA6qbyT1dR6/QwDQYJKoZIhvcNAQELBQAwOTE3MDUGA1UEAwwuVEV4aW5TUEF4ZFVvSXRaVkQzdld4YWFZeTgxS2xncUFabXRQb2xuWVZLcmcwHhcNMTcwNTI1MTIyNjEzWhcNMjQwMzEyMTIyNjEzWjA5MTcwNQYDVQQDDC5URXhpblNQQXhkVW9JdFpWRDN2V3hhYVl5ODFLbGdxQVptdFBvbG5ZVktyZzCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEA08Cs3FbsmZkcg2hDIMuPGkW57jm1SqDS8Qtm2scNLeKddOcs03X77bGwk4Kpl2fypxV6LqX/dasc26IB0BmwAd0UVbCHy2qsXiMPjTVJgdk+u/EzAsgSHRyu7hNpYlmWNWVYc/C3nfC4GMgroGGfN0jrN0Y4XrwzSl5iV6cXuWUCAwEAATANBgkqhkiG9w0BAQsFAAOCAQEAftQdz2zJqVUak934P0QL3ZQYHBPoOsYSjYgdRXf0DHJnF6YrU6nUdvhTFEBRL3hyYIIzSmuH6HEjaKjCExoOTtdU1yt1bhWervGmrVnOB67f3o9yz0Iy8bnjX7uAVCRz8JXALbabmkJHcwN2XI0Gs2LAOghp/N8fAZDv6npN3T6WwEjxQoH3X49OJevG8hDF3VGs5g2XVQQtIPW+xNL7YcFmi1j9l8iac6W6gJ/Fhgfi3ViK1bbEUKnXnQrBaarvc87Ev4wCLnh5Py1GvhiFZ3YTQ/W8jKOHR7JS++4G4XBNzRd9t/jl70S38EHcESgfZqoF2BLxJv1yfk0UBYU7DA==</SecurityObject>
	'  <FE>CwXMAQA=</FE>
	'</PasswordData>
	Public Function ProcessSecurityObject(ByVal strBase64SO As String, ByRef strMessage As String) As Boolean
		Dim bRet As Boolean = False
		Try
			Dim SO As Byte() = Convert.FromBase64String(strBase64SO)


			Log("Security Object TLV data=" & getHexString(SO), enLogLevels.logDEBUG, 1)
			Dim len As Integer = 0
			Dim idx As Integer = 0

			' An empty buffer throws on SO(0), and the catch returns False.
			Do
				Select Case SO(idx)
					' For the outer tag only the length is consumed. idx then points at the first
					' inner tag, so the loop walks into the nested content.
					Case BER_TLV_TAG
						idx += 1
						len = getResponseLength(SO, idx)
					Case BA_TAG
						idx += 1
						len = getResponseLength(SO, idx)
						' A length of zero gives an empty array.
						ReDim _BA(len - 1)
						Buffer.BlockCopy(SO, idx, _BA, 0, len)
						Log("BA=" & getHexString(_BA), enLogLevels.logDEBUG, 2)
						idx = idx + len
					Case BB_TAG
						idx += 1
						len = getResponseLength(SO, idx)
						ReDim _BB(len - 1)
						Buffer.BlockCopy(SO, idx, _BB, 0, len)
						Log("BB=" & getHexString(_BB), enLogLevels.logDEBUG, 2)
						idx = idx + len
					' FE is read as a single value byte with no length field.
					Case FE_TAG
						idx += 1
						_FE = SO(idx)
						Log("FE=" & _FE.ToString, enLogLevels.logDEBUG, 2)
						idx += 1

						' Only reaching FE sets the result, so an object without FE returns False.
						bRet = True
					Case Else
						idx += 1
						len = getResponseLength(SO, idx)
						idx = idx + len
				End Select
			Loop While idx < SO.Length

		Catch ex As Exception
			' strMessage is set only on an exception. A False result without one leaves it as
			' passed in.
			strMessage = "Could not validate Security Object structure:" & ex.Message
			bRet = False
		End Try

		Return bRet
	End Function


	Private Function getResponseLength(ByVal data As Byte(), ByRef offSet As Integer) As Integer
		Dim length As Integer

		' A first byte of &H82 means two big-endian length bytes follow. Example: 82 01 29 gives
		' &H0129 = 297, and offSet advances by 3.
		If data(offSet) = XTRA_LARGE_TAG Then
			Dim tmpstr As String = data(offSet + 1).ToString("X2") + data(offSet + 2).ToString("X2")
			offSet += 3
			length = Integer.Parse(tmpstr, System.Globalization.NumberStyles.HexNumber)

		ElseIf data(offSet) = &H81 Then
			' A first byte of &H81 means one length byte follows, and offSet advances by 2.
			length = data(offSet + 1)
			offSet += 2

		Else
			' Short form: the single byte is the length, and offSet advances by 1.
			Dim tmpstr As String = data(offSet).ToString("X2")
			offSet += 1
			length = Integer.Parse(tmpstr, System.Globalization.NumberStyles.HexNumber)

		End If

		Return length
	End Function

	''' <summary>
	''' Two uppercase hex digits per byte, e.g. {&amp;H0A, &amp;HFF} gives "0AFF".
	''' </summary>
	Public Function getHexString(ByVal arr As Byte()) As String
		Dim hex As New StringBuilder(arr.Length * 2)
		For Each b In arr
			hex.AppendFormat("{0:X2}", b)
		Next
		Return hex.ToString()
	End Function
End Class
