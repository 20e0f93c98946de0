Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Security

''' <summary>
''' CMS signature checks with BouncyCastle, for the RSASSA-PSS signatures (OID 1.2.840.113549.1.1.10)
''' that SignedCms does not verify. Each method returns False (or "") with strError set on failure.
''' </summary>
Public Class CBouncyCastle

    ''' <summary>The signature algorithm OID of the first signer of a CMS SignedData.</summary>
    Public Function GetSignatureEncryptionAlgOid(ByVal bSignature As Byte(), ByRef strError As String) As String
        strError = ""
        Try
            Return GetFirstSigner(New CmsSignedData(bSignature)).EncryptionAlgOid
        Catch ex As Exception
            strError = "Could not read the signature algorithm: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>Verifies a detached CMS signature over bContent with the signer certificate.</summary>
    Public Function VerifySignatureViaBouncyCastle(ByVal bContent As Byte(), ByVal bSignature As Byte(), ByVal objCert As X509Certificate2, ByRef strError As String) As Boolean
        Return Verify(New CmsSignedData(New CmsProcessableByteArray(bContent), bSignature), objCert, strError)
    End Function

    ''' <summary>Verifies a CMS signature whose content is encapsulated (the security object).</summary>
    Public Function VerifySecurityObjectViaBouncyCastle(ByVal bSignature As Byte(), ByVal objCert As X509Certificate2, ByRef strError As String) As Boolean
        Return Verify(New CmsSignedData(bSignature), objCert, strError)
    End Function

    Private Shared Function GetFirstSigner(ByVal objSigned As CmsSignedData) As SignerInformation
        For Each objSigner As SignerInformation In objSigned.GetSignerInfos().GetSigners()
            Return objSigner
        Next
        Throw New CmsException("the signed data has no signer")
    End Function

    Private Shared Function Verify(ByVal objSigned As CmsSignedData, ByVal objCert As X509Certificate2, ByRef strError As String) As Boolean
        strError = ""
        Try
            If GetFirstSigner(objSigned).Verify(DotNetUtilities.FromX509Certificate(objCert)) Then Return True
            strError = "Invalid Signature"
        Catch ex As Exception
            strError = "Could not verify signature: " & ex.Message
        End Try
        Return False
    End Function

End Class
