' Wraps two remote services, a security module manager and a credential manager, in Boolean
' functions that report failure through a ByRef error string instead of throwing. ImportPivCert
' builds a PIV security module from a certificate, a CHUID and a card id, and returns the
' SecurityModuleId that the other module functions need. Each of those functions rejects a Nothing
' id before any client is created. ActivateSecurityModule and DeactivateSecurityModule send a
' process action, GetSecurityModule reads the module back, GetCredentialsForModuleId queries
' credentials by parent module, and GetBadgeIds derives aliases and collects badge ids. Each call
' opens its own client and closes it, using CloseSecClient or CloseCredClient when an exception is
' caught.
Option Explicit On

Partial Public Class CApi
    ''' <summary>
    ''' Sends the ACTIVATE action for the given module. It returns True only if both the service
    ''' call and Close finish without an exception. The action is written as a literal that matches
    ''' CConstants.ProcessAction_ACTIVATE.
    ''' </summary>
    Public Shared Function ActivateSecurityModule(ByVal objSecModId As SecurityModuleManagerImpl.SecurityModuleId, _
                                                  ByRef strError As String) As Boolean
        strError = ""

        ' A Nothing id means no module has been imported yet, so the function fails without
        ' contacting the service.
        If objSecModId Is Nothing Then
            strError = "SecurityModuleId is NULL, please import a credential first"
            Return False
        End If

        Dim objClient As SecurityModuleManagerImpl.SecurityModuleManagerServiceClient = Nothing
        Try
            objClient = New SecurityModuleManagerImpl.SecurityModuleManagerServiceClient()
            objClient.performProcess(objSecModId, "ACTIVATE")
            ' Close is inside the Try, so an error while closing is also reported as an activate
            ' failure. CloseSecClient then retries Close on the same client and ignores any error
            ' from it.
            objClient.Close()
        Catch ex As System.Exception
            strError = "Activate exception: " & ex.Message
            ' CloseSecClient suppresses errors from Close, so the message already placed in
            ' strError is kept.
            CloseSecClient(objClient)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Works like ActivateSecurityModule but sends the DEACTIVATE action, with the same guard,
    ''' client lifetime and error handling.
    ''' </summary>
    Public Shared Function DeactivateSecurityModule(ByVal objSecModId As SecurityModuleManagerImpl.SecurityModuleId, _
                                                    ByRef strError As String) As Boolean
        strError = ""

        If objSecModId Is Nothing Then
            strError = "SecurityModuleId is NULL, please import a credential first"
            Return False
        End If

        Dim objClient As SecurityModuleManagerImpl.SecurityModuleManagerServiceClient = Nothing
        Try
            objClient = New SecurityModuleManagerImpl.SecurityModuleManagerServiceClient()
            objClient.performProcess(objSecModId, "DEACTIVATE")
            objClient.Close()
        Catch ex As System.Exception
            strError = "Deactivate exception: " & ex.Message
            CloseSecClient(objClient)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Holds the strings that are sent to the services or compared with their replies: profile ids,
    ''' application labels, credential descriptions, entry keys, alias parameter ids, process
    ''' actions and states. ImportPivCert and CreateApplication build requests from these values.
    ''' </summary>
    Class CConstants
        Public Const SecurityModuleAlias_CUID As String = "CUID"

        'Component type
        Public Const ComponentType_SMARTCARD_GLOBALPLATFORM As String = "smartcard.globalplatform"
        Public Const ComponentType_PACS_BADGE As String = "pacs.badge"


        'Card's profileId
        Public Const CardProfileid_PIV As String = "piv"
        Public Const CardProfileid_TWIC As String = "twic"
        Public Const CardProfileid_CAC_NG_EP As String = "cac_ng_ep"
        Public Const CardProfileid_CAC As String = "cac"
        Public Const CardProfileid_PIVI As String = "piv-i"


        'Label of application
        Public Const ApplicationLabel_PIV_AUTHENTICATION As String = "Authentication"
        Public Const ApplicationLabel_CARD_AUTHENTICATION As String = "Card Authentication"
        Public Const ApplicationLabel_SIGNATURE As String = "Signature"
        Public Const ApplicationLabel_ENCRYPTION As String = "Encryption"
        Public Const ApplicationLabel_CHUID As String = "CHUID"
        Public Const ApplicationLabel_FINGERPRINT As String = "Fingerprint"
        Public Const ApplicationLabel_FACIAL_IMAGE As String = "Facial Image"
        Public Const ApplicationLabel_PRINTED_INFORMATION As String = "Printed Information"
        Public Const ApplicationLabel_SECURITY_OBJECT As String = "Security Object"

        Public Const ApplicationLabel_TWIC_ENCIPHERED_FINGERPRINT As String = "TWIC Enciphered Fingerprint"
        Public Const ApplicationLabel_TWIC_PRIVACY_KEY As String = "TWIC Privacy Key"
        Public Const ApplicationLabel_CAC_INSTANCE_IDENTIFIER As String = "CAC Instance Identifier"


        'Description of credential
        Public Const CredentialDescription_PIV_AUTHENTICATION As String = "Authentication certificate"
        Public Const CredentialDescription_CARD_AUTHENTICATION As String = "Card authentication certificate"
        Public Const CredentialDescription_CHUID As String = "chuid"
        Public Const CredentialDescription_FINGERPRINT As String = "Fingerprint templates"
        Public Const CredentialDescription_FACIAL_IMAGE As String = "Facial Image"
        Public Const CredentialDescription_PRINTED_INFORMATION As String = "Printed information"
        Public Const CredentialDescription_SECURITY_OBJECT As String = "Security object"

        Public Const CredentialDescription_TWIC_ENCIPHERED_FINGERPRINT As String = "Enciphered Fingerprint Templates"
        Public Const CredentialDescription_TWIC_PRIVACY_KEY As String = "Privacy Key"
        Public Const CredentialDescription_CAC_INSTANCE_IDENTIFIER As String = "CAC Instance Identifier"


        'Useful ProfileId
        Public Const Profileid_PKI_X509 As String = "pki.x509"
        Public Const Profileid_CHUID As String = "chuid"
        Public Const Profileid_PIV_FP As String = "piv.fp"
        Public Const Profileid_PIV_FI As String = "piv.fi"
        Public Const Profileid_PIV_PRINTEDINFO As String = "piv.printedinfo"
        Public Const Profileid_PIV_SECURITY_OBJECT As String = "piv.securityObject"

        Public Const Profileid_TWIC_FP As String = "twic.fp"
        Public Const Profileid_TWIC_TPK As String = "twic.tpk"

        Public Const Profileid_CAC_INSTANCE_IDENTIFIER As String = "cac.iid"

        'keyName
        Public Const EntryKey_CERTIFICATE As String = "certificate"
        Public Const EntryKey_TLV As String = "TLV"
        Public Const EntryKey_CBEFF As String = "cbeff"

        'Process action
        Public Const ProcessAction_ACTIVATE As String = "ACTIVATE"
        Public Const ProcessAction_DEACTIVATE As String = "DEACTIVATE"
        Public Const ProcessAction_DERIVEALIASES As String = "DERIVEALIASES"

        'SecurityModuleAlias
        Public Const SecurityModuleAlias_BADGEID As String = "BadgeId"

        'WalletAlias
        Public Const WalletAlias_CARDHOLDERNAME As String = "CardHolderName"

        'Audit record
        Public Const AuditRecord_TRANSACTIONID As String = "TransactionId"
        Public Const AuditRecord_SEQUENCE_NUMBER As String = "SequenceNumber"
        Public Const AuditRecord_READERID As String = "ReaderId"
        Public Const AuditRecord_CREDID As String = "CredIdentifier"
        Public Const AuditRecord_CARDHOLDERNAME As String = "CardHolderName"

        'Security Module state
        Public Const SecurityModuleState_ACTIVE As String = "ACTIVE"
        Public Const SecurityModuleState_INACTIVE As String = "INACTIVE"
    End Class

    Public Enum AuthenticationPolicyId As Integer
        FASC_N
        CHUID
        CAK
        PKI_PIN
        CHUID_BIO
        CAK_BIO
        PKI_PIN_BIO
    End Enum

    ''' <summary>
    ''' Asks the service to derive aliases for the module, then reads the module back and collects
    ''' the value of every BadgeId parameter in its first alias. When no badge id is found it still
    ''' returns True but leaves arrIds as Nothing, so callers must check for Nothing rather than for
    ''' an empty array.
    ''' </summary>
    Public Shared Function GetBadgeIds(ByVal objModId As SecurityModuleManagerImpl.SecurityModuleId, _
                                       ByRef arrIds() As String, _
                                       ByRef strError As String) As Boolean
        strError = ""
        arrIds = Nothing

        If objModId Is Nothing Then
            strError = "SecurityModuleId is NULL, please import a credential first"
            Return False
        End If

        Dim objSecClient As SecurityModuleManagerImpl.SecurityModuleManagerServiceClient = Nothing
        Try
            objSecClient = New SecurityModuleManagerImpl.SecurityModuleManagerServiceClient()

            ' Derivation must run before getSecurityModule so that the aliases read below include
            ' the derived badge ids. The same client stays open for that read.
            objSecClient.performProcess(objModId, "DERIVEALIASES")
        Catch ex As System.Exception
            strError = "DeriveAliases Exception: " & ex.Message
            CloseSecClient(objSecClient)
            Return False
        End Try


        ' Microsoft.VisualBasic.Collection is 1-based, which is why the copy loop below runs from
        ' 1 to Count and writes each item to index x - 1.
        Dim colIds As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection()

        Try
            ' If this read throws, the Catch closes the client and returns False, and none of the
            ' ids collected so far are handed back.
            Dim objSecMod As SecurityModuleManagerImpl.SecurityModule = objSecClient.getSecurityModule(objModId)

            ' Only aliases(0) is inspected, so badge ids held in any later alias are not returned.
            If Not objSecMod.aliases Is Nothing AndAlso objSecMod.aliases.Length > 0 Then

                'find first alias (each alias has a different security module component type)
                Dim objSecModAlias As SecurityModuleManagerImpl.SecurityModuleAlias = objSecMod.aliases(0)

                If Not objSecModAlias.platformIds Is Nothing Then
                    Dim pParam As SecurityModuleManagerImpl.Parameter
                    For Each pParam In objSecModAlias.platformIds
                        ' Equals compares ordinally and is case-sensitive, so a parameter id of
                        ' "badgeid" would be skipped.
                        If pParam.id.Equals("BadgeId") Then
                            colIds.Add(pParam.value)
                        End If
                    Next pParam
                End If
            End If
        Catch ex As System.Exception
            strError = "Exception checking for badge ids: " & ex.Message
            CloseSecClient(objSecClient)
            Return False
        End Try


        CloseSecClient(objSecClient)

        ' For example, two badge ids give ReDim arrIds(1), and collection items 1 and 2 are copied
        ' to arrIds(0) and arrIds(1).
        If colIds.Count > 0 Then
            ReDim arrIds(colIds.Count - 1)

            Dim x As Integer
            For x = 1 To colIds.Count
                arrIds(x - 1) = colIds.Item(x)
            Next x
        End If

        colIds = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Finds credentials whose parentSecurityModule property equals the module's id string. It
    ''' passes Nothing, 0 and intMaxCredentialCount (20 unless given) as the remaining
    ''' findCredentials arguments. A True return with fNoCredentials set means the query succeeded
    ''' but matched nothing, which is different from a failure.
    ''' </summary>
    Public Shared Function GetCredentialsForModuleId(ByVal objModId As SecurityModuleManagerImpl.SecurityModuleId, _
                                                     ByRef arrCreds() As CredentialManagerService.Credential, _
                                                     ByRef fNoCredentials As Boolean, _
                                                     ByRef strError As String, _
                                                     Optional ByVal intMaxCredentialCount As Integer = 20) As Boolean
        arrCreds = Nothing
        fNoCredentials = False
        strError = ""

        If objModId Is Nothing Then
            strError = "SecurityModuleId is NULL, please import a credential first"
            Return False
        End If

        Dim objCredClient As CredentialManagerService.CredentialManagerServiceClient = Nothing

        Try
            Dim eqC As New CredentialManagerService.EqualCriterion()
            Dim cProp As New CredentialManagerService.CredentialProperty()
            cProp.property = CredentialManagerService.CredentialEnum.parentSecurityModule
            ' Under XML serialization, a value-type field is written only when its Specified flag
            ' is True. Without this flag the criterion would go out with no property.
            cProp.propertySpecified = True
            eqC.property = cProp
            eqC.value = objModId.id

            objCredClient = New CredentialManagerService.CredentialManagerServiceClient()

            arrCreds = objCredClient.findCredentials(eqC, Nothing, 0, intMaxCredentialCount)
            ' CloseCredClient sets the ByRef variable to Nothing, so after a successful query the
            ' client is not closed a second time.
            CloseCredClient(objCredClient)
        Catch ex As System.Exception
            strError = "Exception: " & ex.Message
            CloseCredClient(objCredClient)
            Return False
        End Try

        ' Both a Nothing result and a zero-length array count as no credentials.
        fNoCredentials = True
        If Not arrCreds Is Nothing Then
            If arrCreds.Length > 0 Then
                fNoCredentials = False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Closes a credential client, suppressing any error from Close, then clears the caller's
    ''' variable through ByRef. Passing Nothing does nothing, so it is safe to call from a Catch
    ''' block whether or not the client was created.
    ''' </summary>
    Private Shared Sub CloseCredClient(ByRef objClient As CredentialManagerService.CredentialManagerServiceClient)
        If objClient Is Nothing Then Exit Sub

        On Error Resume Next
        objClient.Close()
        On Error GoTo 0

        objClient = Nothing
    End Sub

    ''' <summary>
    ''' Does the same for a security module client. It is Public, so code outside this class can
    ''' also use it to release a client.
    ''' </summary>
    Public Shared Sub CloseSecClient(ByRef objClient As SecurityModuleManagerImpl.SecurityModuleManagerServiceClient)
        If objClient Is Nothing Then Exit Sub

        On Error Resume Next
        objClient.Close()
        On Error GoTo 0

        objClient = Nothing
    End Sub

    ''' <summary>
    ''' Reads the module record for the id. A Nothing result from the service is treated as a
    ''' failure, so on a True return objSecMod is never Nothing; the enroller relies on this when it
    ''' reads objSecMod.state.
    ''' </summary>
    Public Shared Function GetSecurityModule(ByVal objSecModId As SecurityModuleManagerImpl.SecurityModuleId, _
                                             ByRef objSecMod As SecurityModuleManagerImpl.SecurityModule, _
                                             ByRef strError As String) As Boolean
        objSecMod = Nothing
        strError = ""

        If objSecModId Is Nothing Then
            strError = "SecurityModuleId is NULL, please import a credential first"
            Return False
        End If

        Dim objClient As SecurityModuleManagerImpl.SecurityModuleManagerServiceClient = Nothing
        Try
            objClient = New SecurityModuleManagerImpl.SecurityModuleManagerServiceClient()
            objSecMod = objClient.getSecurityModule(objSecModId)
            objClient.Close()
            objClient = Nothing
        Catch ex As System.Exception
            strError = "getSecurityModule exception: " & ex.Message
            CloseSecClient(objClient)
            Return False
        End Try

        If objSecMod Is Nothing Then
            strError = "SecurityModule object returned by getSecurityModule is NULL"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds one SerializableSecurityModule with profile id "piv", a single
    ''' smartcard.globalplatform alias whose CUID parameter is the card id, and one component
    ''' holding two applications. The first application holds the certificate (pki.x509, entry key
    ''' "certificate") and the second holds the CHUID (chuid, entry key "TLV"). It then imports the
    ''' module and hands back the new id.
    ''' </summary>
    Public Shared Function ImportPivCert(ByVal bCert() As Byte, _
                                       ByVal bChuid() As Byte, _
                                       ByVal strPivCardId As String, _
                                       ByRef objSecModId As SecurityModuleManagerImpl.SecurityModuleId, _
                                       ByRef strError As String) As Boolean
        strError = ""
        objSecModId = Nothing

        If bCert Is Nothing Then
            strError = "cert data is NULL"
            Return False
        End If
        If bChuid Is Nothing Then
            strError = "chuid data is NULL"
            Return False
        End If
        ' In Visual Basic, comparing with "" is also True when the string is Nothing, so a missing
        ' card id is rejected here as well.
        If strPivCardId = "" Then
            strError = "Piv Card Id is blank"
            Return False
        End If

        '///////////////////////////////////////////////////////////////
        '1. Convert binary data to base64 encoded strings for importing
        Dim strCert = System.Convert.ToBase64String(bCert)
        ' The binary data is carried as Base64 text because CreateApplication stores each entry
        ' value as a String.
        Dim strChuid As String = System.Convert.ToBase64String(bChuid)


        Dim objSecModData As SecurityModuleManagerImpl.SerializableSecurityModule

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        '2. Populate objSecModData object with serial number, credential profile id, and piv card id for the alias.
        Try
            objSecModData = New SecurityModuleManagerImpl.SerializableSecurityModule()
        Catch ex As System.Exception
            strError = "Exception creating SerializableSecurityModule: " & ex.Message
            Return False
        End Try


        Dim objProfileId As SecurityModuleManagerImpl.ProfileId
        Try
            objProfileId = New SecurityModuleManagerImpl.ProfileId()
        Catch ex As System.Exception
            strError = "Exception creating ProfileId: " & ex.Message
            Return False
        End Try

        'Add credential profile id to the objSecModData.profileId.id data member for the PKI certificate
        objProfileId.id = CApi.CConstants.CardProfileid_PIV
        ' The "piv" profile applies to the whole module, while CreateApplication sets separate
        ' ProfileId objects for each credential and application.
        objSecModData.profileId = objProfileId


        '/////////////////////////////////////////////////////////////
        ' Build alias array
        '/////////////////////////////////////////////////////////////

        Dim arrSecModAliases(0) As SecurityModuleManagerImpl.SecurityModuleAlias
        ' The alias carries the card id as its CUID platform parameter and uses the same component
        ' type as the component built below.
        Dim objSecModAlias As SecurityModuleManagerImpl.SecurityModuleAlias = New SecurityModuleManagerImpl.SecurityModuleAlias()

        Dim arrParams(0) As SecurityModuleManagerImpl.Parameter
        Dim objParam As SecurityModuleManagerImpl.Parameter = New SecurityModuleManagerImpl.Parameter()
        objParam.id = CApi.CConstants.SecurityModuleAlias_CUID
        objParam.value = strPivCardId
        arrParams(0) = objParam

        'Add alias to the objSecMod.aliases array
        objSecModAlias.securityModuleComponentType = CApi.CConstants.ComponentType_SMARTCARD_GLOBALPLATFORM
        objSecModAlias.platformIds = arrParams
        arrSecModAliases(0) = objSecModAlias
        objSecModData.aliases = arrSecModAliases


        '/////////////////////////////////////////////////////////////
        '3. Build applications array
        '/////////////////////////////////////////////////////////////

        Dim arrApps(1) As SecurityModuleManagerImpl.SerializableApplication

        '4. First object in the array is certificate, second object is chuid
        'Create 2 credentials in the data object
        arrApps(0) = CreateApplication(CConstants.Profileid_PKI_X509, _
                                      CConstants.Profileid_PKI_X509, _
                                      CConstants.CredentialDescription_PIV_AUTHENTICATION, _
                                      CConstants.ApplicationLabel_PIV_AUTHENTICATION, _
                                      CConstants.EntryKey_CERTIFICATE, _
                                      strCert)

        ' The CHUID goes into the second of the two slots (Dim arrApps(1) declares upper bound 1),
        ' after the certificate in slot 0. The enroller later finds the certificate credential by
        ' its description, not by its position.
        arrApps(1) = CreateApplication(CConstants.Profileid_CHUID, _
                                       CConstants.Profileid_CHUID, _
                                       CConstants.CredentialDescription_CHUID, _
                                       CConstants.ApplicationLabel_CHUID, _
                                       CConstants.EntryKey_TLV, _
                                       strChuid)


        '/////////////////////////////////////////////////////////////
        ' Add applications to security module
        '/////////////////////////////////////////////////////////////
        Dim objSecModComp As SecurityModuleManagerImpl.SerializableSecurityModuleComponent = New SecurityModuleManagerImpl.SerializableSecurityModuleComponent()
        objSecModComp.type = CConstants.ComponentType_SMARTCARD_GLOBALPLATFORM
        objSecModComp.applications = arrApps

        Dim arrComps(0) As SecurityModuleManagerImpl.SerializableSecurityModuleComponent
        arrComps(0) = objSecModComp
        ' The module gets exactly one component, and both applications live inside it.
        objSecModData.securityModuleComponents = arrComps


        '//////////////////////////////////////////////////////////////
        ' Import security module to PAM
        '//////////////////////////////////////////////////////////////
        Dim objClient As SecurityModuleManagerImpl.SecurityModuleManagerServiceClient = Nothing
        Try
            objClient = New SecurityModuleManagerImpl.SecurityModuleManagerServiceClient()
            ' If importSecurityModule throws, objSecModId keeps the Nothing assigned at the start,
            ' so a failed import never hands back an id.
            objSecModId = objClient.importSecurityModule(objSecModData)
            objClient.Close()
            objClient = Nothing
        Catch ex As System.Exception
            strError = "Exception importing security module: " & ex.Message
            CloseSecClient(objClient)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Wraps one value in the nesting the service expects: an Entry (key and value) inside a single
    ''' Credential with its own profile id and description, inside a SerializableApplication with a
    ''' label. ImportPivCert passes the same profile id for both the credential and the application
    ''' in both of its calls.
    ''' </summary>
    Private Shared Function CreateApplication(ByVal iCredProfileId As String, _
                                              ByVal iApplProfileId As String, _
                                              ByVal iDescription As String, _
                                              ByVal iApplicationLabel As String, _
                                              ByVal iEntryKey As String, _
                                              ByVal iEntryValue As String) As SecurityModuleManagerImpl.SerializableApplication

        Dim arrCreds(0) As SecurityModuleManagerImpl.Credential
        Dim objCred As SecurityModuleManagerImpl.Credential = New SecurityModuleManagerImpl.Credential()

        Dim arrEntries(0) As SecurityModuleManagerImpl.Entry
        Dim objEntry As SecurityModuleManagerImpl.Entry = New SecurityModuleManagerImpl.Entry()
        objEntry.key = iEntryKey
        objEntry.value = iEntryValue
        arrEntries(0) = objEntry
        objCred.elements = arrEntries

        Dim objProfileId As SecurityModuleManagerImpl.ProfileId = New SecurityModuleManagerImpl.ProfileId()
        objProfileId.id = iCredProfileId
        objCred.profileId = objProfileId

        objCred.description = iDescription

        arrCreds(0) = objCred

        Dim objProfileId2 As SecurityModuleManagerImpl.ProfileId = New SecurityModuleManagerImpl.ProfileId()
        objProfileId2.id = iApplProfileId

        Dim objApp As SecurityModuleManagerImpl.SerializableApplication = New SecurityModuleManagerImpl.SerializableApplication()
        objApp.profileId = objProfileId2
        objApp.label = iApplicationLabel
        objApp.credentials = arrCreds

        Return objApp
    End Function

End Class
