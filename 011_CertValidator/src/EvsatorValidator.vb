' Checks X.509 certificates through PIVCheckAPICore in one of three ways: an SCVP server, OCSP
' responders, or local path validation (CPV). The shared methods of CEvsaTor each build a
' PIVCheckAPICore from the license, run one or two validation passes, dispose it and report back
' through a ByRef status enum and two error strings. CEvsatorValidator keeps the license, URLs and
' timeout text given to its constructor and hooks an assembly resolver before each check. For each
' check it reads the subject name, parses the timeout, calls the matching CEvsaTor method and maps
' the enum to "valid", "invalid" or "warning". The OCSP and CPV paths also read settings through
' CDb; when the DB mode is loosened they try strict options first and fall back to the DB options,
' and a pass under those options is reported as weak.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Evsator.PIVCheckAPI
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Stateless worker with Shared methods only. In each Check method the Boolean result means a
''' verdict was reached (valid or invalid), and False means the check itself failed. An invalid
''' certificate is therefore reported as True with mtInvalidCert, and the reason goes to
''' strInvalidCertError rather than strError.
''' </summary>
Friend Class CEvsaTor
    ''' <summary>
    ''' Each Check method starts at mtUNDEFINED and sets one of the other values before any return
    ''' that follows core creation. mtCertError always comes with a False result. mtValidWeak is set
    ''' only by the second OCSP or CPV pass when the DB mode is loosened.
    ''' </summary>
    Public Enum enCertMessageType
        mtUNDEFINED
        mtValidCert
        mtInvalidCert
        mtCertError
        mtValidWeak
    End Enum

    ''' <summary>
    ''' Runs a single pass with no fallback and no DB settings, so it never yields mtValidWeak. A
    ''' PKIException counts as an invalid-certificate verdict and returns True. Any other exception
    ''' returns False with mtCertError. Every exit after construction disposes the core.
    ''' </summary>
    Public Shared Function CheckCertWithSCVP(ByVal bCert As Byte(), ByVal strApiLicense As String, ByVal strApiUrl As String, ByRef eCertStatusType As enCertMessageType, ByRef strInvalidCertError As String, ByRef strError As String, Optional ByVal intTimeout As Integer = 30) As Boolean

        'This function is called when we check revocation status with scvp.

        eCertStatusType = enCertMessageType.mtUNDEFINED
        strInvalidCertError = ""
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        ' VB string comparison treats Nothing as equal to "", so a null URL is rejected here as
        ' well.
        If strApiUrl = "" Then
            strError = "API Url is required"
            Return False
        End If

        Dim pcoreScvp As PIVCheckAPICore
        Try
            pcoreScvp = New PIVCheckAPICore(strApiLicense)
        Catch ex As Exception
            strError = "Exception creating PIVCheckAPICore: " & ex.Message
            Return False
        End Try

        Dim strPolicy As String = ""

        Try
            ' Success is signalled only by the absence of an exception; the verdict comes from
            ' which exception type, if any, escapes this call.
            pcoreScvp.PKIManager.ValidateSCVP(bCert, strApiUrl, intTimeout, strPolicy)
        Catch ex As PKIException
            strInvalidCertError = "PKI exception: " & ex.Message
            eCertStatusType = enCertMessageType.mtInvalidCert
            pcoreScvp.Dispose()
            pcoreScvp = Nothing
            Return True
        Catch ex As Exception
            strError = "NON PKI exception: " & ex.Message
            eCertStatusType = enCertMessageType.mtCertError
            pcoreScvp.Dispose()
            pcoreScvp = Nothing
            Return False
        End Try
        eCertStatusType = enCertMessageType.mtValidCert
        pcoreScvp.Dispose()
        pcoreScvp = Nothing
        Return True
    End Function

    ''' <summary>
    ''' If GetVelocityDBMode reports loosened, a strict pass (flags 0, all three Boolean options
    ''' True) runs first, and a success there is mtValidCert. If that pass throws and the DB options
    ''' are not fully strict, control jumps to SecondAttempt. For example, DB CPVFlags=0 with
    ''' UseStrictNameChaining=False retries, while CPVFlags=0 with both chaining options True makes
    ''' the strict failure final. If the mode is not loosened, only the SecondAttempt pass runs,
    ''' with flags 0, and a success is mtValidCert.
    ''' </summary>
    Public Shared Function CheckCertWithOCSP(ByVal bCert As Byte(), ByVal strApiLicense As String, ByVal arrOcspUrls As String(), ByRef eCertStatusType As enCertMessageType, ByRef strInvalidCertError As String, ByRef strError As String, Optional ByVal intTimeout As Integer = 30, Optional ByVal ProfileID As Int64 = 0, Optional ByVal sPolicy As String = "", Optional ByVal sEKU As String = "") As Boolean
        'This function is called when we check revocation status with OCSP.
        'It should initially be called with the PIV security settings(strict).
        'And then again called with weakened security settings.

        Dim bServerEnableLogging As Boolean = False
        ' Decides both whether the strict pass runs and whether a success in the second pass is
        ' labelled weak.
        Dim bCardAuthLoosened As Boolean = False
        eCertStatusType = enCertMessageType.mtUNDEFINED
        strInvalidCertError = ""
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        If arrOcspUrls Is Nothing Then
            strError = "OCPS Urls are required"
            Return False
        End If

        Dim pcoreOcsp As PIVCheckAPICore
        Try
            pcoreOcsp = New PIVCheckAPICore(strApiLicense)
        Catch ex As Exception
            strError = "Exception creating PIVCheckAPICore: " & ex.Message
            Return False
        End Try

        'Get security settings from DB
        Dim intDbCPVFlags As Integer = 3840 ' in strict mode, this value should be 0 and UseStrictAKIDSKIDChaining=true and UseStrictNameChaining=true
        ' These defaults stay in effect whenever the DB mode is not loosened. In that case the
        ' single pass gets both chaining options False.
        Dim bDbUseStrictAKIDSKIDChaining As Boolean = False
        Dim bDbUseStrictNameChaining As Boolean = False

        Try
            Dim db As New CDb
            ' strError is handed ByRef to each DB call, so its text after this block is whatever
            ' those calls leave. The catch below appends to it rather than replacing it.
            bCardAuthLoosened = db.GetVelocityDBMode(strError)
            If bCardAuthLoosened Then
                ' Convert throws on a value it cannot parse. The catch then keeps the values read
                ' so far. For example, if only the CPVFlags read fails, the two chaining options
                ' come from the DB while the flags stay at 3840.
                bDbUseStrictAKIDSKIDChaining = Convert.ToBoolean(db.GetPIVCertCheckSetting("FRTCValidationOptions", "UseStrictAKIDSKIDChaining", strError, ProfileID))
                bDbUseStrictNameChaining = Convert.ToBoolean(db.GetPIVCertCheckSetting("FRTCValidationOptions", "UseStrictNameChaining", strError, ProfileID))
                intDbCPVFlags = Convert.ToInt32(db.GetPIVCertCheckSetting("FRTCValidationOptions", "CPVFlags", strError, ProfileID))
            End If
        Catch ex As Exception
            ' A failure to read settings is recorded but does not stop validation; the defaults
            ' above are used.
            strError = strError & "NON PKI Exception: Error fetching Velocity flags: " & ex.Message & "  Using Default settings"
        End Try

        'We try first in strict mode.
        If bCardAuthLoosened Then
            ' Strict pass, reached only in loosened mode.
            Try
                'Convert OCPS url array to comma-separated string, this is for logging only.
                Dim strOCPSurls As String = ""
                ' arrOcspUrls was checked for Nothing above, so Length is safe. Each URL gets a
                ' trailing comma, so {"a","b"} is logged as "a,b,".
                For index As Long = 0 To arrOcspUrls.Length - 1
                    strOCPSurls += arrOcspUrls(index) + ","
                Next

                'Log security settings
                MyFunctions.WriteToEventLog(String.Format("OCSP Parameters in strict mode: UseStrictAKIDSKIDChaining={0}, UseStrictNameChaining={1}, CPVFlags={2}, ProfileID={3}, Timeout={4}, sPolicy={5}, sEKU={6}, sOCSPurls={7}", True, True, CType(0, CPVFlags), "0", intTimeout, sPolicy, sEKU, strOCPSurls), EventLogEntryType.Information)
                'PIV Security Settings
                Dim strPolicies As String() = New String() {}
                Dim strEKUs As String() = New String() {}

                ' Blank or whitespace-only input leaves an empty array. Otherwise items are split
                ' on commas without trimming, so "x, y" gives "x" and " y".
                If Trim(sPolicy) <> "" Then strPolicies = Split(sPolicy, ",")
                If Trim(sEKU) <> "" Then strEKUs = Split(sEKU, ",")
                ' The options are fixed here and do not use the DB values; the DB values only
                ' matter for the retry decision made in the catch blocks.
                Dim validationOptions As CertificateValidationContext = New CertificateValidationContext(bCert, arrOcspUrls, intTimeout, CType(0, CPVFlags), True, True, True, strPolicies, strEKUs)
                pcoreOcsp.PKIManager.ValidateCertificate(validationOptions)
                eCertStatusType = enCertMessageType.mtValidCert
                pcoreOcsp.Dispose()
                pcoreOcsp = Nothing
                Return True
            Catch ex As PKIException
                'If the DB settings are not strict, try again with them
                If intDbCPVFlags > 0 Or bDbUseStrictAKIDSKIDChaining = False Or bDbUseStrictNameChaining = False Then GoTo SecondAttempt

                'This is the server config in strict mode, we hit validation error now and failed
                strInvalidCertError = "PKI exception: " & ex.Message
                ' bServerEnableLogging is fixed False in this method, so only ex.Message is
                ' reported. When it is on, the message is replaced by the ToString of ex and of
                ' each inner exception, each prefixed with " -->  ".
                If bServerEnableLogging Then
                    strInvalidCertError = "PKI exception: "
                    Dim innerException As Exception = ex
                    'Recursively call inner exceptions and add to error message
                    Do While innerException IsNot Nothing
                        strInvalidCertError = strInvalidCertError & " -->  " & innerException.ToString()
                        innerException = innerException.InnerException
                    Loop
                End If
                ' Strict failure with fully strict DB options is final, and it is still a verdict,
                ' so the method returns True.
                eCertStatusType = enCertMessageType.mtInvalidCert
                pcoreOcsp.Dispose()
                pcoreOcsp = Nothing
                Return True
            Catch ex As Exception
                'If the DB settings are not strict, try again with them
                If intDbCPVFlags > 0 Or bDbUseStrictAKIDSKIDChaining = False Or bDbUseStrictNameChaining = False Then GoTo SecondAttempt

                'This is the server config in strict mode, we hit another validation error now and failed
                strError = strError & "NON PKI exception: " & ex.Message
                ' Appended, so any DB-read message stays in front of the exception text.
                If bServerEnableLogging Then
                    strError = strError & "NON PKI exception: "
                    Dim innerException As Exception = ex
                    'Recursively call inner exceptions and add to error message
                    Do While innerException IsNot Nothing
                        strError = strError & " -->  " & innerException.ToString()
                        innerException = innerException.InnerException
                    Loop
                End If
                ' A non-PKI failure is not a verdict, so the method returns False.
                eCertStatusType = enCertMessageType.mtCertError
                pcoreOcsp.Dispose()
                pcoreOcsp = Nothing
                Return False
            End Try
        End If

' Reached by a jump from a strict-pass failure in loosened mode, or directly when the mode is not
' loosened.
SecondAttempt:
        'This is the second time we call OCSP with the weakened security settings
        Try
            'First log the security settings
            MyFunctions.WriteToEventLog(String.Format("OCSP Parameters in weakened mode: UseStrictAKIDSKIDChaining={0}, UseStrictNameChaining={1}, CPVFlags={2}, ProfileID={3}, Timeout={4}, sPolicy={5}, sEKU={6}", bDbUseStrictAKIDSKIDChaining, bDbUseStrictNameChaining, intDbCPVFlags, ProfileID, intTimeout, sPolicy, sEKU), EventLogEntryType.Information)
            'Next, PIV Weakened Security Settings
            Dim strPolicies As String() = New String() {}
            Dim strEKUs As String() = New String() {}

            ' Same splitting as in the strict pass, repeated because those arrays were scoped to
            ' that Try block.
            If Trim(sPolicy) <> "" Then strPolicies = Split(sPolicy, ",")
            If Trim(sEKU) <> "" Then strEKUs = Split(sEKU, ",")

            ' In loosened mode the flags and the two chaining options are the DB settings. When the
            ' DB mode is not loosened the flags are 0 and the chaining options their defaults.
            Dim validationOptions As CertificateValidationContext = New CertificateValidationContext(bCert, arrOcspUrls, intTimeout, CType(IIf(bCardAuthLoosened, intDbCPVFlags, 0), CPVFlags), True, bDbUseStrictAKIDSKIDChaining, bDbUseStrictNameChaining, strPolicies, strEKUs)
            ' Runs with the DB options in loosened mode. Otherwise it runs with flags 0 and both
            ' chaining options at their False defaults.
            pcoreOcsp.PKIManager.ValidateCertificate(validationOptions)

            ' When not loosened, success leaves the Try and falls through to mtValidCert below.
            If bCardAuthLoosened Then
                eCertStatusType = enCertMessageType.mtValidWeak
                pcoreOcsp.Dispose()
                pcoreOcsp = Nothing
                Return True
            End If
        Catch ex As PKIException
            ' A jump from the strict pass happens before strInvalidCertError is set, so only this
            ' pass's message appears here.
            strInvalidCertError = strInvalidCertError & "PKI exception: " & ex.Message
            If bServerEnableLogging Then
                strInvalidCertError = strInvalidCertError & "PKI exception: "
                Dim innerException As Exception = ex
                'Recursively call inner exceptions and add to error message
                Do While innerException IsNot Nothing
                    strInvalidCertError = strInvalidCertError & " -->  " & innerException.ToString()
                    innerException = innerException.InnerException
                Loop
            End If
            eCertStatusType = enCertMessageType.mtInvalidCert
            pcoreOcsp.Dispose()
            pcoreOcsp = Nothing
            Return True
        Catch ex As Exception
            ' Appended, so text from the DB reads or from earlier steps comes first.
            strError = strError & "NON PKI exception: " & ex.Message
            If bServerEnableLogging Then
                strError = strError & "NON PKI exception: "
                Dim innerException As Exception = ex
                'Recursively call inner exceptions and add to error message
                Do While innerException IsNot Nothing
                    strError = strError & " -->  " & innerException.ToString()
                    innerException = innerException.InnerException
                Loop
            End If
            eCertStatusType = enCertMessageType.mtCertError
            pcoreOcsp.Dispose()
            pcoreOcsp = Nothing
            Return False
        End Try

        ' Reached only by a successful pass when the DB mode is not loosened.
        eCertStatusType = enCertMessageType.mtValidCert
        pcoreOcsp.Dispose()
        pcoreOcsp = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Uses the same strict-then-weakened scheme as CheckCertWithOCSP, but calls ValidateCPV with
    ''' no URLs. An empty sPolicy becomes Nothing. bServerEnableLogging is True here, so every error
    ''' string carries the full exception chain.
    ''' </summary>
    Public Shared Function CheckCertWithCPV(ByVal bCert As Byte(), ByVal strApiLicense As String, ByRef eCertStatusType As enCertMessageType, ByRef strInvalidCertError As String, ByRef strError As String, Optional ByVal intTimeout As Integer = 30, Optional ByVal ProfileID As Int64 = 0, Optional ByVal sPolicy As String = "") As Boolean
        'This function is called when we check revocation status with CPV.
        'It should initially be called with the PIV security settings(strict).
        'And then again called with weakened security settings.

        Dim bServerEnableLogging As Boolean = True
        Dim bCardAuthLoosened As Boolean = False
        eCertStatusType = enCertMessageType.mtUNDEFINED
        strInvalidCertError = ""
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is required"
            Return False
        End If

        Dim pcoreCPV As PIVCheckAPICore
        Try
            pcoreCPV = New PIVCheckAPICore(strApiLicense)
        Catch ex As Exception
            strError = "Exception creating PIVCheckAPICore: " & ex.Message
            Return False
        End Try

        'Get security settings from DB
        Dim intDbCPVFlags As Integer = 3840 ' in strict mode, this value should be 0 and UseStrictAKIDSKIDChaining=true and UseStrictNameChaining=true
        Dim bDbUseStrictAKIDSKIDChaining As Boolean = False
        Dim bDbUseStrictNameChaining As Boolean = False

        Try
            Dim db As New CDb
            bCardAuthLoosened = db.GetVelocityDBMode(strError)
            If bCardAuthLoosened Then
                bDbUseStrictAKIDSKIDChaining = Convert.ToBoolean(db.GetPIVCertCheckSetting("FRTCValidationOptions", "UseStrictAKIDSKIDChaining", strError, ProfileID))
                bDbUseStrictNameChaining = Convert.ToBoolean(db.GetPIVCertCheckSetting("FRTCValidationOptions", "UseStrictNameChaining", strError, ProfileID))
                intDbCPVFlags = Convert.ToInt32(db.GetPIVCertCheckSetting("FRTCValidationOptions", "CPVFlags", strError, ProfileID))
            End If
            ' Reached only when every DB read succeeds; the catch below leaves db to go out of
            ' scope.
            db = Nothing
        Catch ex As Exception
            ' As in the OCSP path, a settings failure is recorded and the defaults are used.
            strError = strError & "NON PKI Exception: Error fetching Velocity flags: " & ex.Message & "  Using Default settings. "
        End Try

        'We try first in strict mode.
        If bCardAuthLoosened Then
            ' Both calls pass an empty sPolicy as Nothing. A failure falls through to the weakened
            ' pass under the same DB condition as in CheckCertWithOCSP.
            Try
                'First log the security settings
                MyFunctions.WriteToEventLog(String.Format("CPV Parameters in strict mode: UseStrictAKIDSKIDChaining={0}, UseStrictNameChaining={1}, CPVFlags={2}, ProfileID={3}, Policy={4}", True, True, CType(0, CPVFlags), "0", sPolicy), EventLogEntryType.Information)
                'PIV Security Settings
                pcoreCPV.PKIManager.ValidateCPV(bCert, CType(0, CPVFlags), CStr(IIf(sPolicy = "", Nothing, sPolicy)), True, True, True)
            Catch ex As PKIException
                'If the DB settings are not strict, try again with them
                If intDbCPVFlags > 0 Or bDbUseStrictAKIDSKIDChaining = False Or bDbUseStrictNameChaining = False Then GoTo SecondAttempt

                ' With bServerEnableLogging True, this text is replaced at once by the chain built
                ' below, so the "PKI 1" prefix does not reach the caller.
                strInvalidCertError = "PKI 1 exception: " & ex.Message
                If bServerEnableLogging Then
                    strInvalidCertError = "PKI exception: "
                    Dim innerException As Exception = ex
                    'Recursively call inner exceptions and add to error message
                    Do While innerException IsNot Nothing
                        strInvalidCertError = strInvalidCertError & " -->  " & innerException.ToString()
                        innerException = innerException.InnerException
                    Loop
                End If
                ' A strict failure with fully strict DB options is a final invalid verdict,
                ' returned as True.
                eCertStatusType = enCertMessageType.mtInvalidCert
                pcoreCPV.Dispose()
                pcoreCPV = Nothing
                Return True
            Catch ex As Exception
                'If the DB settings are not strict, try again with them
                If intDbCPVFlags > 0 Or bDbUseStrictAKIDSKIDChaining = False Or bDbUseStrictNameChaining = False Then GoTo SecondAttempt

                ' strError is assigned here rather than appended, so any message from the DB reads
                ' is replaced by the exception chain.
                strError = "NON PKI exception: " & ex.Message
                If bServerEnableLogging Then
                    strError = "NON PKI exception: "
                    Dim innerException As Exception = ex
                    'Recursively call inner exceptions and add to error message
                    Do While innerException IsNot Nothing
                        strError = strError & " -->  " & innerException.ToString()
                        innerException = innerException.InnerException
                    Loop
                End If
                eCertStatusType = enCertMessageType.mtCertError
                pcoreCPV.Dispose()
                pcoreCPV = Nothing
                Return False
            End Try
            ' A strict pass that succeeds skips the weakened pass and goes straight to
            ' mtValidCert.
            GoTo ValidCert
        End If

' Unlike the OCSP path, the flags passed in this pass are intDbCPVFlags as is. When the DB mode is
' not loosened, the single pass therefore runs with the initial value 3840 and both chaining
' options False.
SecondAttempt:
        'Now we try again with weakened security settings
        Try
            'First, log the weakened settings
            MyFunctions.WriteToEventLog(String.Format("CPV Parameters in weakened mode: " + _
                                                          "UseStrictAKIDSKIDChaining={0}  " + _
                                                          "UseStrictNameChaining={1}  " + _
                                                          "CPVFlags={2}  " + _
                                                          "ProfileID={3}  " + _
                                                          "Policy={4}", bDbUseStrictAKIDSKIDChaining, bDbUseStrictNameChaining, intDbCPVFlags, ProfileID, sPolicy), EventLogEntryType.Information)
            'Then, weakened settings
            pcoreCPV.PKIManager.ValidateCPV(bCert, CType(intDbCPVFlags, CPVFlags), CStr(IIf(sPolicy = "", Nothing, sPolicy)), True, bDbUseStrictAKIDSKIDChaining, bDbUseStrictNameChaining)
            ' In loosened mode a success here is weak; otherwise the Try ends and flow falls
            ' through to ValidCert.
            If bCardAuthLoosened Then
                eCertStatusType = enCertMessageType.mtValidWeak
                pcoreCPV.Dispose()
                pcoreCPV = Nothing
                Return True
            End If
        Catch ex As PKIException
            ' Replaced by the exception chain on the next lines because bServerEnableLogging is
            ' True.
            strInvalidCertError = "PKI 2 exception: " & ex.Message
            If bServerEnableLogging Then
                strInvalidCertError = "PKI exception: "
                Dim innerException As Exception = ex
                'Recursively call inner exceptions and add to error message
                Do While innerException IsNot Nothing
                    strInvalidCertError = strInvalidCertError & " -->  " & innerException.ToString()
                    innerException = innerException.InnerException
                Loop
            End If
            eCertStatusType = enCertMessageType.mtInvalidCert
            pcoreCPV.Dispose()
            pcoreCPV = Nothing
            Return True
        Catch ex As Exception
            ' Replaces strError in the same way as the strict pass, so earlier DB messages are not
            ' kept.
            strError = "NON PKI exception: " & ex.Message
            If bServerEnableLogging Then
                strError = "NON PKI exception: "
                Dim innerException As Exception = ex
                'Recursively call inner exceptions and add to error message
                Do While innerException IsNot Nothing
                    strError = strError & " -->  " & innerException.ToString()
                    innerException = innerException.InnerException
                Loop
            End If
            eCertStatusType = enCertMessageType.mtCertError
            pcoreCPV.Dispose()
            pcoreCPV = Nothing
            Return False
        End Try
' Shared exit for a strict-pass success and for a non-loosened single-pass success.
ValidCert:
        eCertStatusType = enCertMessageType.mtValidCert
        pcoreCPV.Dispose()
        pcoreCPV = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Parses the raw bytes with X509Certificate and returns its Subject distinguished-name string.
    ''' Data the constructor rejects gives False with the exception message, and strName stays "".
    ''' </summary>
    Public Shared Function GetAuthCertName(ByVal bCert As Byte(), ByRef strName As String, ByRef strError As String) As Boolean
        strError = ""
        strName = ""

        If bCert Is Nothing Then
            strError = "cert data is NULL"
            Return False
        End If
        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing
        Try
            cert = New System.Security.Cryptography.X509Certificates.X509Certificate(bCert)
        Catch ex As Exception
            strError = "Exception loading cert data: " & ex.Message
            Return False
        End Try
        strName = cert.Subject
        ' The certificate is disposed only after Subject has been copied into strName.
        cert.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Quotes each URL and joins them with commas: {"a","b"} gives "'a','b'". Nothing and an empty
    ''' array both give "".
    ''' </summary>
    Public Shared Function GetUrlString(ByVal arrUrls As String()) As String
        If arrUrls Is Nothing = False Then
            Dim sb As New StringBuilder
            For i As Int32 = 0 To arrUrls.Length - 1
                If i > 0 Then sb.Append(",")
                sb.Append("'" & arrUrls(i) & "'")
            Next
            Return sb.ToString
        Else
            Return ""
        End If
    End Function
End Class

''' <summary>
''' Caller-facing wrapper that holds configuration across calls and turns CEvsaTor results into
''' message-type strings. Its Boolean result follows the worker: True means a verdict was produced,
''' whether valid, invalid or warning.
''' </summary>
Public Class CEvsatorValidator
    Private m_strEvsatorLicense As String = ""
    Private m_arrOcspUrls As String() = Nothing
    Private m_strScvpUrl As String = ""
    ''' <summary>
    ''' Kept as text and parsed on every check, so an unparsable or non-positive value falls back to
    ''' 30 seconds each time.
    ''' </summary>
    Private m_strEvsatorTimeout As String = ""
    Private m_strPolicy As String = ""

    ''' <summary>
    ''' The resolver is hooked up before any call into CEvsaTor, so referenced assemblies can be
    ''' loaded from the application folder. It is shared, so the constructor and each check method
    ''' unhook it before they hook it again and it stands once however many validators are made.
    ''' </summary>
    Public Sub New(ByVal strEvsatorLicense As String, ByVal arrOcspUrls As String(), ByVal strScvpUrl As String, ByVal strEvsatorTimeout As String)
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        m_strEvsatorLicense = strEvsatorLicense
        m_arrOcspUrls = arrOcspUrls
        m_strScvpUrl = strScvpUrl
        m_strEvsatorTimeout = strEvsatorTimeout
    End Sub

    ''' <summary>
    ''' Reads the shared SystemID property of PIVCheckAPICore; any exception becomes False with its
    ''' message in strError.
    ''' </summary>
    Public Function GetApiSystemId(ByRef strId As String, ByRef strError As String) As Boolean
        strError = ""
        strId = ""
        Try
            strId = PIVCheckAPICore.SystemID
        Catch ex As System.Exception
            strError = "EvsaTor.PIVCheckAPI.PIVCheckAPICore.SystemID exception: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Downloads a license and returns its License text. An exception gives False and leaves
    ''' strLicense empty; strError is written only on failure.
    ''' </summary>
    Public Function GetTempLicense(ByRef strLicense As String, ByRef strError As String) As Boolean
        strLicense = ""
        Try
            Dim licInfo As LicenseInfo = PIVCheckAPICore.DownloadLicense("")
            strLicense = licInfo.License
        Catch ex As System.Exception
            strError = "Exception: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Convenience overload with ProfileID 0 and no policy or EKU filters.
    ''' </summary>
    Public Function CheckCertWithOcsp(ByVal bCert As Byte(), ByRef strCertName As String, ByRef strCertMsg As String, ByRef strCertMsgType As String, _
                                ByRef strError As String) As Boolean
        Return CheckCertWithOcsp(bCert, strCertName, strCertMsg, strCertMsgType, strError, 0, "", "")
    End Function
    ''' <summary>
    ''' ProfileID, sPolicy and sEKU pass straight through to CEvsaTor.CheckCertWithOCSP, where
    ''' ProfileID selects DB settings and the two strings are split on commas.
    ''' </summary>
    Public Function CheckCertWithOcsp(ByVal bCert As Byte(), ByRef strCertName As String, ByRef strCertMsg As String, ByRef strCertMsgType As String, _
                                ByRef strError As String, ByVal ProfileID As Int64, Optional ByVal sPolicy As String = "", Optional ByVal sEKU As String = "") As Boolean
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        strCertName = ""
        strCertMsg = ""
        strCertMsgType = ""
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is NULL"
            Return False
        End If

        'get name of cert subject
        Dim ErrStr As String = ""
        ' A name lookup failure does not stop validation; the error text is placed in strCertName
        ' instead.
        If CEvsaTor.GetAuthCertName(bCert, strCertName, ErrStr) = False Then
            strCertName = "GetAuthCertName Error: " & ErrStr
        End If

        Dim strInvalidCertError As String = ""
        Dim intTimeout As Integer = 30
        ' Whatever GetInt leaves in intTimeout, any value below 1 becomes 30, so "0" or "-5" both
        ' run with 30.
        MyFunctions.GetInt(m_strEvsatorTimeout, intTimeout)
        If intTimeout < 1 Then intTimeout = 30


        Dim eCertStatusType As CEvsaTor.enCertMessageType

        ' On a False result the type is "unexpected error". strCertMsg then holds whatever
        ' invalid-cert text was gathered, usually empty, and the detail is in strError.
        If CEvsaTor.CheckCertWithOCSP(bCert, m_strEvsatorLicense, m_arrOcspUrls, eCertStatusType, strInvalidCertError, strError, intTimeout, ProfileID, sPolicy, sEKU) = False Then
            strCertMsgType = "unexpected error"
            strCertMsg = strInvalidCertError
            Return False
        Else
            ' Maps the worker status to the message type: valid, invalid (with the library
            ' message) or warning for a weak pass.
            Select Case eCertStatusType
                Case CEvsaTor.enCertMessageType.mtValidCert
                    strCertMsgType = "valid"
                    strCertMsg = "ValidateOCSP returned valid certificate"
                Case CEvsaTor.enCertMessageType.mtInvalidCert
                    strCertMsgType = "invalid"
                    strCertMsg = strInvalidCertError
                Case CEvsaTor.enCertMessageType.mtValidWeak
                    strCertMsgType = "warning"
                    strCertMsg = "ValidateOCSP returned valid certificate with weakened security settings"
                ' Guards against a True result carrying mtUNDEFINED or mtCertError, which the
                ' worker never pairs with True.
                Case Else
                    strError = strError & "Unexpected error; CheckCertWithOCSP returned unrecognized eCertStatusType value '" & eCertStatusType.ToString & "'"
                    Return False
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Convenience overload with ProfileID 0 and no policy.
    ''' </summary>
    Public Function CheckCertWithCPV(ByVal bCert As Byte(), ByRef strCertName As String, ByRef strCertMsg As String, ByRef strCertMsgType As String, _
                                ByRef strError As String) As Boolean
        Return CheckCertWithCPV(bCert, strCertName, strCertMsg, strCertMsgType, strError, 0)
    End Function
    ''' <summary>
    ''' Same flow as CheckCertWithOcsp, without URLs or EKUs. The timeout is parsed and passed on in
    ''' the same way.
    ''' </summary>
    Public Function CheckCertWithCPV(ByVal bCert As Byte(), ByRef strCertName As String, ByRef strCertMsg As String, ByRef strCertMsgType As String, _
                                ByRef strError As String, ByVal ProfileID As Int64, Optional ByVal sPolicy As String = "") As Boolean
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        strCertName = ""
        strCertMsg = ""
        strCertMsgType = ""
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is NULL"
            Return False
        End If

        'get name of cert subject
        Dim ErrStr As String = ""
        If CEvsaTor.GetAuthCertName(bCert, strCertName, ErrStr) = False Then
            strCertName = "GetAuthCertName Error: " & ErrStr
        End If

        Dim strCPVInvalidCertError As String = ""
        Dim intTimeout As Integer = 30
        MyFunctions.GetInt(m_strEvsatorTimeout, intTimeout)
        If intTimeout < 1 Then intTimeout = 30

        Dim eCertStatusType As CEvsaTor.enCertMessageType

        ' The strError filled by the worker is returned unchanged on failure, with "unexpected
        ' error" as the type.
        If CEvsaTor.CheckCertWithCPV(bCert, m_strEvsatorLicense, eCertStatusType, strCPVInvalidCertError, strError, intTimeout, ProfileID, sPolicy) = False Then
            strCertMsgType = "unexpected error"
            strCertMsg = strCPVInvalidCertError
            Return False
        Else
            Select Case eCertStatusType
                Case CEvsaTor.enCertMessageType.mtValidCert
                    strCertMsgType = "valid"
                    strCertMsg = "ValidateCPV returned valid certificate"
                Case CEvsaTor.enCertMessageType.mtInvalidCert
                    strCertMsgType = "invalid"
                    strCertMsg = strCPVInvalidCertError
                Case CEvsaTor.enCertMessageType.mtValidWeak
                    strCertMsgType = "warning"
                    strCertMsg = "ValidateCPV returned valid certificate with weakened security settings"
                Case Else
                    ' Assigned rather than appended, so any worker text in strError is replaced
                    ' here.
                    strError = "Unexpected error; CheckCertWithCPV returned unrecognized eCertStatusType value '" & eCertStatusType.ToString & "'"
                    Return False
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Single-pass SCVP check against the URL given to the constructor; there is no DB lookup and
    ''' no weak outcome.
    ''' </summary>
    Public Function CheckCertWithScvp(ByVal bCert As Byte(), ByRef strCertName As String, ByRef strCertMsg As String, ByRef strCertMsgType As String, ByRef strError As String) As Boolean
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        strCertName = ""
        strCertMsg = ""
        strCertMsgType = ""
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is NULL"
            Return False
        End If

        'get name of cert subject
        Dim ErrStr As String = ""
        If CEvsaTor.GetAuthCertName(bCert, strCertName, ErrStr) = False Then
            strCertName = "GetAuthCertName Error: " & ErrStr
        End If

        Dim scvpInvalidCertError As String = ""
        Dim intTimeout As Integer = 30
        MyFunctions.GetInt(m_strEvsatorTimeout, intTimeout)
        If intTimeout < 1 Then intTimeout = 30

        Dim eCertStatusType As CEvsaTor.enCertMessageType

        ' On failure only strError is set, prefixed with this method's name; strCertMsgType and
        ' strCertMsg stay empty, unlike the OCSP and CPV wrappers.
        If CEvsaTor.CheckCertWithSCVP(bCert, m_strEvsatorLicense, m_strScvpUrl, eCertStatusType, scvpInvalidCertError, strError, intTimeout) = False Then
            strError = "CheckCertWithSCVP failed with error: " & strError
            Return False
        Else
            ' There is no warning case because CheckCertWithSCVP never sets mtValidWeak.
            Select Case eCertStatusType
                Case CEvsaTor.enCertMessageType.mtValidCert
                    strCertMsgType = "valid"
                    strCertMsg = "ValidateSCVP returned valid certificate"
                Case CEvsaTor.enCertMessageType.mtInvalidCert
                    strCertMsgType = "invalid"
                    strCertMsg = scvpInvalidCertError
                Case Else
                    strError = "Unexpected error; CheckCertWithSCVP returned unrecognized eCertStatusType value '" & eCertStatusType.ToString & "'"
                    Return False
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compares the simple name (text before the first comma) of each assembly this one references
    ''' with the requested name. On a match it loads the DLL of that name from AppPath. For example,
    ''' a request for "Foo, Version=…" loads AppPath &amp; "Foo.dll". No separator is inserted, so
    ''' AppPath must already end with one.
    ''' </summary>
    Public Shared Function MyResolveEventHandler(ByVal sender As Object, ByVal args As ResolveEventArgs) As [Assembly]
        'Look for the assembly name.
        For Each MyAssemblyName As AssemblyName In [Assembly].GetExecutingAssembly().GetReferencedAssemblies
            If MyAssemblyName.FullName.Substring(0, MyAssemblyName.FullName.IndexOf(",")) = args.Name.Split(","c)(0) Then
                'Load assembly from a specific path.
                Return [Assembly].LoadFrom(MyFunctions.AppPath & args.Name.Split(","c)(0) & ".dll")
            End If
        Next
        ' Returning Nothing lets the runtime carry on with its normal resolution failure for
        ' assemblies that are not direct references.
        Return Nothing
    End Function
End Class
