' Runs a fixed sequence of checks over card data supplied as Base64 strings (PIV and CAK
' certificates, CHUID, facial image, fingerprint, security object) and records each outcome as a
' child element of the XML node passed in. The first six blocks decode and parse one input each
' and set a class-level flag for it. Every later check reads those flags to decide whether it can
' run or must record a "missing required data" fail, so that order must be kept. Parsed objects
' flow from the early blocks into the expiry, UUID, signature and certificate validators, and each
' validator's text result becomes the description of its node. The Boolean result is True only if
' no block set it to False; warning outcomes leave it untouched.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.XPath
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text
Imports System.Net.Dns
Imports CERTENROLLLib
Imports VelocityCertCheck
Imports System.Data.SqlClient
Imports AlveZa
Imports Org.BouncyCastle.Math
Imports EnrollmentListener.MyGlobals
Imports PAM_Sdk
Imports PAM_Sdk.PamSDK

Partial Class ServiceFunctions

#Region " Scope Level Variable Declarations "

#End Region

#Region " FRTC Checks "
    ''' <summary>
    ''' ndFRTC must belong to an XmlDocument, because OwnerDocument is used to create elements. Each
    ''' check appends its own child, so calling this twice on the same node produces duplicate
    ''' entries. The m_b flags are class fields, not locals, so their values from this call are
    ''' still set after it returns.
    ''' </summary>
    Private Function FRTC_Checks(ByVal ndFRTC As XmlNode, strPivCert As String, strCacCert As String, strChuid As String, strFacialImage As String, strSecurityObject As String, ProfileID As Long, strFingerPrintObject As String) As Boolean
        Dim pivCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        Dim cacCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        ' bReturn starts True and each fail branch clears it. Nothing sets it back to True, so a
        ' single failure anywhere makes the whole call return False.
        Dim bReturn As Boolean = True
        Dim ndReturn As XmlNode = Nothing
        Dim ndPhotoReturn As XmlNode = Nothing
        Dim ndFinger As XmlNode = Nothing
        ' The CHUID, photo and fingerprint objects are created up front so later checks can always
        ' be handed an instance, even when that input failed. Whether an instance holds parsed
        ' data is told by the matching m_b flag, not by a Nothing test.
        Dim objChuid As New CCHUID
        Dim objPhoto As New CFacialImageData
        Dim objFingerprint As New CFingerPrintData
        Dim Result_String As String = ""
        ' CertNone is built with the parameterless constructor and is not filled from any input in
        ' this method. It is handed as it stands to the signature validators and to the CHUID
        ' certificate check below.
        Dim CertNone As New System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim SecurityObject As New CSecurityObject
        Try
            Log("[RequiredDataValidator_PIV Check]", enLogLevels.logINFO, 0)
            ' An empty string records a fail. Malformed Base64 (FormatException) or bytes that are
            ' not a certificate make the constructor throw, and the Catch then records the
            ' exception message instead. In every fail path m_bPIVCert is cleared, so dependent
            ' checks report missing data rather than using pivCert.
            If strPivCert <> "" Then
                pivCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(System.Convert.FromBase64String(strPivCert))
                CreateNode(ndFRTC, "RequiredDataValidator_PIV", "pass", "PIV certificate data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_PIV))
                m_bPIVCert = True
            Else
                CreateNode(ndFRTC, "RequiredDataValidator_PIV", "fail", "No PIV certificate data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_PIV))
                bReturn = False
                m_bPIVCert = False
            End If
        Catch ex As Exception
            CreateNode(ndFRTC, "RequiredDataValidator_PIV", "fail", ex.Message, getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_PIV))
            bReturn = False
            m_bPIVCert = False
        End Try
        Try
            Log("[RequiredDataValidator_CAK Check]", enLogLevels.logINFO, 0)
            ' Same pattern for the CAK certificate. The node is named with CAK while the option
            ' key used is RequiredDataValidator_CAC.
            If strCacCert <> "" Then
                cacCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(System.Convert.FromBase64String(strCacCert))
                CreateNode(ndFRTC, "RequiredDataValidator_CAK", "pass", "CAK certificate data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_CAC))
                m_bCACCert = True
            Else
                CreateNode(ndFRTC, "RequiredDataValidator_CAK", "fail", "No CAK certificate data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_CAC))
                bReturn = False
                m_bCACCert = False
            End If
        Catch ex As Exception
            CreateNode(ndFRTC, "RequiredDataValidator_CAK", "fail", ex.Message, getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_CAC))
            bReturn = False
            m_bCACCert = False
        End Try
        Try
            Log("[RequiredDataValidator_CHUID Check]", enLogLevels.logINFO, 0)
            If strChuid <> "" Then
                ' A pass here means only that Base64 decoding and ProcessCHUID completed without
                ' throwing. The expiry, signature and UUID contents are judged by the later
                ' validators.
                objChuid.ProcessCHUID(System.Convert.FromBase64String(strChuid))
                CreateNode(ndFRTC, "RequiredDataValidator_CHUID", "pass", "CHUID data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_CHUID))
                m_bChuid = True
            Else
                CreateNode(ndFRTC, "RequiredDataValidator_CHUID", "fail", "No CHUID data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_CHUID))
                bReturn = False
                m_bChuid = False
            End If
        Catch ex As Exception
            CreateNode(ndFRTC, "RequiredDataValidator_CHUID", "fail", ex.Message, getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_CHUID))
            bReturn = False
            m_bChuid = False
        End Try
        Try
            Log("[RequiredDataValidator_PHOTO Check]", enLogLevels.logINFO, 0)
            If strFacialImage <> "" Then
                ' ProcessData fills the photo object whose Certificate, SignedData, Signature and
                ' validity period are read by the later photo checks. A throw here leaves those
                ' unread, because m_bPhoto is cleared.
                objPhoto.ProcessData(System.Convert.FromBase64String(strFacialImage))
                CreateNode(ndFRTC, "RequiredDataValidator_PHOTO", "pass", "PHOTO data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_PHOTO))
                m_bPhoto = True
            Else
                CreateNode(ndFRTC, "RequiredDataValidator_PHOTO", "fail", "No PHOTO data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_PHOTO))
                bReturn = False
                m_bPhoto = False
            End If
        Catch ex As Exception
            CreateNode(ndFRTC, "RequiredDataValidator_PHOTO", "fail", ex.Message, getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_PHOTO))
            bReturn = False
            m_bPhoto = False
        End Try
        Try
            Log("[RequiredDataValidator_FINGERPRINT Check]", enLogLevels.logINFO, 0)
            If strFingerPrintObject <> "" Then
                ' Same pattern as the photo block. The fingerprint object's Certificate,
                ' SignedData, Signature and validity period feed the fingerprint checks further
                ' down.
                objFingerprint.ProcessData(System.Convert.FromBase64String(strFingerPrintObject))
                CreateNode(ndFRTC, "RequiredDataValidator_FINGERPRINT", "pass", "FINGERPRINT data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_FingerPrint))
                m_bFingerPrint = True
            Else
                CreateNode(ndFRTC, "RequiredDataValidator_FINGERPRINT", "fail", "No FINGERPRINT data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_FingerPrint))
                bReturn = False
                m_bFingerPrint = False
            End If
        Catch ex As Exception
            CreateNode(ndFRTC, "RequiredDataValidator_FINGERPRINT", "fail", ex.Message, getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_FingerPrint))
            bReturn = False
            m_bFingerPrint = False
        End Try
        Try
            ' Unlike the other inputs, the security object string is passed to
            ' ProcessSecurityObject without Base64 decoding here, and success depends on its
            ' Boolean return. On False, Result_String carries the reason into the fail node. The
            ' log header sits inside the If, so an empty input writes no header line.
            If strSecurityObject <> "" Then
                Log("[RequiredDataValidator_SecurityObject Check]", enLogLevels.logINFO, 0)
                If SecurityObject.ProcessSecurityObject(strSecurityObject, Result_String) Then
                    CreateNode(ndFRTC, "RequiredDataValidator_SecurityObject", "pass", "Security Object data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_SecurityObject))
                    m_bSecObj = True
                Else
                    CreateNode(ndFRTC, "RequiredDataValidator_SecurityObject", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_SecurityObject))
                    bReturn = False
                    m_bSecObj = False
                End If
            Else
                CreateNode(ndFRTC, "RequiredDataValidator_SecurityObject", "fail", "No Security Object data exists", getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_SecurityObject))
                bReturn = False
                m_bSecObj = False
            End If
        Catch ex As Exception
            CreateNode(ndFRTC, "RequiredDataValidator_SecurityObject", "fail", ex.Message, getFrtcOptionText(g_FrtcOptions.RequiredDataValidator_SecurityObject))
            bReturn = False
            m_bSecObj = False
        End Try

        Log("[CertExpiryAfterChuidExpiryValidator Check]", enLogLevels.logINFO, 0)
        ' Result_String is cleared before each validator, so a message left by an earlier check
        ' cannot show up in this check's fail description.
        Result_String = ""
        ' Both the PIV certificate and the CHUID must have parsed, since the validator compares
        ' the certificate's expiry with the CHUID's. If either is missing, a fixed fail is
        ' recorded without calling the validator.
        If m_bPIVCert And m_bChuid Then
            If FRTC_CertExpiryAfterChuidExpiryValidator(pivCert, objChuid, Result_String) Then
                CreateNode(ndFRTC, "CertExpiryAfterChuidExpiryValidator", "pass", "The PKI-AUTH certificate does not expire after the CHUID expiration date", getFrtcOptionText(g_FrtcOptions.CertExpiryAfterChuidExpiryValidator))
            Else
                CreateNode(ndFRTC, "CertExpiryAfterChuidExpiryValidator", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.CertExpiryAfterChuidExpiryValidator))
                bReturn = False
            End If
        Else
            CreateNode(ndFRTC, "CertExpiryAfterChuidExpiryValidator", "fail", "Could not validate due to missing required data", getFrtcOptionText(g_FrtcOptions.CertExpiryAfterChuidExpiryValidator))
            bReturn = False
        End If
        Log("[CHUIDExpiryValidator Check]", enLogLevels.logINFO, 0)
        Result_String = ""
        ' Needs only the parsed CHUID. The validator reports through Result_String why the CHUID
        ' counts as expired or unreadable.
        If m_bChuid Then
            If FRTC_CHUIDExpiryValidator(objChuid, Result_String) Then
                CreateNode(ndFRTC, "CHUIDExpiryValidator", "pass", "The CHUID has not expired", getFrtcOptionText(g_FrtcOptions.CHUIDExpiryValidator))
            Else
                CreateNode(ndFRTC, "CHUIDExpiryValidator", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.CHUIDExpiryValidator))
                bReturn = False
            End If
        Else
            CreateNode(ndFRTC, "CHUIDExpiryValidator", "fail", "Could not validate due to missing required data", getFrtcOptionText(g_FrtcOptions.CHUIDExpiryValidator))
            bReturn = False
        End If
        Log("[ChuidToCertValidator Check (UUID Consistency)]", enLogLevels.logINFO, 0)
        Result_String = ""
        ' The gate covers the CHUID, PIV and CAK flags only. The photo and fingerprint objects are
        ' passed whatever their flags; if their data was absent or failed, they are the
        ' unprocessed instances created at the top.
        If m_bChuid And m_bPIVCert And m_bCACCert Then
            If FRTC_ChuidToCertValidator(pivCert, cacCert, objChuid, objPhoto, objFingerprint, Result_String) Then
                CreateNode(ndFRTC, "ChuidToCertValidator", "pass", "The UUIDs are consistent across PIV Cert, CAK Cert, CHUID, and PHOTO", getFrtcOptionText(g_FrtcOptions.CHUIDToCertValidator))
            Else
                CreateNode(ndFRTC, "ChuidToCertValidator", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.CHUIDToCertValidator))
                bReturn = False
            End If
        Else
            CreateNode(ndFRTC, "ChuidToCertValidator", "fail", "Could not validate due to missing required data", getFrtcOptionText(g_FrtcOptions.CHUIDToCertValidator))
            bReturn = False
        End If

        Log("[ChuidSignatureInvalidValidator Check]", enLogLevels.logINFO, 0)
        Result_String = ""
        If m_bChuid Then
            ' Passes the CHUID's signed content and issuer signature fields as parsed by
            ' ProcessCHUID, together with CertNone.
            If FRTC_SignatureInvalidValidator(objChuid.CHUIDSignature, objChuid.IssuerAsymmetricSignature, CertNone, Result_String) Then
                CreateNode(ndFRTC, "ChuidSignatureInvalidValidator", "pass", "The CHUID signature is valid", getFrtcOptionText(g_FrtcOptions.CHUIDSignatureInvalidValidator))
            Else
                CreateNode(ndFRTC, "ChuidSignatureInvalidValidator", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.CHUIDSignatureInvalidValidator))
                bReturn = False
            End If
        Else
            CreateNode(ndFRTC, "ChuidSignatureInvalidValidator", "fail", "Could not validate CHUID Signature due to missing required data", getFrtcOptionText(g_FrtcOptions.CHUIDSignatureInvalidValidator))
            bReturn = False
        End If
        Try
            Log("[ChuidCertificateValidator Check]", enLogLevels.logINFO, 0)
            If m_bChuid Then
                Dim resultcertString As String = ""
                ' bIgnore is a case-sensitive comparison of the option text with "Ignore". It only
                ' affects how a fail reported by the validator is shown, below.
                Dim bIgnore As Boolean = (getFrtcOptionText(g_FrtcOptions.CHUIDCertCheck) = "Ignore")
                ' A False return means the validation could not be completed, and resultcertString
                ' holds the reason. On True, ndReturn holds a node whose certMessageType attribute
                ' supplies the result and whose inner text supplies the description.
                If Not EngValidateCert(CertNone.GetRawCertData, ndReturn, resultcertString, ProfileID, g_FrtcOptions.CHUIDPolicy, g_FrtcOptions.CHUIDEKU) Then
                    CreateNode(ndFRTC, "ChuidCertificateValidator", "fail", resultcertString, getFrtcOptionText(g_FrtcOptions.CHUIDCertCheck))
                    bReturn = False
                Else
                    'massage resultcert string
                    Dim strResult = ndReturn.Attributes("certMessageType").InnerText
                    If strResult = "fail" And bIgnore Then
                        strResult = "warning"
                    End If
                    ' The element is built by hand with Option, Result and Description children
                    ' rather than through CreateNode, because its result and description come from
                    ' the returned node. If ndReturn lacks the certMessageType attribute, the
                    ' Attributes lookup yields Nothing, and the resulting exception lands in the
                    ' Catch. A fail downgraded to warning above still appears as fail in the log
                    ' line, which reads the attribute directly.
                    Dim ndNewClient As XmlNode = ndFRTC.OwnerDocument.CreateElement("ChuidCertificateValidator")
                    SetNodeValueInnerText(ndNewClient, "Option", getFrtcOptionText(g_FrtcOptions.CHUIDCertCheck))
                    SetNodeValueInnerText(ndNewClient, "Result", strResult)
                    SetNodeValueInnerText(ndNewClient, "Description", ndReturn.InnerText)
                    Log(String.Format("Result ChuidCertificateValidator: " & " Option=[{0}]  Result=[{1}]  Description=[{2}]", getFrtcOptionText(g_FrtcOptions.CHUIDCertCheck), ndReturn.Attributes("certMessageType").InnerText, ndReturn.InnerText), enLogLevels.logINFO, 1)
                    ndFRTC.AppendChild(ndNewClient)
                End If
            Else
                CreateNode(ndFRTC, "ChuidCertificateValidator", "fail", "Could not validate CHUID certificate due to missing required data", getFrtcOptionText(g_FrtcOptions.CHUIDCertCheck))
                bReturn = False
            End If
        Catch ex As System.Exception
            ' Exceptions from any step of this check are recorded with the text "NotSet" in the
            ' option position instead of the configured option text.
            CreateNode(ndFRTC, "ChuidCertificateValidator", "fail", ex.Message, "NotSet")
            bReturn = False
        End Try

        Try
            Log("[PhotoCertificateValidator Check]", enLogLevels.logINFO, 0)

            Dim resultcertString As String = ""
            ' When m_bPhoto is False the block is skipped and no PhotoCertificateValidator node is
            ' added; the missing photo was already reported by the data check. An absent embedded
            ' certificate counts as a pass. The policy argument is CStr(False), which is the
            ' string "False", and the EKU argument is empty.
            If m_bPhoto Then
                If objPhoto.Certificate IsNot Nothing Then
                    If Not EngValidateCert(objPhoto.Certificate.GetRawCertData, ndPhotoReturn, resultcertString, ProfileID, CStr(False), "") Then
                        CreateNode(ndFRTC, "PhotoCertificateValidator", "fail", resultcertString, getFrtcOptionText(g_FrtcOptions.PHOTOCertCheck))
                        bReturn = False
                    Else
                        Dim ndNewClient As XmlNode = ndFRTC.OwnerDocument.CreateElement("PhotoCertificateValidator")
                        SetNodeValueInnerText(ndNewClient, "Option", getFrtcOptionText(g_FrtcOptions.PHOTOCertCheck))
                        ' There is no Ignore downgrade on this path; the certMessageType value is
                        ' copied into Result unchanged.
                        SetNodeValueInnerText(ndNewClient, "Result", ndPhotoReturn.Attributes("certMessageType").InnerText)
                        SetNodeValueInnerText(ndNewClient, "Description", ndPhotoReturn.InnerText)
                        Log(String.Format("Result PhotoCertificateValidator: " & " Option=[{0}]  Result=[{1}]  Description=[{2}]", getFrtcOptionText(g_FrtcOptions.PHOTOCertCheck), ndPhotoReturn.Attributes("certMessageType").InnerText, ndPhotoReturn.InnerText), enLogLevels.logINFO, 1)
                        ndFRTC.AppendChild(ndNewClient)
                    End If
                Else
                    CreateNode(ndFRTC, "PhotoCertificateValidator", "pass", "Optional certificate in the PHOTO object not found.", getFrtcOptionText(g_FrtcOptions.PHOTOCertCheck))
                    Log("Optional certificate in the PHOTO object not found.", enLogLevels.logDEBUG, 1)
                End If
            End If
        Catch ex As System.Exception
            CreateNode(ndFRTC, "PhotoCertificateValidator", "fail", ex.Message, "NotSet")
            bReturn = False
        End Try
        Try
            Log("[FingerPrintCertificateValidator Check]", enLogLevels.logINFO, 0)

            Dim resultcertString As String = ""
            ' Mirrors the photo certificate check, including the skipped block when the
            ' fingerprint data failed and the pass for an absent certificate.
            If m_bFingerPrint Then
                If objFingerprint.Certificate IsNot Nothing Then
                    If Not EngValidateCert(objFingerprint.Certificate.GetRawCertData, ndFinger, resultcertString, ProfileID, CStr(False), "") Then
                        CreateNode(ndFRTC, "FingerPrintCertificateValidator", "fail", resultcertString, getFrtcOptionText(g_FrtcOptions.FINGERPRINTCertCheck))
                        bReturn = False
                    Else
                        Dim ndNewClient As XmlNode = ndFRTC.OwnerDocument.CreateElement("FingerPrintCertificateValidator")
                        SetNodeValueInnerText(ndNewClient, "Option", getFrtcOptionText(g_FrtcOptions.FINGERPRINTCertCheck))
                        SetNodeValueInnerText(ndNewClient, "Result", ndFinger.Attributes("certMessageType").InnerText)
                        SetNodeValueInnerText(ndNewClient, "Description", ndFinger.InnerText)
                        Log(String.Format("Result FingerPrintCertificateValidator: " & " Option=[{0}]  Result=[{1}]  Description=[{2}]", getFrtcOptionText(g_FrtcOptions.FINGERPRINTCertCheck), ndFinger.Attributes("certMessageType").InnerText, ndFinger.InnerText), enLogLevels.logINFO, 1)
                        ndFRTC.AppendChild(ndNewClient)
                    End If
                Else
                    CreateNode(ndFRTC, "FingerPrintCertificateValidator", "pass", "Optional certificate in the FINGERPRINT object not found.", getFrtcOptionText(g_FrtcOptions.FINGERPRINTCertCheck))
                    Log("Optional certificate in the FINGERPRINT object not found.", enLogLevels.logDEBUG, 1)
                End If
            End If
        Catch ex As System.Exception
            CreateNode(ndFRTC, "FingerPrintCertificateValidator", "fail", ex.Message, "NotSet")
            bReturn = False
        End Try
        Log("[SecurityObjectSignatureInvalidValidator Check]", enLogLevels.logINFO, 0)
        Result_String = ""
        ' Uses the variant without content, so only the security object's Signature is passed,
        ' together with CertNone.
        If m_bSecObj Then
            ' Runs whenever m_bSecObj is True. That is only the case above where
            ' ProcessSecurityObject returned True.
            If FRTC_SignatureInvalidValidatorWithoutContent(SecurityObject.Signature, CertNone, Result_String) Then
                CreateNode(ndFRTC, "SecurityObjectSignatureInvalidValidator", "pass", "The Security Object signature is valid", getFrtcOptionText(g_FrtcOptions.SecurityObjectSignatureInvalidValidator))
            Else
                CreateNode(ndFRTC, "SecurityObjectSignatureInvalidValidator", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.SecurityObjectSignatureInvalidValidator))
                bReturn = False
            End If
        Else
            CreateNode(ndFRTC, "SecurityObjectSignatureInvalidValidator", "fail", "Could not validate Security Object Signature due to missing required data", getFrtcOptionText(g_FrtcOptions.SecurityObjectSignatureInvalidValidator))
            bReturn = False
        End If
        Log("[PhotoSignatureInvalidValidator Check]", enLogLevels.logINFO, 0)
        Result_String = ""
        If m_bPhoto Then
            ' SignedData and Signature are the parts ProcessData split out of the facial image
            ' bytes. The validator's message becomes the fail description.
            If FRTC_SignatureInvalidValidator(objPhoto.SignedData, objPhoto.Signature, CertNone, Result_String) Then
                CreateNode(ndFRTC, "PhotoSignatureInvalidValidator", "pass", "The PHOTO signature is valid", getFrtcOptionText(g_FrtcOptions.PhotoSignatureInvalidValidator))
            Else
                CreateNode(ndFRTC, "PhotoSignatureInvalidValidator", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.PhotoSignatureInvalidValidator))
                bReturn = False
            End If
        Else
            CreateNode(ndFRTC, "PhotoSignatureInvalidValidator", "fail", "Could not validate PHOTO Signature due to missing required data", getFrtcOptionText(g_FrtcOptions.PhotoSignatureInvalidValidator))
            bReturn = False
        End If
        Log("[FingerPrintSignatureInvalidValidator Check]", enLogLevels.logINFO, 0)
        Result_String = ""
        If m_bFingerPrint Then
            ' Same signature check as for the photo, on the parts ProcessData extracted from the
            ' fingerprint bytes.
            If FRTC_SignatureInvalidValidator(objFingerprint.SignedData, objFingerprint.Signature, CertNone, Result_String) Then
                CreateNode(ndFRTC, "FingerPrintSignatureInvalidValidator", "pass", "The FINGERPRINT signature is valid", getFrtcOptionText(g_FrtcOptions.FingerPrintSignatureInvalidValidator))
            Else
                CreateNode(ndFRTC, "FingerPrintSignatureInvalidValidator", "fail", Result_String, getFrtcOptionText(g_FrtcOptions.FingerPrintSignatureInvalidValidator))
                bReturn = False
            End If
        Else
            CreateNode(ndFRTC, "FingerPrintSignatureInvalidValidator", "fail", "Could not validate FINGERPRINT Signature due to missing required data", getFrtcOptionText(g_FrtcOptions.FingerPrintSignatureInvalidValidator))
            bReturn = False
        End If

        ' These checks run only when both the CHUID and the photo parsed; otherwise no facial
        ' nodes are written at all. Their option text is the fixed value "Validate". The outcomes
        ' are only pass or warning, so they never change bReturn.
        If m_bChuid And m_bPhoto Then

            Log("[Facial Validation Checks]", enLogLevels.logINFO, 0)
            Log("CHUID Expires        :" & objChuid.Expiration, enLogLevels.logDEBUG, 1)
            Log("Facial Validity Start:" & objPhoto.ValidityPeriodStart.ToString, enLogLevels.logDEBUG, 1)
            Log("Facial Validity End  :" & objPhoto.ValidityPeriodEnd.ToString, enLogLevels.logDEBUG, 1)
            Log("Current Date         :" & DateTime.Now.ToString, enLogLevels.logDEBUG, 1)
            'comparing chuid expiration datetime to the Facial Expired datetime
            Dim ChuidExpired As DateTime = DateTime.Parse(Left(objChuid.Expiration, 4) & "-" & Mid(objChuid.Expiration, 5, 2) & "-" & Mid(objChuid.Expiration, 7, 2))
            ' The comparison is strict. A photo end of exactly 2030-12-31 00:00 against that CHUID
            ' date is a pass, while any earlier instant gives a warning. The next comparison uses
            ' local DateTime.Now in the same strict way.
            If objPhoto.ValidityPeriodEnd < ChuidExpired Then
                CreateNode(ndFRTC, "FacialExpiresBeforeChuid", "warning", "The Facial Image validity period expires before CHUID", "Validate")
            Else
                CreateNode(ndFRTC, "FacialExpiresBeforeChuid", "pass", "The Facial Image validity period does not expire before CHUID", "Validate")
            End If

            'comparing facial expiration datetimes to the Now datetime
            If objPhoto.ValidityPeriodEnd < DateTime.Now Then
                CreateNode(ndFRTC, "FacialExpiry", "warning", "The Facial Image validity period has expired", "Validate")
            Else
                CreateNode(ndFRTC, "FacialExpiry", "pass", "The Facial Image validity period is within its Validity Period", "Validate")
            End If
        End If
        ' Mirrors the facial checks for the fingerprint and also requires a parsed CHUID. Here, an
        ' expired validity period against the current time is recorded as fail rather than
        ' warning.
        If m_bChuid And m_bFingerPrint Then

            Log("[Fingerprint Validation Checks]", enLogLevels.logINFO, 0)
            Log("CHUID Expires        :" & objChuid.Expiration, enLogLevels.logDEBUG, 1)
            Log("Fingerprint Validity Start:" & objFingerprint.ValidityPeriodStart.ToString, enLogLevels.logDEBUG, 1)
            Log("Fingerprint Validity End  :" & objFingerprint.ValidityPeriodEnd.ToString, enLogLevels.logDEBUG, 1)
            Log("Current Date         :" & DateTime.Now.ToString, enLogLevels.logDEBUG, 1)
            'comparing chuid expiration datetime to the Fingerprint Expired datetime
            Dim ChuidExpired As DateTime = DateTime.Parse(Left(objChuid.Expiration, 4) & "-" & Mid(objChuid.Expiration, 5, 2) & "-" & Mid(objChuid.Expiration, 7, 2))
            If objFingerprint.ValidityPeriodEnd < ChuidExpired Then
                CreateNode(ndFRTC, "FingerprintExpiresBeforeChuid", "warning", "The Fingerprint validity period expires before CHUID", "Validate")
            Else
                CreateNode(ndFRTC, "FingerprintExpiresBeforeChuid", "pass", "The Fingerprint validity period does not expire before CHUID", "Validate")
            End If

            'comparing fingerprint expiration datetimes to the Now datetime
            If objFingerprint.ValidityPeriodEnd < DateTime.Now Then
                CreateNode(ndFRTC, "FingerprintExpiry", "fail", "The Fingerprint validity period has expired", "Validate")
            Else
                CreateNode(ndFRTC, "FingerprintExpiry", "pass", "The Fingerprint validity period is within its Validity Period", "Validate")
            End If
        End If
        ' At this point ndFRTC holds one child per check that ran, in the order above. The return
        ' value reflects every fail branch that cleared bReturn.
        Return bReturn
    End Function
#End Region


End Class
