' Wraps three certificate checks and a system-id query around a validator class loaded at run
' time. Each method clears its ByRef outputs first, loads the assembly, constructs
' CEvsatorValidator with four arguments, makes one call, then drops its references. The
' validator's text verdict is lowercased and mapped onto enCertMessageType. A False return always
' comes with strError set, except when OCSP or CPV report failure, where the enum carries
' mtCertError instead. Calls on the Object-typed instance compile only because Option Strict is
' off for this code.
Imports AlveZa
Imports VelocityCertCheck
Imports EnrollmentListener.CCertFunctions

''' <summary>
''' Each call loads the validator assembly from file, creates CEvsatorValidator and calls its
''' methods late bound through Object. A missing or mismatched member surfaces as an exception,
''' which is caught and returned as strError.
''' </summary>
Class CEvsaTor

    ''' <summary>
    ''' Returns True with strId filled only when loading, construction and GetApiSystemId all
    ''' succeed. The constructor receives an empty license and API URL, no URL list and an empty
    ''' timeout.
    ''' </summary>
    Public Shared Function GetEvsatorSystemId(strCertValidatorAssemblyFile As String, ByRef strId As String, ByRef strError As String) As Boolean
        strError = ""
        strId = ""

        Dim asm As System.Reflection.Assembly = Nothing
        If CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, asm, strError) = False Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim assembly_class = "CEvsatorValidator"
        Dim obj As Object = Nothing
        ' As the callers fill them, the four constructor slots are the license, the OCSP URL
        ' array, the API URL and the timeout; slots a method does not use get "" or Nothing.
        If CAsmFuncs.GetAssemblyClass(asm, assembly_class, New Object() {"", Nothing, "", ""}, obj, strError) = False Then
            strError = "GetAssemblyClass failed: " & strError
            asm = Nothing
            Return False
        End If

        Dim bRet As Boolean = False
        Try
            ' strId and strError are passed ByRef through the late-bound call, so the validator's
            ' values come back in them. On failure its message is kept and prefixed below.
            bRet = obj.GetApiSystemId(strId, strError)
        Catch ex As System.Exception
            strError = "GetApiSystemId exception: " & ex.Message
            obj = Nothing
            asm = Nothing
            Return False
        End Try
        obj = Nothing
        asm = Nothing

        If bRet = False Then
            strError = "GetApiSystemId failed with error: " & strError
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Only "valid" and "invalid" are accepted here. An invalid certificate still returns True with
    ''' mtInvalidCert, so callers must read eCertMsgType, not just the return value.
    ''' </summary>
    Public Shared Function CheckCertWithSCVP(strCertValidatorAssemblyFile As String, bCert As Byte(), strApiLicense As String, strApiUrl As String, ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As enCertMessageType, ByRef strError As String, Optional strTimeout As String = "") As Boolean
        strCertName = ""
        strCertMsg = ""
        eCertMsgType = enCertMessageType.mtUNDEFINED
        strError = ""

        ' Checked before loading the assembly; an empty array is not rejected here.
        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim asm As System.Reflection.Assembly = Nothing
        If CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, asm, strError) = False Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim assembly_class = "CEvsatorValidator"
        Dim obj As Object = Nothing
        If CAsmFuncs.GetAssemblyClass(asm, assembly_class, New Object() {strApiLicense, Nothing, strApiUrl, strTimeout}, obj, strError) = False Then
            strError = "GetAssemblyClass failed: " & strError
            asm = Nothing
            Return False
        End If

        Dim bRet As Boolean = False
        ' Receives the validator's verdict as text; it is compared after LCase, so "Valid" and
        ' "VALID" both map to mtValidCert.
        Dim strCertMsgType = ""
        Try
            bRet = obj.CheckCertWithScvp(bCert, strCertName, strCertMsg, strCertMsgType, strError)
        Catch ex As System.Exception
            strError = "CheckCertWithScvp exception: " & ex.Message
            obj = Nothing
            asm = Nothing
            Return False
        End Try
        obj = Nothing
        asm = Nothing

        ' Unlike the OCSP and CPV wrappers, eCertMsgType stays mtUNDEFINED on this failure path.
        If bRet = False Then
            strError = "CheckCertWithScvp failed with error: " & strError
            Return False
        End If

        strCertMsgType = LCase(strCertMsgType)
        Select Case strCertMsgType
            Case "valid"
                eCertMsgType = enCertMessageType.mtValidCert
            Case "invalid"
                eCertMsgType = enCertMessageType.mtInvalidCert
            Case Else
                strError = "Unrecognized strCertMsgType value: '" & strCertMsgType & "' returned from CheckCertWithScvp; expecting one of 'valid,invalid'"
                Return False
        End Select

        Return True
    End Function


    ''' <summary>
    ''' The caller's URL array goes into the constructor's second slot. ProfileID, sPolicy and sEKU
    ''' are forwarded to the check call itself, with defaults of 0 and "".
    ''' </summary>
    Public Shared Function CheckCertWithOCSP(strCertValidatorAssemblyFile As String, bCert As Byte(), strApiLicense As String, ByVal arrOcspUrls As String(), ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As enCertMessageType, ByRef strError As String, Optional strTimeout As String = "", Optional ProfileID As Long = 0, Optional sPolicy As String = "", Optional sEKU As String = "") As Boolean
        strCertName = ""
        strCertMsg = ""
        eCertMsgType = enCertMessageType.mtUNDEFINED
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim asm As System.Reflection.Assembly = Nothing
        If CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, asm, strError) = False Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim assembly_class = "CEvsatorValidator"
        Dim obj As Object = Nothing
        If CAsmFuncs.GetAssemblyClass(asm, assembly_class, New Object() {strApiLicense, arrOcspUrls, "", strTimeout}, obj, strError) = False Then
            strError = "GetAssemblyClass failed: " & strError
            asm = Nothing
            Return False
        End If

        Dim bRet As Boolean = False
        Dim strCertMsgType = ""
        Try
            bRet = obj.CheckCertWithOcsp(bCert, strCertName, strCertMsg, strCertMsgType, strError, ProfileID, sPolicy, sEKU)
        Catch ex As System.Exception
            strError = "CheckCertWithOcsp exception: " & ex.Message
            obj = Nothing
            asm = Nothing
            Return False
        End Try
        obj = Nothing
        asm = Nothing

        ' On this path strError is left exactly as the validator set it, with no prefix, and the
        ' type becomes mtCertError.
        If bRet = False Then
            eCertMsgType = enCertMessageType.mtCertError
            Return False
        End If

        strCertMsgType = LCase(strCertMsgType)
        Select Case strCertMsgType
            Case "valid"
                eCertMsgType = enCertMessageType.mtValidCert
            Case "invalid"
                eCertMsgType = enCertMessageType.mtInvalidCert
            ' "warning" is accepted here but not by the SCVP wrapper.
            Case "warning"
                eCertMsgType = enCertMessageType.mtCertWarning
            Case Else
                strError = "Unrecognized strCertMsgType value: '" & strCertMsgType & "' returned from CheckCertWithOcsp; expecting one of 'valid,invalid,warning'"
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Takes no URL list or EKU from the caller; ProfileID and sPolicy are forwarded to the check
    ''' call.
    ''' </summary>
    Public Shared Function CheckCertWithCPV(strCertValidatorAssemblyFile As String, bCert As Byte(), strApiLicense As String, ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As enCertMessageType, ByRef strError As String, Optional strTimeout As String = "", Optional ProfileID As Long = 0, Optional sPolicy As String = "") As Boolean
        strCertName = ""
        strCertMsg = ""
        eCertMsgType = enCertMessageType.mtUNDEFINED
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim asm As System.Reflection.Assembly = Nothing
        If CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, asm, strError) = False Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim assembly_class = "CEvsatorValidator"
        Dim obj As Object = Nothing

        ' Declares a one-element array whose only entry is Nothing, so the constructor's URL slot
        ' receives an array rather than Nothing.
        Dim strOcspUrls(0) As String
        If CAsmFuncs.GetAssemblyClass(asm, assembly_class, New Object() {strApiLicense, strOcspUrls, "", strTimeout}, obj, strError) = False Then
            strError = "GetAssemblyClass failed: " & strError
            asm = Nothing
            Return False
        End If

        Dim bRet As Boolean = False
        Dim strCertMsgType = ""
        Try
            bRet = obj.CheckCertWithCPV(bCert, strCertName, strCertMsg, strCertMsgType, strError, ProfileID, sPolicy)
        Catch ex As System.Exception
            strError = "CheckCertWithCPV exception: " & ex.Message
            obj = Nothing
            asm = Nothing
            Return False
        End Try
        obj = Nothing
        asm = Nothing

        ' As with OCSP, a failed check sets mtCertError and returns strError unprefixed.
        If bRet = False Then
            eCertMsgType = enCertMessageType.mtCertError
            Return False
        End If

        ' "warning" maps to mtCertWarning; any other text becomes an error even though the check
        ' itself succeeded.
        strCertMsgType = LCase(strCertMsgType)
        Select Case strCertMsgType
            Case "valid"
                eCertMsgType = enCertMessageType.mtValidCert
            Case "invalid"
                eCertMsgType = enCertMessageType.mtInvalidCert
            Case "warning"
                eCertMsgType = enCertMessageType.mtCertWarning
            Case Else
                strError = "Unrecognized strCertMsgType value: '" & strCertMsgType & "' returned from CheckCertWithCPV; expecting one of 'valid,invalid,warning'"
                Return False
        End Select

        Return True
    End Function


End Class
