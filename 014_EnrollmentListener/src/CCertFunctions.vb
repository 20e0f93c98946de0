''' <summary>
''' Certificate check helpers shared by the enrolment, update and XML checks: the result type and
''' the Corestreet check through the validator assembly (CertValidator.dll).
''' </summary>
Public Class CCertFunctions

    Public Enum enCertMessageType
        mtUNDEFINED
        mtValidCert
        mtInvalidCert
        mtCertError
        mtCertWarning
    End Enum

    Public Shared Function GetCertMessageTypeString(ByVal eCertMsgType As enCertMessageType) As String
        Return eCertMsgType.ToString()
    End Function

    ''' <summary>
    ''' Loads the validator assembly from file and calls CCorestreetValidator.CheckCert late bound.
    ''' Returns True only when the validator reports valid, invalid or error.
    ''' </summary>
    Public Shared Function CheckCertWithCorestreet(ByVal strCertValidatorAssemblyFile As String, ByVal bCert() As Byte, ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As enCertMessageType, ByRef strError As String) As Boolean
        strCertName = ""
        strCertMsg = ""
        eCertMsgType = enCertMessageType.mtUNDEFINED
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim objAsm As System.Reflection.Assembly = Nothing
        If CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, objAsm, strError) = False Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If
        Dim objValidator As Object = Nothing
        If CAsmFuncs.GetAssemblyClass(objAsm, "CCorestreetValidator", objValidator, strError) = False Then
            strError = "GetAssemblyClass failed: " & strError
            Return False
        End If

        Dim fRet As Boolean
        Dim strMsgType As String = ""
        Try
            fRet = objValidator.CheckCert(bCert, strCertName, strCertMsg, strMsgType, strError)
        Catch ex As Exception
            strError = "CheckCert exception: " & ex.Message
            Return False
        End Try

        If fRet = False Then
            strError = "CheckCert failed with error: " & strError
            Return False
        End If
        Select Case LCase(strMsgType)
            Case "valid"
                eCertMsgType = enCertMessageType.mtValidCert
            Case "invalid"
                eCertMsgType = enCertMessageType.mtInvalidCert
            Case "error"
                eCertMsgType = enCertMessageType.mtCertError
            Case Else
                strError = "Unrecognized strCertMsgType value: '" & strMsgType & "' received from CheckCert function"
                Return False
        End Select
        Return True
    End Function

End Class
