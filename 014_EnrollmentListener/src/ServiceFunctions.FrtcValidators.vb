Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text.RegularExpressions
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Environment

Partial Friend Class ServiceFunctions


#Region "FRTC - Funcs & Subs"

    Private Function FRTC_SignatureInvalidValidator(content As Byte(), signature As Byte(), ByRef signingCert As X509Certificate2, ByRef strMessage As String) As Boolean
        Try
            Dim signerInfoErrorMessage = ""

            ' Prepare to read the Signed-Data
            Dim contentInfoSignature As New ContentInfo(content)

            ' Recreate the detached CMS (SignedCms) object from the content and the signature
            Dim signedDataSig As New SignedCms(contentInfoSignature, True)

            ' Decode it
            signedDataSig.Decode(signature)

            MyGlobals.Log("content  =" & getHexString(content), MyGlobals.enLogLevels.logDEBUG, 1)
            MyGlobals.Log("signature=" & getHexString(signature), MyGlobals.enLogLevels.logDEBUG, 1)

            ' Display the signed attributes
            If signedDataSig.SignerInfos(0).SignedAttributes.Count > 0 Then
                Dim attribEnumerator As CryptographicAttributeObjectEnumerator = _
                                signedDataSig.SignerInfos(0).SignedAttributes.GetEnumerator()
                While attribEnumerator.MoveNext()
                    Dim attribute As CryptographicAttributeObject = attribEnumerator.Current
                    Dim asnEnumerator As AsnEncodedDataEnumerator = _
                    attribute.Values.GetEnumerator()
                    While asnEnumerator.MoveNext()
                        Dim asnData As AsnEncodedData = asnEnumerator.Current
                        MyGlobals.Log(String.Format("Signature Signed Attribute:  Name={0}    Oid={1}    Value={2}", attribute.Oid.FriendlyName, attribute.Oid.Value, asnData.Format(False)), MyGlobals.enLogLevels.logDEBUG, 2)
                    End While
                End While
            End If
            MyGlobals.Log("signedData.Certificates.Count= " & signedDataSig.Certificates.Count, MyGlobals.enLogLevels.logDEBUG, 1)
            If signedDataSig.Certificates.Count = 1 Then
                MyGlobals.Log("Setting signing certificate to certificate found in the signed data signature", MyGlobals.enLogLevels.logDEBUG, 1)
                signingCert = signedDataSig.Certificates(0)
            Else
                MyGlobals.Log("SignatureInvalidValidator signedData does not contain a certificate, using certificate in CHUID for signing", MyGlobals.enLogLevels.logDEBUG, 1)
            End If
            MyGlobals.Log("RawCert=" & getHexString(signingCert.GetRawCertData()), MyGlobals.enLogLevels.logDEBUG, 1)

            Try
                ' Check if BC can handle the signature encoding
                Dim myBouncyCastle = New CBouncyCastle()

                ' For PSS signatures use BouncyCastle
                If myBouncyCastle.GetSignatureEncryptionAlgOid(signature, signerInfoErrorMessage) = "1.2.840.113549.1.1.10" Then
                    MyGlobals.Log("Verifying with BouncyCastle for PSS", MyGlobals.enLogLevels.logDEBUG, 1)
                    Dim bcIsValid = myBouncyCastle.VerifySignatureViaBouncyCastle(content, signature, signingCert, signerInfoErrorMessage)
                    If Not bcIsValid Then strMessage = signerInfoErrorMessage
                    MyGlobals.Log("BouncyCastle signature check valid=" & CType(bcIsValid, String), MyGlobals.enLogLevels.logDEBUG, 1)
                    Return bcIsValid
                End If

                ' Catch any exception
            Catch ex As Exception
                strMessage = "Failed to validate signature using PSS: " & ex.Message
                MyGlobals.Log("Error using PSS: " & ex.Message, MyGlobals.enLogLevels.logDEBUG, 1)
                Return False
            End Try

            Dim extEnumerator As X509ExtensionEnumerator = signingCert.Extensions.GetEnumerator()
            While extEnumerator.MoveNext()
                Dim ext As X509Extension = extEnumerator.Current
                Dim newAsndData As New AsnEncodedData(ext.Oid, ext.RawData)
                MyGlobals.Log(String.Format("Signing Certificate Extension data:  Name=[{0}]    Oid=[{1}]    data=[{2}]", ext.Oid.FriendlyName, ext.Oid.Value, newAsndData.Format(False)), MyGlobals.enLogLevels.logDEBUG, 2)
            End While

            ' Use .NET verify if BC cannot handle
            Try
                MyGlobals.Log("Using Microsoft verify method", MyGlobals.enLogLevels.logDEBUG, 1)
                MyGlobals.Log("Is content detached?=" & signedDataSig.Detached, MyGlobals.enLogLevels.logDEBUG, 1)
                signedDataSig.SignerInfos(0).CheckSignature(New X509Certificate2Collection(signingCert), True)
                MyGlobals.Log("Microsoft signature check valid=True", MyGlobals.enLogLevels.logDEBUG, 1)
                Return True
            Catch ex As Exception
                Dim m = ex.Message
                If InStr(m, "-1073700864") > 0 Then
                    m = "Invalid Signature"
                End If
                strMessage = strMessage & "Could not verify signature: " & m
                MyGlobals.Log("Microsoft signature check valid=" & strMessage, MyGlobals.enLogLevels.logDEBUG, 1)
            End Try
        Catch ex As Exception
            strMessage = strMessage & "General Signature Invalid Exception: " & ex.Message
        End Try

        Return False
    End Function

    Private Function FRTC_SignatureInvalidValidatorWithoutContent(signature As Byte(), ByRef signingCert As X509Certificate2, ByRef strMessage As String) As Boolean
        Try
            Dim signerInfoErrorMessage = ""
            Dim signedMessageDigest = ""
            Dim objSha256 = New SHA256Cng()
            Dim contentInfoHash As Byte()
            Dim messageDigest As String = ""

            ' Recreate the CMS (SignedCms) object from the signature
            Dim signedDataSig As New SignedCms

            ' Decode it
            signedDataSig.Decode(signature)

            MyGlobals.Log("content  =" & getHexString(signedDataSig.ContentInfo.Content), MyGlobals.enLogLevels.logDEBUG, 1)
            MyGlobals.Log("signature=" & getHexString(signature), MyGlobals.enLogLevels.logDEBUG, 1)

            ' Display the signed attributes
            If signedDataSig.SignerInfos(0).SignedAttributes.Count > 0 Then
                Dim attribEnumerator As CryptographicAttributeObjectEnumerator = _
                    signedDataSig.SignerInfos(0).SignedAttributes.GetEnumerator()
                While attribEnumerator.MoveNext()
                    Dim attribute As CryptographicAttributeObject = attribEnumerator.Current
                    Dim asnEnumerator As AsnEncodedDataEnumerator = attribute.Values.GetEnumerator()
                    While asnEnumerator.MoveNext()
                        Dim asnData As AsnEncodedData = asnEnumerator.Current
                        MyGlobals.Log(String.Format("Signature Signed Attribute:  Name={0}    Oid={1}    Value={2}", attribute.Oid.FriendlyName, attribute.Oid.Value, asnData.Format(False)), MyGlobals.enLogLevels.logDEBUG, 2)
                        If attribute.Oid.Value = "1.2.840.113549.1.9.4" Then
                            ' message digest
                            signedMessageDigest = CleanStringToHexOnly(asnData.Format(False))
                            If Left(signedMessageDigest, 2) = "04" Then
                                signedMessageDigest = Mid(signedMessageDigest, 5)
                                MyGlobals.Log("Using Message Digest=" & signedMessageDigest, MyGlobals.enLogLevels.logDEBUG, 1)
                            End If
                        End If
                    End While
                End While
            End If
            MyGlobals.Log("SignedData.Certificates.Count= " & signedDataSig.Certificates.Count, MyGlobals.enLogLevels.logDEBUG, 1)
            If signedDataSig.Certificates.Count = 1 Then
                MyGlobals.Log("Setting signing certificate to certificate found in the signed data signature", MyGlobals.enLogLevels.logDEBUG, 1)
                signingCert = signedDataSig.Certificates(0)
            Else
                MyGlobals.Log("SignatureInvalidValidator signedData does not contain a certificate, using certificate in CHUID for signing", MyGlobals.enLogLevels.logDEBUG, 1)

            End If
            MyGlobals.Log("Cert Used for Verification=" & getHexString(signingCert.GetRawCertData()), MyGlobals.enLogLevels.logDEBUG, 1)

            Try
                Dim myBouncyCastle = New CBouncyCastle()

                ' For PSS signatures use BouncyCastle
                If myBouncyCastle.GetSignatureEncryptionAlgOid(signature, signerInfoErrorMessage) = "1.2.840.113549.1.1.10" Then
                    MyGlobals.Log("Check signing using BouncyCastle", MyGlobals.enLogLevels.logDEBUG, 1)
                    Dim bcIsValid = myBouncyCastle.VerifySecurityObjectViaBouncyCastle(signature, signingCert, signerInfoErrorMessage)
                    If Not bcIsValid Then strMessage = signerInfoErrorMessage
                    MyGlobals.Log("BouncyCastle signature verified: " & CType(bcIsValid, String), MyGlobals.enLogLevels.logDEBUG, 1)
                    Return bcIsValid
                End If

                ' Catch any exception
            Catch ex As Exception
                strMessage = "Failed to validate signature using PSS: " & ex.Message
                MyGlobals.Log("Error using PSS: " & ex.Message, MyGlobals.enLogLevels.logDEBUG, 1)
                Return False
            End Try

            Dim extEnumerator As X509ExtensionEnumerator = signingCert.Extensions.GetEnumerator()
            While extEnumerator.MoveNext()
                Dim ext As X509Extension = extEnumerator.Current
                Dim newAsndData As New AsnEncodedData(ext.Oid, ext.RawData)
                MyGlobals.Log(String.Format("Signing Certificate Extension data:  Name=[{0}]    Oid=[{1}]    data=[{2}]", ext.Oid.FriendlyName, ext.Oid.Value, newAsndData.Format(False)), MyGlobals.enLogLevels.logDEBUG, 2)
            End While

            Try
                MyGlobals.Log("Using Microsoft verify method", MyGlobals.enLogLevels.logDEBUG, 1)
                MyGlobals.Log("Content is detached=" & signedDataSig.Detached, MyGlobals.enLogLevels.logDEBUG, 1)
                MyGlobals.Log("Content=" & getHexString(signedDataSig.ContentInfo.Content), MyGlobals.enLogLevels.logDEBUG, 1)

                contentInfoHash = objSha256.ComputeHash(signedDataSig.ContentInfo.Content)
                messageDigest = getHexString(contentInfoHash)
                MyGlobals.Log("MS Computed SHA256 hash of content=" & messageDigest, MyGlobals.enLogLevels.logDEBUG, 2)
                If messageDigest = signedMessageDigest Then
                    MyGlobals.Log("Computed and Embedded hashes match.", MyGlobals.enLogLevels.logDEBUG, 1)
                Else
                    MyGlobals.Log("Computed and Embedded hashes do not match.", MyGlobals.enLogLevels.logDEBUG, 1)
                End If

                signedDataSig.SignerInfos(0).CheckSignature(New X509Certificate2Collection(signingCert), True)
                MyGlobals.Log("Microsoft signature valid=True", MyGlobals.enLogLevels.logDEBUG, 1)
                Return True
            Catch ex As Exception
                Dim m = ex.Message
                If InStr(m, "-1073700864") > 0 Then m = "Invalid Signature"
                strMessage = strMessage & "Could not verify signature: " & m
                MyGlobals.Log("Microsoft verify method returned: " & strMessage, MyGlobals.enLogLevels.logDEBUG, 1)
            End Try
        Catch ex As Exception
            strMessage = strMessage & "General Signature Invalid Exception: " & ex.Message
        End Try

        Return False
    End Function

    Private Function FRTC_CHUIDExpiryValidator(chuid As CCHUID, ByRef strMessage As String) As Boolean
        ' Ensures that the CHUID is current
        ' chuid represents the data from the CHUID and has been pre-parsed

        Dim dtChuid As DateTime
        Try
            dtChuid = DateTime.Parse(Left(chuid.Expiration, 4) & "-" & Mid(chuid.Expiration, 5, 2) & "-" & Mid(chuid.Expiration, 7, 2))
        Catch ex As Exception
            strMessage = strMessage & "The CHUID expiration date could not be determined. Error=" & ex.Message
            Return False
        End Try
        MyGlobals.Log(String.Format("CHUIDExpiryValidator  chuidRaw={0}  chuidConverted={1}  CurrentDateTime={2}", chuid.Expiration, dtChuid.ToString(), Now.ToString()), MyGlobals.enLogLevels.logDEBUG, 1)
        If DateTime.Compare(dtChuid, Now().Date) < 0 Then
            strMessage = strMessage & "This card is invalid (expired CHUID)"
            Return False
        End If

        Return True
    End Function

    Private Function FRTC_ChuidToCertValidator(certPIV As X509Certificate2, certCAC As X509Certificate2, chuid As CCHUID, photo As CFacialImageData, finger As CFingerPrintData, ByRef strMessage As String) As Boolean

        Dim strPivID As String = ""
        Dim strCakID As String = ""
        Dim strChuidID As String = ""
        Dim strPhotoID As String = ""
        Dim strFingerID As String = ""

        Try
            Dim stType As String = "FASC-N"
            strPivID = UCase(GetFascnHexFromCert(certPIV))
            strCakID = UCase(GetFascnHexFromCert(certCAC))
            strChuidID = UCase(chuid.FASCNHexString)
            strPhotoID = GetFascnOrUuidFromSignature(photo.Signature, stType)
            strFingerID = GetFascnOrUuidFromSignature(finger.Signature, stType)
            If UUIDTest(stType, strChuidID, strPivID, strCakID, strPhotoID, strFingerID, strMessage) Then
                ' FASC-N is good, so validate
                m_IsPIV = True
                Return True
            End If

            ' Try UUID
            stType = "Uuid"
            strPivID = UCase(GetUuidFromCert(certPIV))
            strCakID = UCase(GetUuidFromCert(certCAC))
            strChuidID = UCase(CleanStringToHexOnly(chuid.GUID))
            strPhotoID = GetFascnOrUuidFromSignature(photo.Signature, stType)
            strFingerID = GetFascnOrUuidFromSignature(finger.Signature, stType)

            If UUIDTest(stType, strChuidID, strPivID, strCakID, strPhotoID, strFingerID, strMessage) Then
                m_UUID = strChuidID
                m_IsPIV = False
                Return True
            End If

            Return False
        Catch ex As Exception
            strMessage = strMessage & "General Error in ChuidToCertValidator: strPivId=" & strPivID & "  Error:" & ex.Message
        End Try

        Return False

    End Function

    Private Function UUIDTest(ByVal stTag As String, ByVal stChuidID As String, ByVal stPivId As String, ByVal stCacId As String,
                              ByVal stPhotoId As String, ByVal stFingerId As String,
                              ByRef strMessage As String) As Boolean

        MyGlobals.Log(String.Format("UuidConsistency Results:  IdType={0}", stTag), MyGlobals.enLogLevels.logDEBUG, 1)
        MyGlobals.Log(String.Format("CHUID  : {0}", stChuidID), MyGlobals.enLogLevels.logDEBUG, 2)
        MyGlobals.Log(String.Format("PIV    : {0}", stPivId), MyGlobals.enLogLevels.logDEBUG, 2)
        MyGlobals.Log(String.Format("CAK    : {0}", stCacId), MyGlobals.enLogLevels.logDEBUG, 2)
        MyGlobals.Log(String.Format("PHOTO  : {0}", stPhotoId), MyGlobals.enLogLevels.logDEBUG, 2)
        MyGlobals.Log(String.Format("FINGER : {0}", stFingerId), MyGlobals.enLogLevels.logDEBUG, 2)

        If stPivId <> stChuidID Then
            strMessage = strMessage & "The " & stTag & " in the PIV cert does not match the " & stTag & " in the CHUID"
            Return False
        End If
        If stCacId <> stChuidID Then
            strMessage = strMessage & "The " & stTag & " in the CAK cert does not match the " & stTag & " in the CHUID"
            Return False
        End If
        If stPhotoId <> stChuidID Then
            strMessage = strMessage & "The " & stTag & " in the PHOTO OBJECT does not match the " & stTag & " in the CHUID"
            Return False
        End If
        If stFingerId <> stChuidID Then
            strMessage = strMessage & "The " & stTag & " in the FINGER OBJECT does not match the " & stTag & " in the CHUID"
            Return False
        End If
        Return True
    End Function

    Private Function FRTC_CertExpiryAfterChuidExpiryValidator(x509 As X509Certificate2, chuid As CCHUID, ByRef strMessage As String) As Boolean
        ' Ensures that the certificate expires after the CHUID does
        ' x509 represents a valid PIV Card Certificate
        Dim dtChuid As DateTime
        Try
            dtChuid = DateTime.Parse(Left(chuid.Expiration, 4) & "-" & Mid(chuid.Expiration, 5, 2) & "-" & Mid(chuid.Expiration, 7, 2))
        Catch ex As Exception
            strMessage = strMessage & "The CHUID expiration date could not be determined. Error=" & ex.Message
            Return False
        End Try

        MyGlobals.Log(String.Format("CertExpiryAfterChuidExpiryValidator  chuidRaw={0}  chuidConverted={1}  certExpireAfter={2}", chuid.Expiration, dtChuid.ToString(), x509.NotAfter.ToShortDateString), MyGlobals.enLogLevels.logDEBUG, 1)
        If CDate(x509.NotAfter.ToShortDateString) > dtChuid Then
            strMessage = strMessage & "The PKI-AUTH certificate expires after the CHUID expiration date"
            Return False
        End If

        Return True
    End Function

    Private Function FRTC_CertExpiryValidator(x509 As X509Certificate2, ByRef strMessage As String) As Boolean
        ' Ensures that the certificate is current
        ' x509 represents a valid PIV Card Certificate
        MyGlobals.Log("CertExpiry=" & x509.NotAfter.ToShortDateString(), MyGlobals.enLogLevels.logDEBUG, 1)
        If CDate(x509.NotAfter.ToShortDateString()) < CDate(Now.ToShortDateString()) Then
            strMessage = strMessage & "The certificate expires after the current date.  CertDate=" & x509.NotAfter.ToShortDateString() & "   CurrentDate=" & Now.ToShortDateString()
            Return False
        End If
        Return True
    End Function

    Private Function GetFascnHexFromCert(cert As X509Certificate2) As String
        Dim fascn As String = ""
        Dim myCertExt = ""
        Dim myStr = ""

        Try
            Dim ext_enumerator As _
                X509ExtensionEnumerator = _
                cert.Extensions().GetEnumerator()
            While ext_enumerator.MoveNext()
                Dim ext As X509Extension = ext_enumerator.Current

                Dim new_asnd_data As New AsnEncodedData(ext.Oid, ext.RawData)
                myCertExt = new_asnd_data.Format(False)
                myStr = CleanStringToHexOnly(myCertExt)
                ' Look for the first SAN sub data item which should be FASCN
                Dim i As Integer = InStr(myStr, "2168401101366") + 13
                If i - 13 = 0 Then i = InStr(myStr, "1361412913866") + 13
                If i - 13 = 0 Then i = InStr(myStr, "0419")
                If i > 0 Then
                    fascn = Mid(myStr, i)
                    If Len(fascn) < 54 Then Exit While
                    fascn = Mid(fascn, 5, 50)
                    Exit While
                End If
            End While
        Catch ex As Exception
            MyGlobals.Log("Error in GetFascnHexFromCert: " & ex.Message, MyGlobals.enLogLevels.logERROR, 1)
        End Try
        Return UCase(fascn)
    End Function
    Private Function GetUuidFromCert(cert As X509Certificate2) As String
        Dim uuid As String = ""
        Dim myCertExt As String = ""

        Try
            Dim ext_enumerator As _
                X509ExtensionEnumerator = _
                cert.Extensions().GetEnumerator()
            While ext_enumerator.MoveNext()
                Dim ext As X509Extension = ext_enumerator.Current

                Dim new_asnd_data As New AsnEncodedData(ext.Oid, ext.RawData)
                myCertExt = new_asnd_data.Format(False)
                ' Look for the first SAN sub data item which should be the URI item containing the UUID
                Dim i As Integer
                i = InStr(myCertExt, "uuid")
                If i > 0 Then
                    uuid = Mid(myCertExt, i + Len("uuid"))
                    ' now strip everything that is not hex character
                    uuid = CleanStringToHexOnly(uuid)
                    Exit While
                End If
            End While
        Catch ex As Exception
            MyGlobals.Log("Error in GetUuidFromCert: " & ex.Message, MyGlobals.enLogLevels.logERROR, 1)
        End Try
        Return UCase(uuid)
    End Function


    ''' <summary>
    ''' Extracts the PIV or UUID that is embedded in the biometric object
    ''' This requires extracting data directly from the signature
    ''' </summary>
    ''' <param name="bSignature">A byte array holding the signature</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Private Function GetFascnOrUuidFromSignature(bSignature As Byte(), sType As String) As String
        Dim signedDataSig As New SignedCms()
        Dim id As String = ""

        signedDataSig.Decode(bSignature)
        If signedDataSig.SignerInfos(0).SignedAttributes.Count > 0 Then
            Dim attribEnumerator As CryptographicAttributeObjectEnumerator = _
                            signedDataSig.SignerInfos(0).SignedAttributes.GetEnumerator()
            While attribEnumerator.MoveNext()
                Dim attribute As CryptographicAttributeObject = attribEnumerator.Current
                If (attribute.Oid.Value = "1.3.6.1.1.16.4") Or (attribute.Oid.Value = "2.16.840.1.101.3.6.6") Or (attribute.Oid.Value = "1.3.6.1.4.1.29138.6.6") Then
                    ' This attibute holds the FASC-N
                    Dim asnEnumerator As AsnEncodedDataEnumerator = _
                        attribute.Values.GetEnumerator()
                    While asnEnumerator.MoveNext()
                        Dim asnData As AsnEncodedData = asnEnumerator.Current
                        id = CleanStringToHexOnly(asnData.Format(False))
                        id = ParseUUID(id)
                        If sType = "Uuid" And attribute.Oid.Value = "1.3.6.1.1.16.4" Then Return id.ToUpper()
                        If sType = "FASC-N" And attribute.Oid.Value = "2.16.840.1.101.3.6.6" Then Return id.ToUpper()
                    End While
                End If
            End While
        End If
        Return id.ToUpper()
    End Function

    Private Function ParseUUID(ByVal uuid As String) As String
        MyGlobals.Log("ParseUUID: Input=" & uuid, MyGlobals.enLogLevels.logDEBUG, 3)

        ' x.501-2016 spec allows for $13, $04tt and $tt tag/length formats before UUID value
        ' where tag=$04 and tt= the number of bytes that make up the uuid

        ' the test for tag=04 and tt=number of bytes is the the most robust and also handles cases where $13 or $04 precedes the UUID
        If uuid.Substring(0, 1) = "4" Then
            If Integer.Parse(uuid.Substring(1, 2), System.Globalization.NumberStyles.HexNumber) = (uuid.Length - 3) / 2 Then
                Return uuid.Substring(3)
            Else
                Return uuid
            End If
        ElseIf uuid.Substring(0, 2) = "04" Then
            If Integer.Parse(uuid.Substring(2, 2), System.Globalization.NumberStyles.HexNumber) = (uuid.Length - 4) / 2 Then
                Return uuid.Substring(4)
            Else
                Return uuid
            End If
        Else
            Return uuid
        End If
    End Function


    Private Function GetOcspUrlFromCert(cert As X509Certificate2) As String
        Dim ocspUrl As String = ""
        Dim myCertExt = ""
        Try
            Dim ext_enumerator As X509ExtensionEnumerator = cert.Extensions().GetEnumerator()
            While ext_enumerator.MoveNext()
                Dim ext As X509Extension = ext_enumerator.Current

                Dim new_asnd_data As New AsnEncodedData(ext.Oid, ext.RawData)
                myCertExt = new_asnd_data.Format(False)
                ' Look for the AuthorityInfoAccess extension
                If InStr(myCertExt, "1.3.6.1.5.5.7.48.1") > 0 Then
                    ' Parse this data for the ocsp url
                    Dim s = Split(Split(Mid(myCertExt, InStr(myCertExt, "1.3.6.1.5.5.7.48.1")), ",")(1), "=")
                    ocspUrl = s(UBound(s))
                    Exit While
                End If
            End While
            MyGlobals.Log("GetOcspUrlFromCert returned: " & ocspUrl, MyGlobals.enLogLevels.logDEBUG, 1)
        Catch ex As Exception
            MyGlobals.Log("Error in GetOcspUrlFromCert: " & ex.Message, MyGlobals.enLogLevels.logERROR, 0)
        End Try
        Return ocspUrl
    End Function


    Public Function CleanStringToHexOnly(strData As String) As String
        Dim strTemp = ""
        Dim i As Integer = 0
        Dim oneChar As String
        For i = 1 To Len(strData)
            oneChar = Mid(strData, i, 1)
            If (Asc(oneChar) >= Asc("0") And Asc(oneChar) <= Asc("9")) Or _
               (Asc(oneChar) >= Asc("a") And Asc(oneChar) <= Asc("f")) Or _
               (Asc(oneChar) >= Asc("A") And Asc(oneChar) <= Asc("F")) Then
                strTemp = strTemp & UCase(oneChar)
            End If
        Next
        Return strTemp
    End Function
    Public Function getHexString(ByVal arr() As Byte) As String
        Dim sb As New System.Text.StringBuilder(arr.Length * 2)
        For Each b As Byte In arr
            sb.AppendFormat("{0:X2}", b)
        Next
        Return sb.ToString()
    End Function

    Public Function os2ip(ByVal S As String) As Numerics.BigInteger
        Return Numerics.BigInteger.Parse(S, Globalization.NumberStyles.None)
    End Function

    Private Function getFrtcOptionText(ByVal sOption As Boolean) As String
        If sOption Then
            Return "Validate"
        Else
            Return "Ignore"
        End If
    End Function


#End Region

End Class
