' Runs certificate checks through a validator class, "CEvsatorValidator", that is loaded at run
' time from an assembly file path. Each public check follows the same steps: reset its ByRef
' outputs, load the assembly with CAsmFuncs.LoadAssemblyFile, create the validator with four
' constructor arguments via CAsmFuncs.GetAssemblyClass, make a late-bound call, then turn the
' returned message-type text into a CCert.enCertMessageType. Failures return False, and strError
' is prefixed with the stage that failed. Two helpers stand alone: one pulls an OCSP address out
' of a certificate's extensions, and one renders a CPVFlags bitmask as readable text for logging.
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Friend Class CEvsaTor

    ''' <summary>
    ''' Builds the validator with no license, no address list, no address and no timeout, and only
    ''' asks it for its system id, which comes back through strId.
    ''' </summary>
    Public Shared Function GetEvsatorSystemId(strCertValidatorAssemblyFile As String, ByRef strId As String, ByRef strError As String) As Boolean
        strError = ""
        strId = ""

        Dim theAssembly As Reflection.Assembly = Nothing
        If Not CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, theAssembly, strError) Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        ' Every method here looks up this same class name in the loaded assembly.
        Dim strClass As String = "CEvsatorValidator"
        Dim objValidator As Object = Nothing

        ' The array bound 3 gives four slots. Across the methods they are used as license, an
        ' object slot (OCSP address list, CPV argument list or Nothing), API address and timeout
        ' text.
        Dim constructorParameters(3) As Object
        constructorParameters(0) = ""
        constructorParameters(1) = Nothing
        constructorParameters(2) = ""
        constructorParameters(3) = ""
        If Not CAsmFuncs.GetAssemblyClass(theAssembly, strClass, constructorParameters, objValidator, strError) Then
            strError = "GetAssemblyClass failed: " & strError
            theAssembly = Nothing
            Return False
        End If

        Dim success As Boolean
        Try
            ' objValidator is typed Object, so this call is resolved at run time. A missing member
            ' or a mismatched signature throws, and the Catch below reports that as an exception
            ' rather than a failure.
            success = objValidator.GetApiSystemId(strId, strError)
        Catch ex As Exception
            strError = "GetApiSystemId exception: " & ex.Message
            objValidator = Nothing
            theAssembly = Nothing
            Return False
        End Try

        objValidator = Nothing
        theAssembly = Nothing
        ' On failure, the validator's own message is kept in strError and wrapped with the method
        ' name.
        If Not success Then
            strError = "GetApiSystemId failed with error: " & strError
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' SCVP check. The license, API address and timeout text go to the validator's constructor. The
    ''' timeout is passed through as a string without being parsed here.
    ''' </summary>
    Public Shared Function CheckCertWithSCVP(strCertValidatorAssemblyFile As String, ByVal bCert As Byte(), strApiLicense As String, strApiUrl As String, ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As CCert.enCertMessageType, ByRef strError As String, Optional strTimeout As String = "") As Boolean
        strCertName = ""
        strCertMsg = ""
        eCertMsgType = CCert.enCertMessageType.mtUNDEFINED
        strError = ""

        ' Only Nothing is rejected; an empty byte array is passed on to the validator.
        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim theAssembly As Reflection.Assembly = Nothing
        If Not CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, theAssembly, strError) Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim strClass As String = "CEvsatorValidator"
        Dim objValidator As Object = Nothing

        Dim constructorParameters(3) As Object
        constructorParameters(0) = strApiLicense
        constructorParameters(1) = Nothing
        constructorParameters(2) = strApiUrl
        constructorParameters(3) = strTimeout
        If Not CAsmFuncs.GetAssemblyClass(theAssembly, strClass, constructorParameters, objValidator, strError) Then
            strError = "GetAssemblyClass failed: " & strError
            theAssembly = Nothing
            Return False
        End If

        Dim success As Boolean
        ' Receives the verdict as text from the validator, mapped to the enum after the call.
        Dim strCertMsgType As String = ""

        Try
            success = objValidator.CheckCertWithScvp(bCert, strCertName, strCertMsg, strCertMsgType, strError)
        Catch ex As Exception
            strError = "CheckCertWithScvp exception: " & ex.Message
            objValidator = Nothing
            theAssembly = Nothing
            Return False
        End Try

        objValidator = Nothing
        theAssembly = Nothing
        If Not success Then
            strError = "CheckCertWithScvp failed with error: " & strError
            Return False
        End If

        ' LCase makes the match case-insensitive, so "Valid" and "VALID" both map to mtValidCert.
        ' Unlike OCSP and CPV, "warning" is rejected here. In that case the method returns False
        ' with eCertMsgType still mtUNDEFINED, even though strCertName and strCertMsg may already
        ' hold values from the validator.
        strCertMsgType = LCase(strCertMsgType)
        Select Case strCertMsgType
            Case "valid"
                eCertMsgType = CCert.enCertMessageType.mtValidCert
            Case "invalid"
                eCertMsgType = CCert.enCertMessageType.mtInvalidCert
            Case Else
                strError = "Unrecognized strCertMsgType value: '" & strCertMsgType & "' returned from CheckCertWithScvp; expecting one of 'valid,invalid'"
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' OCSP check. The responder address list goes in constructor slot 1 and the API address slot
    ''' stays empty. ProfileID, sPolicy and sEKU are forwarded to the validator call unchanged.
    ''' </summary>
    Public Shared Function CheckCertWithOCSP(strCertValidatorAssemblyFile As String, ByVal bCert As Byte(), strApiLicense As String, arrOcspUrls As String(), ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As CCert.enCertMessageType, ByRef strError As String, Optional strTimeout As String = "", Optional ProfileID As Long = 0, Optional sPolicy As String = "", Optional sEKU As String = "") As Boolean
        Dim strCertMsgType As String
        Dim constructorParameters(3) As Object
        strCertName = ""
        strCertMsg = ""
        eCertMsgType = CCert.enCertMessageType.mtUNDEFINED
        strError = ""
        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim theAssembly As Reflection.Assembly = Nothing
        If Not CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, theAssembly, strError) Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim strClass As String = "CEvsatorValidator"
        Dim objValidator As Object = Nothing

        ' Parsing the bytes here rejects data that is not a readable certificate before any
        ' validator is built. The object is disposed right away because it is used only as this
        ' check.
        Dim x As X509Certificate2
        Try
            x = New X509Certificate2(bCert)
        Catch ex As Exception
            strError = "cert data could not be read: " & ex.Message
            theAssembly = Nothing
            Return False
        End Try
        x.Dispose()
        constructorParameters(0) = strApiLicense
        constructorParameters(1) = arrOcspUrls
        constructorParameters(2) = ""
        constructorParameters(3) = strTimeout
        If Not CAsmFuncs.GetAssemblyClass(theAssembly, strClass, constructorParameters, objValidator, strError) Then
            strError = "GetAssemblyClass failed: " & strError
            theAssembly = Nothing
            Return False
        End If


        Dim success As Boolean

        ' Logs the CPVFlags setting read from the database. Any exception is swallowed, so a
        ' missing database or setting never stops the OCSP check.
        Dim objDb As CDb
        Try
            objDb = New CDb()
            MyGlobals.LogMsg("CPVFLags in effect: " & getCPVFlagsInUse(objDb.GetVelocityDBSetting("FRTCValidationOptions", "CPVFlags", strError)), True, False)
        Catch ex As Exception
            'do nothing
        End Try


        strCertMsgType = ""
        Try
            success = objValidator.CheckCertWithOcsp(bCert, strCertName, strCertMsg, strCertMsgType, strError, ProfileID, sPolicy, sEKU)
        Catch ex As Exception
            strError = "CheckCertWithOcsp exception: " & ex.Message
            objValidator = Nothing
            theAssembly = Nothing
            Return False
        End Try

        objValidator = Nothing
        theAssembly = Nothing
        If Not success Then
            strError = "CheckCertWithOcsp failed with error: " & strError
            Return False
        End If

        ' Accepts the same verdicts as the SCVP check plus "warning", which maps to mtWarning.
        strCertMsgType = LCase(strCertMsgType)
        Select Case strCertMsgType
            Case "valid"
                eCertMsgType = CCert.enCertMessageType.mtValidCert
            Case "invalid"
                eCertMsgType = CCert.enCertMessageType.mtInvalidCert
            Case "warning"
                eCertMsgType = CCert.enCertMessageType.mtWarning
            Case Else
                strError = "Unrecognized strCertMsgType value: '" & strCertMsgType & "' returned from CheckCertWithOcsp; expecting one of 'valid,invalid,warning'"
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' CPV check. No address is passed; constructor slot 1 carries a one-item argument list,
    ''' {"lookupaia"}.
    ''' </summary>
    Public Shared Function CheckCertWithCPV(strCertValidatorAssemblyFile As String, ByVal bCert As Byte(), strApiLicense As String, ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As CCert.enCertMessageType, ByRef strError As String, Optional strTimeout As String = "", Optional ProfileID As Long = 0, Optional sPolicy As String = "") As Boolean
        Dim strCertMsgType As String
        Dim success As Boolean
        strCertName = ""
        strCertMsg = ""
        eCertMsgType = CCert.enCertMessageType.mtUNDEFINED
        strError = ""
        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim theAssembly As Reflection.Assembly = Nothing
        If Not CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, theAssembly, strError) Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim strClass As String = "CEvsatorValidator"
        Dim objValidator As Object = Nothing
        Dim arrArgs As String() = {"lookupaia"}
        Dim constructorParameters(3) As Object
        constructorParameters(0) = strApiLicense
        constructorParameters(1) = arrArgs
        constructorParameters(2) = ""
        constructorParameters(3) = strTimeout
        If Not CAsmFuncs.GetAssemblyClass(theAssembly, strClass, constructorParameters, objValidator, strError) Then
            strError = "GetAssemblyClass failed: " & strError
            theAssembly = Nothing
            Return False
        End If

        strCertMsgType = ""
        Try
            ' With no policy, the validator is called once with an empty policy. Otherwise the
            ' list is split on commas and each trimmed entry is checked in turn. For example, "A,
            ' B" gives calls with "A" and then "B". The outputs left are those of the last call.
            If sPolicy = "" Then
                success = objValidator.CheckCertWithCPV(bCert, strCertName, strCertMsg, strCertMsgType, strError, ProfileID, sPolicy)
            Else
                Dim arrPolicies As String() = Split(sPolicy, ",")
                For Each Policy As String In arrPolicies
                    success = objValidator.CheckCertWithCPV(bCert, strCertName, strCertMsg, strCertMsgType, strError, ProfileID, Trim(Policy))
                    ' Returns on the first failing policy, so later policies are not checked. The
                    ' prefix is added here, so the check after the Try does not add it a second
                    ' time.
                    If success = False Then
                        strError = "CheckCertWithCPV failed with error: " & strError
                        Return False
                    End If
                Next
            End If
            ' Logs whatever the validator left in strError, at level 0. In the single-call case
            ' this happens before success is tested.
            MyGlobals.Log("Parameters=" & strError, 0)
        Catch ex As Exception
            strError = "CheckCertWithCPV exception: " & ex.Message
            objValidator = Nothing
            theAssembly = Nothing
            Return False
        End Try

        objValidator = Nothing
        theAssembly = Nothing
        If Not success Then
            strError = "CheckCertWithCPV failed with error: " & strError
            Return False
        End If

        ' Uses the same mapping as the OCSP check: valid, invalid or warning, case-insensitive.
        ' Any other text fails.
        strCertMsgType = LCase(strCertMsgType)
        Select Case strCertMsgType
            Case "valid"
                eCertMsgType = CCert.enCertMessageType.mtValidCert
            Case "invalid"
                eCertMsgType = CCert.enCertMessageType.mtInvalidCert
            Case "warning"
                eCertMsgType = CCert.enCertMessageType.mtWarning
            Case Else
                strError = "Unrecognized strCertMsgType value: '" & strCertMsgType & "' returned from CheckCertWithCPV; expecting one of 'valid,invalid,warning'"
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Walks the certificate's extensions and stops at the first one whose one-line text contains
    ''' the OCSP OID. The result is upper-cased; it is an empty string if no extension matches or if
    ''' anything throws, including a Nothing certificate.
    ''' </summary>
    Public Shared Function GetOcspUrlFromCert(cert As X509Certificate2) As String
        Dim theOcspUrl As String = ""
        Dim extensions As String = ""
        Try
            Dim enumerator = cert.Extensions.GetEnumerator()
            While enumerator.MoveNext()
                Dim extension = enumerator.Current
                Dim asndata As New AsnEncodedData(extension.Oid, extension.RawData)
                extensions = asndata.Format(False)
                ' The OID 1.3.6.1.5.5.7.48.1 marks an OCSP responder entry in the Authority
                ' Information Access extension. Format(False) gives it on one line, and the text
                ' after the last "=" in the entry that follows the OID is taken as the address.
                If InStr(extensions, "1.3.6.1.5.5.7.48.1") > 0 Then
                    ' Worked example: for "...Protocol (1.3.6.1.5.5.7.48.1), Alternative
                    ' Name=URL=abc", Mid starts at the OID. Element 1 of the ", " split is
                    ' "Alternative Name=URL=abc", and the last "=" part is "abc". If no ", "
                    ' follows the OID, index 1 throws and the empty result is returned.
                    Dim arrExtension() As String = Split(Split(Mid(extensions, InStr(extensions, "1.3.6.1.5.5.7.48.1")), ", ")(1), "=")
                    theOcspUrl = arrExtension(UBound(arrExtension))
                    Exit While
                End If
            End While
        Catch ex As Exception
        End Try
        ' Upper-casing applies to the whole address, so callers receive it in upper case, not as
        ' written in the certificate.
        Return UCase(theOcspUrl)
    End Function

    ''' <summary>
    ''' Tests twelve CPVFlags members one by one, in a fixed order. Each member whose bits are all
    ''' set in flags adds its name followed by " | ". Bits outside these twelve members add nothing,
    ''' so a value with only such bits, or zero, returns "NoFlags".
    ''' </summary>
    Public Shared Function getCPVFlagsInUse(ByVal flags As Integer) As String
        Dim strFlags As String = ""

        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreNotTimeValid) = CPVFlags.IgnoreNotTimeValid, "IgnoreNotTimeValid | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreCtlNotTimeValid) = CPVFlags.IgnoreCtlNotTimeValid, "IgnoreCtlNotTimeValid | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreNotTimeNested) = CPVFlags.IgnoreNotTimeNested, "IgnoreNotTimeNested | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreInvalidBasicConstraints) = CPVFlags.IgnoreInvalidBasicConstraints, "IgnoreInvalidBasicConstraints | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.AllowUnknownCertificateAuthority) = CPVFlags.AllowUnknownCertificateAuthority, "AllowUnknownCertificateAuthority | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreWrongUsage) = CPVFlags.IgnoreWrongUsage, "IgnoreWrongUsage | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreInvalidName) = CPVFlags.IgnoreInvalidName, "IgnoreInvalidName | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreInvalidPolicy) = CPVFlags.IgnoreInvalidPolicy, "IgnoreInvalidPolicy | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreEndRevocationUnknown) = CPVFlags.IgnoreEndRevocationUnknown, "IgnoreEndRevocationUnknown | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreCtlSignerRevocationUnknown) = CPVFlags.IgnoreCtlSignerRevocationUnknown, "IgnoreCtlSignerRevocationUnknown | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreCertificateAuthorityRevocationUnknown) = CPVFlags.IgnoreCertificateAuthorityRevocationUnknown, "IgnoreCertificateAuthorityRevocationUnknown | ", "")
        strFlags = strFlags & IIf((flags And CPVFlags.IgnoreRootRevocationUnknown) = CPVFlags.IgnoreRootRevocationUnknown, "IgnoreRootRevocationUnknown | ", "")

        If strFlags = "" Then
            Return "NoFlags"
        Else
            ' Drops the trailing " | " (three characters). For example, IgnoreNotTimeValid plus
            ' IgnoreWrongUsage gives "IgnoreNotTimeValid | IgnoreWrongUsage".
            Return Left(strFlags, Len(strFlags) - 3)
        End If

    End Function

End Class
