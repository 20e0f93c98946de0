Option Explicit On

Partial Public Class CApi
    Class CEnroller
        ''' <summary>
        ''' Imports the card and activates it, then reports the module state, the state of the PIV
        ''' certificate credential and the badge ids. Each step needs the one before it. The first
        ''' failure returns False with the step name prefixed to strError, and earlier steps are not
        ''' undone.
        ''' </summary>
        Public Shared Function ActivatePivCredential(ByVal bCert() As Byte, _
                                                     ByVal bChuid() As Byte, _
                                                     ByVal strPivCardId As String, _
                                                     ByRef strSecurityModuleStatus As String, _
                                                     ByRef strCredentialStatus As String, _
                                                     ByRef arrCurrentBadgeIds() As String, _
                                                     ByRef strError As String) As Boolean
            strError = ""
            strSecurityModuleStatus = ""
            strCredentialStatus = ""
            arrCurrentBadgeIds = Nothing

            '////////////////////////////////////////////////////////////////////////////////////////
            'Firstly, import a certificate which will stand for a piv card of a cardholder. 
            'Then, derive piv alias for the certificate with all the elements of a piv card (ex: fingerprint, printed information, ...)
            'instance will be created under this step.
            'And then link the piv alias to credential/alias profile.
            '-------------------------------------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------------------
            ' Import PIV Certificate
            '----------------------------------------------------------------------------------------------------
            Dim objSecModId As SecurityModuleManagerImpl.SecurityModuleId = Nothing
            If Not ImportPivCert(bCert, bChuid, strPivCardId, objSecModId, strError) Then
                strError = "ImportPivCert failed: " & strError
                Return False
            End If

            '----------------------------------------------------------------------------------------------------
            ' Activate security module
            '----------------------------------------------------------------------------------------------------
            If Not ActivateSecurityModule(objSecModId, strError) Then
                strError = "ActivateSecurityModule failed: " & strError
                Return False
            End If

            '----------------------------------------------------------------------------------------------------
            ' Call getSecurityModule() and return its state
            '----------------------------------------------------------------------------------------------------
            Dim objSecMod As SecurityModuleManagerImpl.SecurityModule = Nothing

            ' The state is read after the ACTIVATE call has returned.
            If Not GetSecurityModule(objSecModId, objSecMod, strError) Then
                strError = "GetSecurityModule failed: " & strError
                objSecModId = Nothing
                Return False
            End If

            strSecurityModuleStatus = objSecMod.state
            If strSecurityModuleStatus = "" Then
                strError = "SecurityModule.state value is blank"
                objSecModId = Nothing
                objSecMod = Nothing
                Return False
            End If

            '----------------------------------------------------------------------------------------------------
            ' Get list of credentials created for this module id
            '----------------------------------------------------------------------------------------------------
            Dim arrCreds() As CredentialManagerService.Credential = Nothing
            Dim fNoCreds As Boolean = False

            ' Uses the default limit of 20 credentials.
            If Not GetCredentialsForModuleId(objSecModId, arrCreds, fNoCreds, strError) Then
                strError = "GetCredentialsForModuleId failed: " & strError
                objSecModId = Nothing
                objSecMod = Nothing
                Return False
            End If

            'Find the piv certificate in the array of credentials
            Dim fPivCredNotFound As Boolean = True ' this flag will only be set to false if we find the piv certificate
            ' With no credentials the loop is skipped and fPivCredNotFound stays True, which leads
            ' to the failure below.
            If Not fNoCreds Then
                'Only proceed if there are credentials.  Skip all this if no creds were found.

                Dim cred As CredentialManagerService.Credential
                For Each cred In arrCreds
                    Dim strCredDescript As String = cred.description
                    ' Matches on the description only, ignoring case. If several credentials
                    ' match, the state of the last one is kept.
                    If LCase(strCredDescript) = LCase(CConstants.CredentialDescription_PIV_AUTHENTICATION) Then
                        '-------------------------------------------------------------------------------------------------------
                        ' Found the PIV certificate credential
                        ' Return the credential's current state
                        '-------------------------------------------------------------------------------------------------------
                        fPivCredNotFound = False

                        strCredentialStatus = cred.state
                        If strCredentialStatus = "" Then
                            strError = "Credential.state value is blank"
                            objSecModId = Nothing
                            objSecMod = Nothing
                            arrCreds = Nothing
                            Return False
                        End If

                        fPivCredNotFound = False

                    End If
                Next cred
            End If

            arrCreds = Nothing
            objSecMod = Nothing

            If fPivCredNotFound Then
                ' The quoted text must match CConstants.CredentialDescription_PIV_AUTHENTICATION,
                ' which ImportPivCert sends as the certificate's description.
                strError = "Unexpected error: imported PIV credential not found with credential description: 'Authentication certificate'"
                Return False
            End If

            '----------------------------------------------------------------------------------------------------
            ' Get the badge ids derived for the security module
            '----------------------------------------------------------------------------------------------------
            If Not GetBadgeIds(objSecModId, arrCurrentBadgeIds, strError) Then
                ' Badge ids are read last. arrCurrentBadgeIds can be Nothing on success when no
                ' ids were found.
                strError = "GetBadgeIds failed: " & strError
                Return False
            End If

            objSecModId = Nothing
            Return True
        End Function


    End Class
End Class
