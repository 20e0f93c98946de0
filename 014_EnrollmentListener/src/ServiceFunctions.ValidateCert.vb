' Checks a certificate given as raw bytes with an external validator chosen by global settings,
' and turns the outcome into an XML result node. EngValidateCert first runs an expiry check. It
' then dispatches on g_eCheckCertApi and, for Evsator, on g_eCheckCertType (OCSP, SCVP with
' optional fallback to OCSP, or CPV per policy). Failure text from each step collects in one
' warnings string, and whether that string is empty decides the result. CreateNode and
' SetNodeValueInnerText add Option/Result/Description elements to a result tree and record each
' event through m_DB, using the shared m_BatchID and m_CardID.
Imports VelocityCertCheck
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports VelocityDb
Imports System.Linq

Imports VelocityDba
Imports Velocity.Clients

Imports AlveZa.NORNETROResponse
Imports System.Threading
Imports System.Security.Cryptography.Pkcs
Imports System.Xml.Serialization
Imports System.Web
Imports System.Xml
Imports EnrollmentListener.CCertFunctions
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.Security.Cryptography.X509Certificates.X509Certificate2Collection
Imports VelSecurity
Imports VelSecurity.PKCS7
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices

Partial Friend Class ServiceFunctions

    ''' <summary>
    ''' Returns True only when no warning text was collected, and assigns ndResult on both outcomes.
    ''' ProfileID and sEKU are used only by the Evsator paths, and sPolicy only by OCSP and CPV.
    ''' </summary>
    Private Function EngValidateCert(ByVal bCert As [Byte](), ByRef ndResult As XmlNode, ByRef strError As String, Optional ProfileID As Long = 0, Optional sPolicy As String = "", Optional sEKU As String = "") As Boolean
        Dim strDetailedMessage As String = ""
        Dim strMessage As String = ""
        Dim strWarnings As String = ""
        ' Filled ByRef by whichever validator call runs; if none runs, its default value reaches
        ' GetCheckCertCommandResult.
        Dim mt As CCertFunctions.enCertMessageType

        Dim strExpiryError As String = ""

        ' Any exception from parsing the bytes or from the expiry check ends up in strExpiryError,
        ' so a bad certificate does not stop the validation below.
        Try
            'check for expiration
            Dim cert As New X509Certificate2(bCert)
            FRTC_CertExpiryValidator(cert, strExpiryError)
        Catch ex As Exception
            strExpiryError = "Error " & ex.Message
        End Try

        Try
            If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
                ' strError holds the validator's error text, and it is added to the warnings only
                ' when the call returns False.
                If Not CheckCertWithCorestreet(GetCertValidatorFile(), bCert, strDetailedMessage, strMessage, mt, strError) Then
                    strWarnings = strWarnings & "CheckCertWithCorestreet failed with error: " & strError
                End If

                ' Any type other than mtValidCert adds the message here, including warnings, which
                ' the Evsator path below accepts.
                If Not mt = enCertMessageType.mtValidCert Then
                    strWarnings = strWarnings & strMessage
                End If
            ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                Select Case g_eCheckCertType
                    Case enCheckCertType.ctOcsp
' Reached either directly or by the GoTo in the SCVP branch when failover is on.
ValidateViaOcsp:
                        Log("Validating via OCSP", enLogLevels.logDEBUG, 1)
                        Log("ProfileID=" & ProfileID.ToString, enLogLevels.logDEBUG, 2)
                        Log("certificate=" & getHexString(bCert), enLogLevels.logDEBUG, 2)
                        Log("servers: " & String.Join(" | ", g_arrEvsatorOcspUrls), enLogLevels.logDEBUG, 2)
                        Log("timeout=" & g_ccTimeout.ToString, enLogLevels.logDEBUG, 2)
                        Log("flags=" & g_FrtcOptions.CPVFlags, enLogLevels.logDEBUG, 2)
                        Log("enforceCriticalKeyUsageExtension=True", enLogLevels.logDEBUG, 2)
                        Log("useStrictAkidChaining=" & g_FrtcOptions.UseStrictAKIDSKIDChaining.ToString, enLogLevels.logDEBUG, 2)
                        Log("useStrictNameChaining=" & g_FrtcOptions.UseStrictNameChaining.ToString, enLogLevels.logDEBUG, 2)
                        ' Clearing first means any text left afterwards comes from this OCSP call,
                        ' not from a failed SCVP attempt that jumped here.
                        strError = ""
                        If Not CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), bCert, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strDetailedMessage, strMessage, mt, strError, g_ccTimeout, ProfileID, Trim(sPolicy), Trim(sEKU)) Then
                            Log("Check returned false", enLogLevels.logDEBUG, 1)
                            strWarnings = strWarnings & strError
                        Else
                            Log("Check returned true", enLogLevels.logDEBUG, 1)
                            ' Success discards everything collected so far, including SCVP failure
                            ' text added before the jump, so a successful failover still passes.
                            strWarnings = ""
                        End If


                    Case enCheckCertType.ctScvp
                        Log("Validating via SCVP", enLogLevels.logDEBUG, 1)
                        Log("certificate=" & getHexString(bCert), enLogLevels.logDEBUG, 2)
                        Log("server=" & g_strEvsatorScvpUrl, enLogLevels.logDEBUG, 2)
                        Log("timeout=" & g_ccTimeout.ToString, enLogLevels.logDEBUG, 2)
                        Log("validationPolicy=NULL", enLogLevels.logDEBUG, 2)
                        If Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), bCert, g_strEvsatorLicense, g_strEvsatorScvpUrl, strDetailedMessage, strMessage, mt, strError, g_ccTimeout) Then
                            strWarnings = strWarnings & "CheckCertWithSCVP failed with error: " & strError
                            ' Without g_bOCSPFailOver, the SCVP failure text stays and the call
                            ' fails.
                            If g_bOCSPFailOver Then
                                Log("SCVP failed with error: " & strError & "   Trying OCSP instead.", enLogLevels.logDEBUG, 1)
                                GoTo ValidateViaOcsp
                            End If
                        End If
                    Case enCheckCertType.ctCPV
                        Log("Validating via CPV", enLogLevels.logDEBUG, 1)
                        Log("ProfileID=" & ProfileID.ToString, enLogLevels.logDEBUG, 2)
                        Log("certificate=" & getHexString(bCert), enLogLevels.logDEBUG, 2)
                        Dim xcert As New X509Certificate2(bCert)
                        Dim extData As AsnEncodedData

                        ' Logs every extension at level 3 only; Format(False) renders each value
                        ' as a single line.
                        Dim ee As X509ExtensionEnumerator = xcert.Extensions.GetEnumerator()
                        While (ee.MoveNext())
                            Dim x As X509Extension = ee.Current
                            extData = New AsnEncodedData(x.Oid, x.RawData)
                            Log(String.Format("Certificate Extension data:  Name=[{0}]    Oid=[{1}]    data=[{2}]",
                                                                                                x.Oid.FriendlyName, x.Oid.Value, extData.Format(False)), enLogLevels.logDEBUG, 3)
                        End While

                        Log("flags=" & g_FrtcOptions.CPVFlags, enLogLevels.logDEBUG, 2)
                        Log("policy=" & sPolicy, enLogLevels.logDEBUG, 2)
                        Log("timeout=Not Supported at this time for CPV", enLogLevels.logDEBUG, 2)
                        Log("enforceCriticalKeyUsageExtension=True", enLogLevels.logDEBUG, 2)
                        Log("useStrictAkidChaining=" & g_FrtcOptions.UseStrictAKIDSKIDChaining.ToString, enLogLevels.logDEBUG, 2)
                        Log("useStrictNameChaining=" & g_FrtcOptions.UseStrictNameChaining.ToString, enLogLevels.logDEBUG, 2)
                        Log("usePolicyParameter=" & (sPolicy <> "").ToString, enLogLevels.logDEBUG, 2)

                        ' An empty policy makes one call. Otherwise each comma-separated policy is
                        ' trimmed and checked in order, stopping at the first failure. For
                        ' example, "A, B,C" checks "A", then "B"; if "B" fails, "C" is never
                        ' checked. mt and strMessage reflect the last call made.
                        If sPolicy = "" Then
                            If Not CEvsaTor.CheckCertWithCPV(GetCertValidatorFile(), bCert, g_strEvsatorLicense, strDetailedMessage, strMessage, mt, strError, g_ccTimeout, ProfileID, sPolicy) Then
                                strWarnings = strWarnings & "CheckCertWithCPV failed with error: " & strError
                            End If
                        Else
                            Dim arrPolicies() As String = Split(sPolicy, ",")
                            For Each sOnePolicy As String In arrPolicies
                                If Not CEvsaTor.CheckCertWithCPV(GetCertValidatorFile(), bCert, g_strEvsatorLicense, strDetailedMessage, strMessage, mt, strError, g_ccTimeout, ProfileID, Trim(sOnePolicy)) Then
                                    strWarnings = strWarnings & "CheckCertWithCPV failed with error: " & strError
                                    Exit For
                                End If
                            Next
                        End If
                    Case Else
                        ' mt is left unset here, so the check after the Select then tests its
                        ' default value.
                        strWarnings = strWarnings & "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"
                End Select

                ' Warnings from Evsator are accepted; any other type adds the validator message
                ' and makes the call fail.
                If Not (mt = enCertMessageType.mtValidCert Or mt = enCertMessageType.mtCertWarning) Then
                    strWarnings = strWarnings & strMessage
                End If
            Else
                ' Assigns rather than appends, but nothing has been collected on this path yet.
                strWarnings = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"
            End If
        Catch ex As Exception
            ' The exception text joins any warnings gathered before the throw, so the result
            ' reports both.
            strWarnings = strWarnings & ex.Message
            Log("Error " & strWarnings, enLogLevels.logDEBUG, 1)
        End Try

        ' Any non-empty text fails the check, even if it is only the validator message added for a
        ' non-valid mt.
        If Not strWarnings = "" Then

            'Sanitize the error message and override the OCSP responder temporary communication failure error message
            strError = Replace(strWarnings, "The revocation function was unable to check revocation for the certificate." & System.Environment.NewLine &
                                "The revocation function was unable to check revocation because the revocation server was offline",
                                "The revocation function was unable to check revocation for the certificate or the revocation server was offline")
            ' Must run after the revocation replace, because that search text contains NewLine;
            ' swapping newlines first would stop it from matching.
            strError = Replace(strError, System.Environment.NewLine, " ")
            Log(strError, enLogLevels.logINFO, 1)

            ' On failure the node carries the cleaned error text. On success (below) it carries
            ' the validator's own message.
            ndResult = GetCheckCertCommandResult(mt, strError)
            Return False
        Else
            ndResult = GetCheckCertCommandResult(mt, strMessage)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds nothing when the root is Nothing or the name is empty; an empty value still creates an
    ''' element with empty text. And evaluates both operands, which is harmless here.
    ''' </summary>
    Private Sub SetNodeValueInnerText(ByVal ndRoot As XmlNode, ByVal strVar As String, ByVal strVal As String)
        If ndRoot IsNot Nothing And strVar <> "" Then
            Dim nd As XmlNode = ndRoot.OwnerDocument.CreateElement(strVar)
            nd.InnerText = strVal
            ndRoot.AppendChild(nd)
        End If
    End Sub

    ''' <summary>
    ''' Builds an element named strName with children in the fixed order Option, Result,
    ''' Description, and attaches it before recording the event. Does nothing when nodeToAppendTo is
    ''' Nothing.
    ''' </summary>
    Private Sub CreateNode(ByVal nodeToAppendTo As XmlNode, ByVal strName As String, ByVal strResult As String, ByVal strDesc As String, ByVal strOption As String)
        If nodeToAppendTo IsNot Nothing Then
            Dim nd As XmlNode = nodeToAppendTo.OwnerDocument.CreateElement(strName)
            SetNodeValueInnerText(nd, "Option", strOption)
            SetNodeValueInnerText(nd, "Result", strResult)
            SetNodeValueInnerText(nd, "Description", strDesc)
            nodeToAppendTo.AppendChild(nd)
            Try
                ' The stored name drops every "Validator" substring, so "ExpiryValidator" is
                ' stored as "Expiry". A database failure is only logged, so the XML node stays
                ' attached and the caller continues.
                m_DB.InsertValidationEvent(m_BatchID, Replace(strName, "Validator", ""), strOption, strResult, strDesc, m_CardID)
            Catch ex As Exception
                Log("Exception writing log result: " & ex.Message, enLogLevels.logDEBUG, 0)
            End Try
            ' Logged whether or not the database insert succeeded.
            Log(String.Format("Result {3}:  Option=[{0}]  Result=[{1}] Description=[{2}]", strOption, strResult, strDesc, strName), enLogLevels.logINFO, 1)
        End If
    End Sub
End Class
