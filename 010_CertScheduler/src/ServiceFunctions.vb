' Loads the certificate scheduler's settings, runs a polling loop that starts certificate checks
' on a fixed interval, and shuts that loop down in an orderly way. RunService calls DoInit, which
' merges three XML configuration roots into one in-memory document. DoInit then reads each setting
' either from database settings or from that XML, depending on the mode reported by a temporary
' CDb, and stores the results in shared globals. On success StartServer marks initialisation as
' done and polls every five seconds, starting at most one worker thread that runs
' CCert.CheckAllUserCredentialCertificates. Setting g_fShutdown through DoServerShutdown ends the
' loop; the worker thread is then waited on, and the service start and stop are logged through
' LogSchedulerEventToVelocity.
Option Explicit On

Imports System.Xml

''' <summary>
''' Service entry and setup logic; every value DoInit resolves is published through globals that
''' StartServer and the certificate-check worker read.
''' </summary>
Module ServiceFunctions
    ''' <summary>
    ''' In-memory document whose single root element holds copies of the child nodes of all three
    ''' configuration roots, so a setting can be found whichever root it came from.
    ''' </summary>
    Dim m_docConfig As System.Xml.XmlDocument
    ''' <summary>
    ''' Check interval in minutes. DoInit always overwrites it, and StartServer multiplies it by 60
    ''' to get seconds; 0 or less means no check ever starts.
    ''' </summary>
    Dim m_intCheckInterval As Integer = 10
    ''' <summary>
    ''' Connection string built by DoInit; it is reused for g_objDb and echoed in the startup
    ''' summary.
    ''' </summary>
    Dim m_strConnString As String = ""

    ''' <summary>
    ''' Runs the whole service lifetime on the caller's thread: it initialises, blocks inside
    ''' StartServer until shutdown is signalled, then releases the mutex.
    ''' </summary>
    Public Sub RunService()
        ' Registered first so that an exception escaping any thread, including the worker thread,
        ' is written to the event log.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CatchUnhandledDomainException
        Dim strError As String = ""
        ' A failed init is reported three ways: in the text log, in the event log, and as a failed
        ' CInitInfo that GetInitInfo callers can read.
        If Not DoInit(strError) Then
            MyGlobals.Log("Error in DoInit:" & strError, 0)
            MyFunctions.WriteToEventLog("DoInit failed with error: " & strError, EventLogEntryType.Error)
            DoTerminate()
            ' Published after DoTerminate so readers see the failure message; StartServer is never
            ' reached on this path.
            SetInitInfo(New MyGlobals.CInitInfo(False, "DoInit failed with error: " & strError))
            Return
        End If

        'do NOT call DoTerminate here, else WindowsService1.OnStop will hang up
        StartServer()
        ' Runs only after the StartServer loop has exited and the worker thread has finished or
        ' been aborted.
        DoTerminate()
        '*** return to WindowsService1.OnStop() 
    End Sub

    ''' <summary>
    ''' Signals shutdown only; the polling loop sees the flag within about five seconds, and
    ''' RunService then returns.
    ''' </summary>
    Public Sub DoServerShutdown()
        ' Read by StartServer on every loop pass.
        g_fShutdown = True  'attempt to exit service gracefully
    End Sub

    ''' <summary>
    ''' Returns True only when every required setting was resolved; on False, strError carries the
    ''' reason. Any exception, including a failed CType or CInt on a database value, is caught at
    ''' the end and turned into False with the exception message. The order matters: g_objDb must
    ''' exist before the later DB-mode reads that go through it, and g_eCheckCertApi and
    ''' g_eCheckCertType must be set before the checks that depend on them.
    ''' </summary>
    Private Function DoInit(ByRef strError As String) As Boolean
        Try
            strError = ""

            'get velocity db mode
            Dim objTempDb As New CDb
            ' The temporary CDb is used only for setting lookups. A non-empty strError means the
            ' mode could not be read, and init stops before anything else is touched.
            Dim fVelocityDbMode As Boolean = objTempDb.GetVelocityDBMode(strError)
            If strError <> "" Then
                Return False
            End If

            'create the terminal services mutex
            CreateMutex(g_mFile)

            'create config doc
            m_docConfig = New System.Xml.XmlDocument
            ' The root element is named "config"; the later SelectSingleNode and GetChildNode
            ' calls look up direct children of it.
            Dim elnRoot As System.Xml.XmlNode = m_docConfig.CreateElement("config")
            m_docConfig.AppendChild(elnRoot)

            'populate config doc
            Dim elnVar As System.Xml.XmlNode
            Dim strVar As String
            ' In scheduler-service mode, the three roots are fetched here and any failure aborts.
            ' In other modes they must already have been filled in by the caller, and a Nothing
            ' root aborts with its own message.
            If g_eCCServerMode = VelConfig.CConfig.enCCServerMode.ccmCCSchedulerSvc Then
                ' Roots are merged in a fixed order (app config, cert check, main config). When a
                ' name appears in more than one root, SelectSingleNode returns the first match, so
                ' the app config copy is found first.
                If Not VelConfig.CConfig.GetCertSchedulerConfig(g_ndConfigRoot, strError) Then
                    strError = "GetCertSchedulerConfig failed: " & strError
                    Return False
                End If
                ' ImportNode with deep = True copies each node and its subtree into m_docConfig,
                ' so the source roots are not moved or changed.
                For Each ndXml As System.Xml.XmlNode In g_ndConfigRoot.ChildNodes
                    elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
                Next
                If Not VelConfig.CConfig.GetCertCheckConfig(g_ndCertCheckConfigRoot, strError) Then
                    strError = "GetCertCheckConfig failed: " & strError
                    Return False
                End If
                For Each ndXml As System.Xml.XmlNode In g_ndCertCheckConfigRoot.ChildNodes
                    elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
                Next
                If Not VelConfig.CConfig.GetVelocityConfig(g_ndVelocityConfigRoot, strError) Then
                    strError = "GetVelocityConfig failed: " & strError
                    Return False
                End If
                For Each ndXml As System.Xml.XmlNode In g_ndVelocityConfigRoot.ChildNodes
                    elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
                Next
            Else
                ' Unlike the branch above, no fetch is attempted here; a missing root is treated
                ' as a setup error.
                If g_ndConfigRoot Is Nothing Then
                    strError = "app config root data not set"
                    Return False
                End If
                For Each ndXml As System.Xml.XmlNode In g_ndConfigRoot.ChildNodes
                    elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
                Next
                If g_ndCertCheckConfigRoot Is Nothing Then
                    strError = "CertCheck config root data not set"
                    Return False
                End If
                For Each ndXml As System.Xml.XmlNode In g_ndCertCheckConfigRoot.ChildNodes
                    elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
                Next
                If g_ndVelocityConfigRoot Is Nothing Then
                    strError = "Velocity config root data not set"
                    Return False
                End If
                For Each ndXml As System.Xml.XmlNode In g_ndVelocityConfigRoot.ChildNodes
                    elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
                Next
            End If

            'get velocity configuration variables
            ' encrypted variables should be stored as encrypted hex strings,
            ' and the 'plaintext' attribute should be set to "0" or "false" on the element. 
            Dim intVal As Integer

            'standard check interval (translate to minutes)
            If fVelocityDbMode Then
                ' Database values are summed without a range check, so hours 2 and minutes 30 give
                ' 150; a row that CType cannot convert throws, and the outer Catch returns False.
                Dim t1 As Integer = CType(objTempDb.GetVelocityDBSetting("certScheduler", "checkIntervalHours", 0), Integer)
                ' The result is assigned directly, so zero or negative totals pass through to
                ' StartServer, which then warns and never checks.
                m_intCheckInterval = CType(objTempDb.GetVelocityDBSetting("certScheduler", "checkIntervalMinutes", 0), Integer) +
                                     (t1 * 60)
            Else
                'Legacy App Config
                Dim intMins As Integer = 0
                ' Non-numeric values and values of 0 or less are ignored, so each part adds
                ' nothing. For example, minutes 30 and hours 2 give 30 + 120 = 150, while minutes
                ' "abc" and hours 1 give 60.
                elnVar = elnRoot.SelectSingleNode("checkIntervalMinutes")
                If elnVar IsNot Nothing Then
                    If MyFunctions.GetInt(elnVar.InnerText, intVal) Then
                        If intVal > 0 Then
                            intMins = intVal
                        End If
                    End If
                End If
                ' Hours are added to any minutes already read, not used in place of them.
                elnVar = elnRoot.SelectSingleNode("checkIntervalHours")
                If elnVar IsNot Nothing Then
                    If MyFunctions.GetInt(elnVar.InnerText, intVal) Then
                        If intVal > 0 Then
                            intMins += intVal * 60
                        End If
                    End If
                End If
                ' If both entries are missing or invalid, the interval becomes 0, not the field's
                ' initial 10.
                m_intCheckInterval = intMins
            End If

            'velocity database settings (uses builtin integrated security for db access)
            Dim strDatabase As String
            Dim strSqlServer As String
            Dim strAppRole As String
            Dim strAppRolePw As String
            ' In app-config mode the role password goes through GetEncryptedConfigValue, which
            ' returns the value run through EncryptString in decrypt mode unless the element is
            ' marked plaintext. In DB mode all four values come from fields already on objTempDb.
            If Not fVelocityDbMode Then
                'Legacy App.Config
                strDatabase = GetConfigValue(elnRoot, "database")
                strSqlServer = GetConfigValue(elnRoot, "sqlServer")
                strAppRole = GetConfigValue(elnRoot, "appRole")
                strAppRolePw = GetEncryptedConfigValue(elnRoot, "appRolePassword")
            Else
                strDatabase = objTempDb.m_strDbName
                strSqlServer = objTempDb.m_strSqlServerName
                strAppRole = objTempDb.m_strAppRole
                strAppRolePw = objTempDb.m_strAppRolePassword
            End If

            ' Uses integrated security, so the service account's Windows identity opens the
            ' connection; pooling is off and each connect waits at most 15 seconds.
            m_strConnString = "Server=" & strSqlServer & ";Database=" & strDatabase & ";Trusted_Connection=yes"
            m_strConnString &= ";Connect Timeout=15;Pooling=False"
            ' This is the shared database object used by the rest of DoInit, StartServer and the
            ' check worker; objTempDb is only used for reading settings.
            g_objDb = New CDb(m_strConnString, strAppRole, strAppRolePw, strDatabase, strSqlServer)

            strVar = ""
            ' Stored globally so that code outside DoInit can tell which settings source was used.
            g_VelocityDBConfigMode = fVelocityDbMode

            strVar = ""
            ' A lookup error is logged, but init still continues with whatever value was returned.
            g_VelocityFICAMMode = objTempDb.GetFICAMMode(strVar)
            If strVar <> "" Then
                LogError(strVar, True, False, False)
            End If

            strVar = ""
            ' OCSPfailover is always read from the database, whichever config mode is in use. A
            ' missing row reads as False; True/False and 1/0 are both taken.
            g_bOCSPFailOver = CBool(If(objTempDb.GetVelocityDBSetting("certCheckApi", "OCSPfailover", 0), "False"))
            If strVar <> "" Then
                LogError(strVar, True, False, False)
            End If

            'invalid certificate action
            strVar = ""
            ' In app-config mode only "disable" (any case) selects caDisable; an empty value
            ' quietly means do nothing, and any other text is logged and also means do nothing.
            If Not fVelocityDbMode Then
                strVar = LCase(GetConfigValue(elnRoot, "invalidCertAction"))
                If strVar = "disable" Then
                    g_eInactiveAction = enInactiveCertAction.caDisable
                Else
                    If strVar <> "" Then
                        LogError("unrecognized 'invalidCertAction' value: '" & strVar & "', credentials for invalid certificates will be ignored; (valid values are 'disable','')", True, True, False)
                    End If
                    g_eInactiveAction = enInactiveCertAction.caDoNothing
                End If
            Else
                ' Database values are stored zero-based and shifted by one into the enum, so a
                ' stored 0 becomes the member whose numeric value is 1. The same +1 mapping is
                ' used for every enum read from the database below.
                g_eInactiveAction = CType(CInt(objTempDb.GetVelocityDBSetting("certScheduler", "invalidCertAction", 0)) + 1,
                    enInactiveCertAction)
            End If

            'valid certificate action
            If Not fVelocityDbMode Then
                strVar = LCase(GetConfigValue(elnRoot, "validCertAction"))
                If strVar = "enable" Then
                    g_eActiveAction = enActiveCertAction.caEnable
                Else
                    If strVar <> "" Then
                        LogError("unrecognized 'validCertAction' value: '" & strVar &
                                 "', credentials for valid certificates will be ignored; (valid values are 'enable','')", True, True, True)
                    End If
                    g_eActiveAction = enActiveCertAction.caDoNothing
                End If
            Else
                ' Same zero-based-to-enum shift as the invalid action; a non-numeric value makes
                ' CInt throw, which fails init.
                g_eActiveAction = CType(CInt(objTempDb.GetVelocityDBSetting("certScheduler", "validCertAction", 0)) + 1,
                    enActiveCertAction)
            End If


            'schedule type
            If Not fVelocityDbMode Then
                ' Matching is case-insensitive because of LCase; "PIV" and "piv" both select
                ' cdPiv.
                strVar = LCase(GetConfigValue(elnRoot, "credentialDescriptions"))
                Select Case strVar
                    Case "all"
                        g_eCredentialDescription = enCredentialDescription.cdAll
                    Case "piv"
                        g_eCredentialDescription = enCredentialDescription.cdPiv
                    ' An empty or unknown value falls back to cdPiv; only a non-empty unknown
                    ' value is logged.
                    Case Else
                        g_eCredentialDescription = enCredentialDescription.cdPiv
                        If strVar <> "" Then
                            LogError(
                                "uncrecognized 'credentialDescriptions' value: '" & strVar &
                                "', default description type is 'piv'; (valid values are 'all','piv'", True, True, True)
                        End If
                End Select
            Else
                ' No validation is done here, so a stored value outside the enum range is cast as
                ' is.
                g_eCredentialDescription = CType(CInt(objTempDb.GetVelocityDBSetting("certScheduler", "credentialDescriptions", 0)) + 1, enCredentialDescription)
            End If

            'ignore descriptions (comma delimited)
            g_strIgnoreCredentialDescription = If(Not fVelocityDbMode,
                GetConfigValue(elnRoot, "ignoreCredentialDescription"),
                objTempDb.GetVelocityDBSetting("certScheduler", "ignoreCredentialDescription", 0))


            'write text log?
            Dim bVal As Boolean
            ' If the value cannot be parsed as a boolean, g_fWriteTextLog keeps whatever value it
            ' already had.
            If Not fVelocityDbMode Then
                strVar = GetConfigValue(elnRoot, "textLog")
                If GetBool(strVar, bVal) Then
                    g_fWriteTextLog = bVal
                End If
            Else
                ' CType to Boolean accepts "True"/"False" and numeric text; other text throws into
                ' the outer Catch.
                g_fWriteTextLog = CType(objTempDb.GetVelocityDBSetting("certScheduler", "textLog", 0), Boolean)
            End If

            'max size of log file (if log file is written)
            Dim strTemp As String
            ' In app-config mode a missing, non-numeric or non-positive size leaves the existing
            ' g_lngMaxLogFileSize unchanged.
            If Not fVelocityDbMode Then
                strVar = GetConfigValue(elnRoot, "maxLogSize")
                If GetInt(strVar, intVal) Then
                    If intVal > 0 Then
                        g_lngMaxLogFileSize = intVal
                    End If
                End If
            Else
                strTemp = objTempDb.GetVelocityDBSetting("certCheckApi", "logBackupCount", 0)

                ' Set Defaults/Min values if not set (Vel Mode only)
                If strTemp = "" Then
                    ' An empty backup-count setting defaults to 1; any non-empty value must
                    ' convert to Integer or init fails.
                    g_lngMaxBackupLogFiles = 1
                Else
                    g_lngMaxBackupLogFiles = CType(strTemp, Integer)
                End If

                ' The size is reported in MB in the startup summary; an empty setting defaults to
                ' 100.
                strTemp = objTempDb.GetVelocityDBSetting("certCheckApi", "maxLogSize", 0)

                ' Set Defaults/Min values if not set (Vel Mode only)
                If strTemp = "" Then
                    g_lngMaxLogFileSize = 100
                Else
                    g_lngMaxLogFileSize = CType(strTemp, Integer)
                End If
            End If

            'number of backup log files that are kept (if log file is written)
            'NOTE: Added to legacy app.config
            If Not fVelocityDbMode Then
                ' Here 0 is accepted, unlike maxLogSize, which needs a value above 0; a negative
                ' or non-numeric value leaves the earlier count unchanged.
                strVar = GetConfigValue(elnRoot, "logBackupCount")
                If GetInt(strVar, intVal) Then
                    If intVal >= 0 Then
                        g_lngMaxBackupLogFiles = intVal
                    End If
                End If
            End If

            'get the optional CertValidator assembly path
            If Not fVelocityDbMode Then
                ' Cleared first so the fallback below applies when the configured path is empty or
                ' rejected by GetValidPathString.
                g_strCertValidatorAssemblyPath = ""
                strVar = GetConfigValue(elnRoot, "certValidatorPath")
                strVar = GetValidPathString(strVar)

                If strVar <> "" Then
                    g_strCertValidatorAssemblyPath = strVar
                End If
            End If
            'default to a subfolder if path was not specified
            If g_strCertValidatorAssemblyPath = "" Then
                ' In DB mode nothing above assigns the path, so the fallback applies whenever the
                ' global is still empty at this point.
                g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"
            End If

            'which check cert api are we using?
            Dim strApiMode As String = ""
            Dim strType As String = ""
            ' In app-config mode a missing or unrecognised API name is fatal; the match is
            ' case-insensitive.
            If Not fVelocityDbMode Then
                elnVar = GetChildNode(elnRoot, "certCheckApi")
                If elnVar Is Nothing Then
                    strError = "'certCheckApi' value not found; must be one of either 'corestreet' or 'evsator'"
                    Return False
                Else
                    'only one api can be used at a time
                    strApiMode = elnVar.InnerText
                    Select Case LCase(strApiMode)
                        Case "corestreet"
                            g_eCheckCertApi = enCheckCertApi.cmCorestreet
                        Case "evsator"
                            g_eCheckCertApi = enCheckCertApi.cmEvsator
                        Case Else
                            strError = "Unrecognized value: '" & strApiMode & "' found for 'certCheckApi'; must be one of either 'corestreet' or 'evsator'"
                            Return False
                    End Select
                End If
            Else
                ' The database value goes through the same +1 shift, and its range is not checked.
                g_eCheckCertApi = CType(CInt(objTempDb.GetVelocityDBSetting("certCheckApi", "certCheckApi", 0)) + 1, enCheckCertApi)
            End If

            'get configuration values for evsator and check the license using a call to the evsator dll
            Dim strScvpUrl As String
            Dim strOcspUrls As String
            ' Everything up to the end of this block applies only to the evsator API; with
            ' cmCorestreet, none of the timeout, license or URL globals are touched here.
            If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                'ocsp or scvp (scvp retains server certificate validity checks)
                If Not fVelocityDbMode Then
                    elnVar = GetChildNode(elnRoot, "certCheckType")
                    If elnVar Is Nothing Then
                        strError = "'certCheckType' value not found; must be one of either 'ocsp' or 'scvp'"
                        Return False
                    Else
                        'only one check cert type can be used
                        strType = elnVar.InnerText
                        Select Case LCase(strType)
                            Case "ocsp"
                                g_eCheckCertType = enCheckCertType.ctOcsp
                            Case "scvp"
                                g_eCheckCertType = enCheckCertType.ctScvp
                            Case Else
                                strError = "Unrecognized value '" & strType & "' found for 'checkCertType'; must be one of either 'ocsp' or 'scvp'"
                                Return False
                        End Select
                    End If
                Else
                    ' In DB mode the check type can become any enum member, including ctCPV, which
                    ' the app-config branch cannot produce.
                    g_eCheckCertType = CType(CInt(objTempDb.GetVelocityDBSetting("certCheckApi", "certCheckType", 0)) + 1, enCheckCertType)
                End If

                'evsator check cert timeout
                If Not fVelocityDbMode Then
                    elnVar = elnRoot.SelectSingleNode("certCheckTimeout")
                    If elnVar IsNot Nothing Then
                        If MyFunctions.GetInt(elnVar.InnerText, intVal) Then
                            If intVal > 0 Then
                                g_intEvsatorTimeout = intVal
                            End If
                        End If
                    End If
                Else
                    ' In DB mode the timeout is taken as stored, including 0 or negative values;
                    ' app-config mode keeps the previous timeout unless the value is a positive
                    ' integer.
                    g_intEvsatorTimeout = CInt(objTempDb.GetVelocityDBSetting("certCheckApi", "certCheckTimeout", 0))
                End If

                'setup the evsator com object and initialize the systemId value
                If Not CEvsaTor.GetEvsatorSystemId(GetCertValidatorFile(), g_strEvsatorSystemId, strError) Then
                    ' The system id is fetched before the license check so that license error
                    ' messages can include it.
                    strError = "GetEvsatorSystemId failed: " & strError
                    Return False
                End If
                ' App-config mode requires a present, non-blank license. The DB branch reads it
                ' without any emptiness check.
                If Not fVelocityDbMode Then
                    elnVar = GetChildNode(elnRoot, "evsatorLicense")
                    If elnVar Is Nothing Then
                        strError = "'evsatorLicense' value not found; current API system id is: " & g_strEvsatorSystemId
                        Return False
                    Else
                        'license is required
                        g_strEvsatorLicense = elnVar.InnerText
                        If g_strEvsatorLicense = "" Then
                            strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                            Return False
                        End If
                    End If
                Else
                    ' This read goes through g_objDb, not objTempDb, so it depends on g_objDb
                    ' having been built above.
                    g_strEvsatorLicense = g_objDb.GetVelocityDBSetting("certCheckApi", "evsatorLicense", 0)
                End If

                'one of these two is required for the appropriate checkcert mode
                strScvpUrl = ""
                strOcspUrls = ""
                ' Both URLs are read in every check type so the inactive one stays available for
                ' fallback, as the comment below notes.
                If Not fVelocityDbMode Then
                    strScvpUrl = GetConfigValue(elnRoot, "evsatorScvpUrl")
                    strOcspUrls = GetConfigValue(elnRoot, "evsatorOcspUrls")
                Else
                    strScvpUrl = g_objDb.GetVelocityDBSetting("certCheckApi", "evsatorScvpUrl", 0)
                    strOcspUrls = g_objDb.GetVelocityDBSetting("certCheckApi", "evsatorOcspUrls", 0)
                End If

                'set the active configuration as appropriate, but leave the other url in case the calling function wants to fallback
                If g_eCheckCertType = enCheckCertType.ctScvp Then
                    If IsHttpUrl(strScvpUrl) Then
                        g_strEvsatorScvpUrl = strScvpUrl
                    End If
                    If g_strEvsatorScvpUrl = "" Then
                        strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"
                        Return False
                    End If
                End If
                ' The OCSP list is built for OCSP mode and also whenever OCSP failover is on, so
                ' SCVP mode with failover gets a list too.
                If g_eCheckCertType = enCheckCertType.ctOcsp Or g_bOCSPFailOver Then
                    If strOcspUrls <> "" Then
                        Dim arrUrls() As String = Split(strOcspUrls, "|")
                        Dim lng As Integer
                        Dim col As New Collection
                        ' Pieces are not trimmed, so a piece with a leading space fails IsHttpUrl
                        ' and is dropped.
                        For lng = 0 To UBound(arrUrls)
                            If IsHttpUrl(arrUrls(lng)) Then
                                col.Add(arrUrls(lng))
                            End If
                        Next
                        ' Collection indexes start at 1, so item lng goes to array slot lng - 1.
                        ' If no piece passes the filter, the array is left as it was.
                        If col.Count > 0 Then
                            ' ReDim without Preserve replaces any earlier contents of the array.
                            ReDim g_arrEvsatorOcspUrls(col.Count - 1)
                            For lng = 1 To col.Count
                                g_arrEvsatorOcspUrls(lng - 1) = col.Item(lng)
                            Next
                        End If
                    End If
                    If g_arrEvsatorOcspUrls Is Nothing Then
                        ReDim g_arrEvsatorOcspUrls(0)
                        g_arrEvsatorOcspUrls(0) = "lookupaia" 'include the '0' entry as a flag to lookup the urls at verify time
                    Else
                        ' Grows the array by one slot while keeping the URLs, then writes the
                        ' marker into the new last slot.
                        ReDim Preserve g_arrEvsatorOcspUrls(UBound(g_arrEvsatorOcspUrls) + 1)
                        g_arrEvsatorOcspUrls(UBound(g_arrEvsatorOcspUrls)) = "lookupaia"
                    End If
                End If
            End If

            'User certificate types to be checked
            If Not fVelocityDbMode Then
                ' In app-config mode a cert type is required; "cardauthcert" is accepted as
                ' another spelling of "cardauth".
                strVar = LCase(GetConfigValue(elnRoot, "userCertType"))
                If strVar = "" Then
                    strError = "'userCertType' value not found; must be one of: 'piv', 'cardauth', 'both'"
                    Return False
                End If
                ' Each unknown value fails init instead of falling back to a default.
                Select Case strVar
                    Case "piv"
                        g_eCheckUserCertType = enCheckUserCertType.ctPIV
                    Case "cardauth", "cardauthcert"
                        g_eCheckUserCertType = enCheckUserCertType.ctCardAuth
                    Case "both"
                        g_eCheckUserCertType = enCheckUserCertType.ctBoth
                    Case Else
                        strError = "unrecognized 'userCertType' value: '" & strVar &
                                   "'; must be one of: 'piv', 'cardauth', 'both'"
                        Return False
                End Select
            Else
                ' The DB branch uses the same +1 enum shift and does not check the range.
                g_eCheckUserCertType = CType(CInt(g_objDb.GetVelocityDBSetting("certScheduler", "userCertType", 0)) + 1,
                    enCheckUserCertType)
            End If

            ' The failed-cert action and the FRTC settings are read only in DB mode; in app-config
            ' mode g_eFailedAction and the g_frtc* globals are not set here.
            If fVelocityDbMode Then
                Try
                    ' This inner Try gives a more specific error message; exceptions still end in
                    ' Return False, as with the outer handler.
                    g_eFailedAction =
                        CType(CInt(g_objDb.GetVelocityDBSetting("certScheduler", "failedCertAction", 0)) + 1,
                            enInactiveCertAction)

                    'load the flags/other frtc settings
                    g_frtcFlags = getCPVFlagsInUse(CType(g_objDb.GetVelocityDBSetting("FRTCValidationOptions ", "CPVFlags", 0), Integer))
                    ' The raw CPVFlags integer is passed through getCPVFlagsInUse before being
                    ' stored; the other values are stored as read.
                    g_frtcPolicy = g_objDb.GetVelocityDBSetting("certCheckApi", "policy", 0)
                    g_frtcAkidChaining = CType(g_objDb.GetVelocityDBSetting("FRTCValidationOptions ", "UseStrictAKIDSKIDChaining", 0), Boolean)
                    g_frtcNameChaining = CType(g_objDb.GetVelocityDBSetting("FRTCValidationOptions ", "UseStrictNameChaining", 0), Boolean)
                    g_frtcLogSuccessfulValidations = CType(g_objDb.GetVelocityDBSetting("FRTCValidationOptions ", "LogSuccessfulValidations", 0), Boolean)
                Catch ex As Exception
                    strError = "Error fetching Velocity Scheduler options: " & ex.Message
                    Return False
                End Try
            End If


            'see if we can get the current cert validation assembly version (if we're using FICAM cert validator)
            Dim strBuf As New System.Text.StringBuilder
            ' Builds one multi-line summary that is written to the event log and then to the text
            ' log, so both record the same settings.
            With strBuf
                .AppendLine("CertScheduler Process is starting at " & Now().ToString() & ".")
                .AppendLine("Velocity Connection String is: " & m_strConnString)
                strVar = ""
                Select Case g_eCheckUserCertType
                    Case enCheckUserCertType.ctPIV
                        strVar = "PIV"
                    Case enCheckUserCertType.ctCardAuth
                        strVar = "CardAuth"
                    Case enCheckUserCertType.ctBoth
                        strVar = "both PIV and CardAuth"
                End Select
                .AppendLine("User cert type that will be checked is: " & strVar & ".")
                .AppendLine("CheckCert assembly file path is: '" & g_strCertValidatorAssemblyPath & "CertValidator.dll'")
                Dim strApiVersion As String = ""
                Dim strApiVersionError As String = ""
                If Not GetEvsatorVersionInfo(strApiVersion, strApiVersionError) Then
                    .AppendLine("GetEvsatorVersionInfo failed with error: " & strApiVersionError)
                Else
                    .AppendLine("Evsator API version is: " & strApiVersion)
                End If
                ' Interval values other than 1, including 0, use the plural wording.
                If m_intCheckInterval = 1 Then
                    .AppendLine("Certificates will be checked every 1 minute.")
                Else
                    .AppendLine("Certificates will be checked every " & m_intCheckInterval & " minutes.")
                End If
                strVar = ""
                ' Each action enum is turned into a word; an enum value not listed leaves strVar
                ' empty, so the line ends after "will be ".
                Select Case g_eInactiveAction
                    Case enInactiveCertAction.caDisable
                        strVar = "disabled"
                    Case enInactiveCertAction.caDoNothing
                        strVar = "ignored"
                    Case enInactiveCertAction.caRevoke
                        strVar = "revoked"
                End Select
                .AppendLine("Credentials for users with invalid certificates will be " & strVar)
                strVar = ""
                Select Case g_eActiveAction
                    Case enActiveCertAction.caDoNothing
                        strVar = "ignored"
                    Case enActiveCertAction.caEnable, enActiveCertAction.caSuspendAndEnable
                        strVar = "enabled/unsuspended"
                End Select
                .AppendLine("Credentials for users with valid certificates will be " & strVar)

                strVar = ""
                ' Failed action does not mean 'suspend' when disabled is selected
                Select Case g_eFailedAction
                    ' The words printed for g_eFailedAction differ from those used for
                    ' g_eInactiveAction for the same enum members.
                    Case enInactiveCertAction.caDisable
                        strVar = "enabled"
                    Case enInactiveCertAction.caDoNothing
                        strVar = "ignored"
                    Case enInactiveCertAction.caRevoke
                        strVar = "suspended"
                End Select
                .AppendLine("Credentials for users with failed certificate checks will be " & strVar)


                strVar = ""
                Select Case g_eCredentialDescription
                    Case enCredentialDescription.cdAll
                        strVar = "all user credentials"
                    Case enCredentialDescription.cdPiv
                        strVar = "user credentials with 'PIV' in the credential description"
                End Select
                .AppendLine("Credentials that will be processed are: " & strVar)

                ' The ignore list is printed exactly as configured; it is not split on commas
                ' here.
                If g_strIgnoreCredentialDescription = "" Then
                    .AppendLine("No credentials will be ignored during certificate processing")
                Else
                    .AppendLine("Credentials that have Description: """ & g_strIgnoreCredentialDescription & """ will be IGNORED during certificate procesing")
                End If


                'note the API in use
                Dim strApi As String = ""
                ' Exactly one API name is printed; any other enum value prints an empty name.
                If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
                    strApi = "CORESTREET"
                ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                    strApi = "EVSATOR"
                End If
                .AppendLine("CheckCert API is: '" & strApi & "'")

                'log evsator specific settings
                If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                    .AppendLine("Evsator SystemId is: '" & g_strEvsatorSystemId & "'")
                    .AppendLine("Evsator CertCheck timeout is: '" & g_intEvsatorTimeout & "'")
                    If g_eCheckCertType = enCheckCertType.ctScvp Then
                        .AppendLine("Evsator CheckCert type is: 'SCVP'")
                        .AppendLine("Evsator SCVP Url is: '" & g_strEvsatorScvpUrl & "'")
                    ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
                        .AppendLine("Evsator CheckCert type is: 'OCSP'")
                        .AppendLine("Evsator OCSP Urls are: " & String.Join(" | ", g_arrEvsatorOcspUrls))
                    ElseIf g_eCheckCertType = enCheckCertType.ctCPV Then
                        .AppendLine("Evsator CheckCert type is: 'CPV'")
                    End If
                End If

                ' Size and backup count are printed only when text logging is enabled and a
                ' positive size is set.
                If g_fWriteTextLog Then
                    .AppendLine("text log will be written")
                    If g_lngMaxLogFileSize > 0 Then
                        .AppendLine("Max Log Size = " & g_lngMaxLogFileSize &
                                    " MB, Log Backup Count  = " & g_lngMaxBackupLogFiles)
                    Else
                        .AppendLine("Max Log Size is not set")
                    End If
                Else
                    .AppendLine("text log file will not be written")
                End If
            End With
            ' The event log gets the summary before the database event is written, so it is
            ' recorded even if that write fails.
            MyFunctions.WriteToEventLog(strBuf.ToString(), EventLogEntryType.Information)

            'log the service start to velocity database
            strError = ""
            ' A failed start-event write is logged but does not fail init.
            If Not LogSchedulerEventToVelocity(g_objDb, New CertSdk.CCertSchedulerEvent.CServiceStarted("ScheduledCertCheck"), strError) Then
                strError = "ERROR, LogSchedulerEventToVelocity failed: " & strError
                LogError(strError, True, True, False)
            End If

            'finally, log the init info
            LogMsg("", True, False) 'add log file separation
            ' A blank line and a row of 120 asterisks separate this run's summary from earlier
            ' runs in the text log.
            LogMsg(New String("*"c, 120), True, False)
            LogMsg(strBuf.ToString, True, False)

            'return final success
            Return True
        Catch ex As Exception
            ' Reached for any exception thrown in DoInit that the inner handler did not catch,
            ' including conversion errors on database values.
            LogMsg("Error in DoInit:" & ex.Message, True, False)
            strError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same flow as DoInit but reads XML only: it has no database-mode branches, no failover
    ''' handling, and no FRTC or failed-action settings. Unlike DoInit, it fails when OCSP mode ends
    ''' with no valid URL, and it does not add the "lookupaia" marker.
    ''' </summary>
    Private Function OLD_DoInit(ByRef strError As String) As Boolean
        strError = ""

        'create the terminal services mutex
        CreateMutex(g_mFile)

        'create config doc
        m_docConfig = New System.Xml.XmlDocument
        ' The merge order (app config, cert check, main config) is the same as in DoInit, so the
        ' first-match lookup behaves the same way.
        Dim elnRoot As System.Xml.XmlNode = m_docConfig.CreateElement("config")
        m_docConfig.AppendChild(elnRoot)

        'populate config doc
        If g_ndConfigRoot Is Nothing Then
            strError = "app config root data not set"
            Return False
        End If
        For Each ndXml As System.Xml.XmlNode In g_ndConfigRoot.ChildNodes
            elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
        Next

        If g_ndCertCheckConfigRoot Is Nothing Then
            strError = "CertCheck config root data not set"
            Return False
        End If
        For Each ndXml As System.Xml.XmlNode In g_ndCertCheckConfigRoot.ChildNodes
            elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
        Next
        If g_ndVelocityConfigRoot Is Nothing Then
            strError = "Velocity config root data not set"
            Return False
        End If
        For Each ndXml As System.Xml.XmlNode In g_ndVelocityConfigRoot.ChildNodes
            elnRoot.AppendChild(m_docConfig.ImportNode(ndXml, True))
        Next

        'get velocity configuration variables
        ' encrypted variables should be stored as encrypted hex strings,
        ' and the 'plaintext' attribute should be set to "0" or "false" on the element. 

        Dim elnVar As System.Xml.XmlNode
        Dim intVal As Integer

        'standard check interval (translate to minutes)
        Dim intMins As Integer = 0
        elnVar = elnRoot.SelectSingleNode("checkIntervalMinutes")
        If elnVar IsNot Nothing Then
            If MyFunctions.GetInt(elnVar.InnerText, intVal) Then
                If intVal > 0 Then
                    intMins = intVal
                End If
            End If
        End If
        elnVar = elnRoot.SelectSingleNode("checkIntervalHours")
        If elnVar IsNot Nothing Then
            If MyFunctions.GetInt(elnVar.InnerText, intVal) Then
                If intVal > 0 Then
                    intMins += intVal * 60
                End If
            End If
        End If
        m_intCheckInterval = intMins

        'velocity database settings (uses builtin integrated security for db access)
        Dim strDatabase As String = GetConfigValue(elnRoot, "database")
        Dim strSqlServer As String = GetConfigValue(elnRoot, "sqlServer")
        Dim strAppRole As String = GetConfigValue(elnRoot, "appRole")
        Dim strAppRolePw As String = GetEncryptedConfigValue(elnRoot, "appRolePassword")

        ' This connection string names the SQLOLEDB provider and sets "OLE DB Services= -2", which
        ' DoInit's string does not include.
        m_strConnString = "Provider=SQLOLEDB;Server=" & strSqlServer & ";Database=" & strDatabase & ";Trusted_Connection=yes"
        m_strConnString &= ";OLE DB Services= -2"
        m_strConnString &= ";Connect Timeout=15;Pooling=False"

        ' g_objDb is built before any setting that depends on it is read.
        g_objDb = New CDb(m_strConnString, strAppRole, strAppRolePw, strDatabase, strSqlServer)

        'invalid certificate action
        Dim strVar As String
        strVar = LCase(GetConfigValue(elnRoot, "invalidCertAction"))
        If strVar = "disable" Then
            g_eInactiveAction = enInactiveCertAction.caDisable
        Else
            If strVar <> "" Then
                LogError("unrecognized 'invalidCertAction' value: '" & strVar & "', credentials for invalid certificates will be ignored; (valid values are 'disable','')", True, True, False)
            End If
            g_eInactiveAction = enInactiveCertAction.caDoNothing
        End If

        'valid certificate action
        strVar = LCase(GetConfigValue(elnRoot, "validCertAction"))
        If strVar = "enable" Then
            g_eActiveAction = enActiveCertAction.caEnable
        Else
            If strVar <> "" Then
                LogError("unrecognized 'validCertAction' value: '" & strVar & "', credentials for valid certificates will be ignored; (valid values are 'enable','')", True, True, True)
            End If
            g_eActiveAction = enActiveCertAction.caDoNothing
        End If

        'schedule type
        strVar = LCase(GetConfigValue(elnRoot, "credentialDescriptions"))
        Select Case strVar
            Case "all"
                g_eCredentialDescription = enCredentialDescription.cdAll
            Case "piv"
                g_eCredentialDescription = enCredentialDescription.cdPiv
            Case Else
                g_eCredentialDescription = enCredentialDescription.cdPiv
                If strVar <> "" Then
                    LogError("uncrecognized 'credentialDescriptions' value: '" & strVar & "', default description type is 'piv'; (valid values are 'all','piv'", True, True, True)
                End If
        End Select

        'ignore descriptions (comma delimited)
        g_strIgnoreCredentialDescription = GetConfigValue(elnRoot, "ignoreCredentialDescription")

        'write text log?
        Dim bVal As Boolean
        strVar = GetConfigValue(elnRoot, "textLog")
        If GetBool(strVar, bVal) Then
            g_fWriteTextLog = bVal
        End If

        'max size of log file (if log file is written)
        strVar = GetConfigValue(elnRoot, "maxLogSize")
        If GetInt(strVar, intVal) Then
            If intVal > 0 Then
                g_lngMaxLogFileSize = intVal
            End If
        End If

        'number of backup log files that are kept (if log file is written)
        strVar = GetConfigValue(elnRoot, "logBackupCount")
        If GetInt(strVar, intVal) Then
            If intVal >= 0 Then
                g_lngMaxBackupLogFiles = intVal
            End If
        End If

        'get the optional CertValidator assembly path
        g_strCertValidatorAssemblyPath = ""
        Dim strPath As String = GetConfigValue(elnRoot, "certValidatorPath")
        strPath = GetValidPathString(strPath)
        If strPath <> "" Then
            g_strCertValidatorAssemblyPath = strPath
        End If
        'default to a subfolder if path was not specified
        If g_strCertValidatorAssemblyPath = "" Then
            g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"
        End If

        'which check cert api are we using?
        Dim strApiMode As String = ""
        Dim strType As String = ""
        elnVar = GetChildNode(elnRoot, "certCheckApi")
        If elnVar Is Nothing Then
            strError = "'certCheckApi' value not found; must be one of either 'corestreet' or 'evsator'"
            Return False
        Else
            'only one api can be used at a time
            strApiMode = elnVar.InnerText
            Select Case LCase(strApiMode)
                Case "corestreet"
                    g_eCheckCertApi = enCheckCertApi.cmCorestreet
                Case "evsator"
                    g_eCheckCertApi = enCheckCertApi.cmEvsator
                Case Else
                    strError = "Unrecognized value: '" & strApiMode & "' found for 'certCheckApi'; must be one of either 'corestreet' or 'evsator'"
                    Return False
            End Select
            'get configuration values for evsator and check the license using a call to the evsator dll
            If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                'ocsp or scvp (scvp retains server certificate validity checks)
                elnVar = GetChildNode(elnRoot, "certCheckType")
                If elnVar Is Nothing Then
                    strError = "'certCheckType' value not found; must be one of either 'ocsp' or 'scvp'"
                    Return False
                Else
                    'only one check cert type can be used
                    strType = elnVar.InnerText
                    Select Case LCase(strType)
                        Case "ocsp"
                            g_eCheckCertType = enCheckCertType.ctOcsp
                        Case "scvp"
                            g_eCheckCertType = enCheckCertType.ctScvp
                        Case Else
                            strError = "Unrecognized value '" & strType & "' found for 'checkCertType'; must be one of either 'ocsp' or 'scvp'"
                            Return False
                    End Select
                End If
                'evsator check cert timeout
                elnVar = elnRoot.SelectSingleNode("certCheckTimeout")
                If elnVar IsNot Nothing Then
                    If MyFunctions.GetInt(elnVar.InnerText, intVal) Then
                        If intVal > 0 Then
                            g_intEvsatorTimeout = intVal
                        End If
                    End If
                End If
                'setup the evsator com object and initialize the systemId value
                If Not CEvsaTor.GetEvsatorSystemId(GetCertValidatorFile(), g_strEvsatorSystemId, strError) Then
                    strError = "GetEvsatorSystemId failed: " & strError
                    Return False
                End If
                elnVar = GetChildNode(elnRoot, "evsatorLicense")
                If elnVar Is Nothing Then
                    strError = "'evsatorLicense' value not found; current API system id is: " & g_strEvsatorSystemId
                    Return False
                Else
                    'license is required
                    g_strEvsatorLicense = elnVar.InnerText
                    If g_strEvsatorLicense = "" Then
                        strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                        Return False
                    End If
                End If
                'one of these two is required for the appropriate checkcert mode
                Dim strScvpUrl As String = ""
                Dim strOcspUrls As String = ""
                strScvpUrl = GetConfigValue(elnRoot, "evsatorScvpUrl")
                strOcspUrls = GetConfigValue(elnRoot, "evsatorOcspUrls")
                'set the active configuration as appropriate, but leave the other url in case the calling function wants to fallback
                If g_eCheckCertType = enCheckCertType.ctScvp Then
                    If IsHttpUrl(strScvpUrl) Then
                        g_strEvsatorScvpUrl = strScvpUrl
                    End If
                    If g_strEvsatorScvpUrl = "" Then
                        strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"
                        Return False
                    End If
                ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
                    ' Only ctOcsp builds a list here, and SCVP mode leaves the OCSP array
                    ' untouched.
                    If strOcspUrls <> "" Then
                        Dim arrUrls() As String = Split(strOcspUrls, "|")
                        Dim lng As Integer
                        Dim col As New Collection
                        For lng = 0 To UBound(arrUrls)
                            If IsHttpUrl(arrUrls(lng)) Then
                                col.Add(arrUrls(lng))
                            End If
                        Next
                        If col.Count > 0 Then
                            ReDim g_arrEvsatorOcspUrls(col.Count - 1)
                            For lng = 1 To col.Count
                                g_arrEvsatorOcspUrls(lng - 1) = col.Item(lng)
                            Next
                        End If
                    End If
                    ' Unlike DoInit, a list with no usable URL is fatal here.
                    If g_arrEvsatorOcspUrls Is Nothing Then
                        'cannot find any valid ocsp urls
                        strError = "'evsatorOcspUrls' value not loaded for Evsator ocsp mode; | delimited url string expected"
                        Return False
                    End If
                End If
            End If
        End If

        'User certificate types to be checked
        strVar = LCase(GetConfigValue(elnRoot, "userCertType"))
        If strVar = "" Then
            strError = "'userCertType' value not found; must be one of: 'piv', 'cardauth', 'both'"
            Return False
        End If
        Select Case strVar
            Case "piv"
                g_eCheckUserCertType = enCheckUserCertType.ctPIV
            Case "cardauth", "cardauthcert"
                g_eCheckUserCertType = enCheckUserCertType.ctCardAuth
            Case "both"
                g_eCheckUserCertType = enCheckUserCertType.ctBoth
            Case Else
                strError = "unrecognized 'userCertType' value: '" & strVar & "'; must be one of: 'piv', 'cardauth', 'both'"
                Return False
        End Select

        'see if we can get the current cert validation assembly version (if we're using FICAM cert validator)
        Dim strBuf As New System.Text.StringBuilder
        With strBuf
            .AppendLine("CertScheduler Process is starting at " & Now().ToString() & ".")
            strVar = ""
            Select Case g_eCheckUserCertType
                Case enCheckUserCertType.ctPIV
                    strVar = "PIV"
                Case enCheckUserCertType.ctCardAuth
                    strVar = "CardAuth"
                Case enCheckUserCertType.ctBoth
                    strVar = "both PIV and CardAuth"
            End Select
            .AppendLine("User cert type that will be checked is: " & strVar & ".")
            .AppendLine("CheckCert assembly file path is: '" & g_strCertValidatorAssemblyPath & "CertValidator.dll'")
            Dim strApiVersion As String = ""
            Dim strApiVersionError As String = ""
            If Not GetEvsatorVersionInfo(strApiVersion, strApiVersionError) Then
                .AppendLine("GetEvsatorVersionInfo failed with error: " & strApiVersionError)
            Else
                .AppendLine("Evsator API version is: " & strApiVersion)
            End If
            If m_intCheckInterval = 1 Then
                .AppendLine("Certificates will be checked every 1 minute.")
            Else
                .AppendLine("Certificates will be checked every " & m_intCheckInterval & " minutes.")
            End If
            strVar = ""
            Select Case g_eInactiveAction
                Case enInactiveCertAction.caDisable
                    strVar = "disabled"
                Case enInactiveCertAction.caDoNothing
                    strVar = "ignored"
            End Select
            .AppendLine("Credentials for users with invalid certificates will be " & strVar)
            strVar = ""
            Select Case g_eActiveAction
                Case enActiveCertAction.caDoNothing
                    strVar = "ignored"
                Case enActiveCertAction.caEnable
                    strVar = "enabled"
            End Select
            .AppendLine("Credentials for users with valid certificates will be " & strVar)
            strVar = ""
            Select Case g_eCredentialDescription
                Case enCredentialDescription.cdAll
                    strVar = "all user credentials"
                Case enCredentialDescription.cdPiv
                    strVar = "user credentials with 'PIV' in the credential description"
            End Select
            .AppendLine("Credentials that will be processed are: " & strVar)
            If g_strIgnoreCredentialDescription = "" Then
                .AppendLine("No credentials will be ignored during certificate processing")
            Else
                .AppendLine("Credentials that have Description: """ & g_strIgnoreCredentialDescription & """ will be IGNORED during certificate procesing")
            End If
            'note the API in use
            Dim strApi As String = ""
            If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
                strApi = "CORESTREET"
            ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                strApi = "EVSATOR"
            End If
            .AppendLine("CheckCert API is: '" & strApi & "'")
            'log evsator specific settings
            If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                .AppendLine("Evsator SystemId is: '" & g_strEvsatorSystemId & "'")
                .AppendLine("Evsator CertCheck timeout is: '" & g_intEvsatorTimeout & "'")
                If g_eCheckCertType = enCheckCertType.ctScvp Then
                    .AppendLine("Evsator CheckCert type is: 'SCVP'")
                    .AppendLine("Evsator SCVP Url is: '" & g_strEvsatorScvpUrl & "'")
                ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
                    .AppendLine("Evsator CheckCert type is: 'OCSP'")
                    ' The URL list is formatted by GetEvsatorOcspUrlString, which quotes each
                    ' entry and separates them with semicolons.
                    .AppendLine("Evsator OCSP Urls are: " & GetEvsatorOcspUrlString())
                End If
            End If
            If g_fWriteTextLog Then
                .AppendLine("text log will be written")
                If g_lngMaxLogFileSize > 0 Then
                    .AppendLine("Max Log Size = " & g_lngMaxLogFileSize & " MB, Log Backup Count  = " & g_lngMaxBackupLogFiles)
                Else
                    .AppendLine("Max Log Size is not set")
                End If
            Else
                .AppendLine("text log file will not be written")
            End If
        End With
        MyFunctions.WriteToEventLog(strBuf.ToString(), EventLogEntryType.Information)

        'log the service start to velocity database
        strError = ""
        ' As in DoInit, a failure here is only logged and does not change the return value.
        If Not LogSchedulerEventToVelocity(g_objDb, New CertSdk.CCertSchedulerEvent.CServiceStarted("ScheduledCertCheck"), strError) Then
            strError = "ERROR, LogSchedulerEventToVelocity failed: " & strError
            LogError(strError, True, True, False)
        End If

        'finally, log the init info
        LogMsg("", True, False) 'add log file separation
        LogMsg(New String("*"c, 120), True, False)
        LogMsg(strBuf.ToString, True, False)

        'return final success
        Return True
    End Function

    ''' <summary>
    ''' Returns False with a message when objDb is Nothing or LogEvent fails; callers log the
    ''' message but do not stop.
    ''' </summary>
    Public Function LogSchedulerEventToVelocity(objDb As CDb, objEvent As CertSdk.CCertSchedulerEvent, ByRef strError As String) As Boolean
        strError = ""
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            Return False
        End If
        ' The event is written using the server name, database name and app role password held on
        ' objDb, not its connection string.
        If Not CertSdk.CCertSchedulerEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError) Then
            strError = "LogEvent failed with error: " & strError
            Return False
        End If
        Return True
    End Function

    Private Function IsHttpUrl(strUrl As String) As Boolean
        If InStr(strUrl, "http://", CompareMethod.Text) = 1 Then
            Return True
        ElseIf InStr(strUrl, "https://", CompareMethod.Text) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetEvsatorOcspUrlString() As String
        If Not g_arrEvsatorOcspUrls Is Nothing Then
            Dim strBuf As New System.Text.StringBuilder
            ' Each element, including the marker entry, is quoted the same way.
            For lng = 0 To g_arrEvsatorOcspUrls.Length - 1
                If lng > 0 Then
                    strBuf.Append("; ")
                End If
                strBuf.Append("'" & g_arrEvsatorOcspUrls(lng) & "'")
            Next
            Return strBuf.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the element's text run through EncryptString in decrypt mode, unless the element has
    ''' a plaintext attribute that reads as true. A missing element or empty text returns "" and
    ''' makes no COM call.
    ''' </summary>
    Private Function GetEncryptedConfigValue(ByVal ndRoot As System.Xml.XmlNode, ByVal strVar As String) As String
        ' encrypted variables should be stored as encrypted hex strings (encrypted for the registered velocity role),
        ' and the 'plaintext' attribute should be set to "0" or "false" on the element. 
        ' If the 'plaintext' attribute is true, the value is returned as it is

        Dim fRetEncrypted As Boolean = True  'default
        Dim ndVar As System.Xml.XmlNode = Nothing
        ' ndVar returns the matched element so that its attribute can be read without a second
        ' lookup.
        Dim strVal As String = GetConfigValue(ndRoot, strVar, ndVar)
        Dim bSave As Boolean
        If ndVar IsNot Nothing Then
            ' A missing or unparseable attribute keeps the default, so the value is treated as
            ' encrypted.
            If GetBoolAttribute(ndVar, "plaintext", bSave) Then
                If bSave Then
                    fRetEncrypted = False
                End If
            End If
        End If

        ' If the COM call fails, EncryptString returns its input, so the stored hex text comes
        ' back unchanged.
        If fRetEncrypted And strVal <> "" Then
            ' The True argument selects DecryptApplicationRole inside EncryptString.
            strVal = EncryptString(strVal, True)
        End If
        ndVar = Nothing
        Return strVal

    End Function

    ''' <summary>
    ''' Returns the InnerText of the child element named strVar, or "" when the root or child is
    ''' missing, so a missing element and an empty one look the same. ndVar returns the element, or
    ''' Nothing.
    ''' </summary>
    Private Function GetConfigValue(ByVal ndRoot As System.Xml.XmlNode, ByVal strVar As String, Optional ByRef ndVar As System.Xml.XmlNode = Nothing) As String

        ' Reset first, so a caller never sees a node left over from an earlier lookup.
        ndVar = Nothing
        If ndRoot IsNot Nothing Then
            ' Only direct children of ndRoot are searched, through GetChildNode.
            Dim ndTemp As System.Xml.XmlNode = MyXmlFunctions.GetChildNode(ndRoot, strVar)
            If ndTemp IsNot Nothing Then
                ndVar = ndTemp
                Return ndTemp.InnerText
            End If
        End If
        ' Callers treat "" as not configured and choose a default or an error on that basis.
        Return ""
    End Function

    ''' <summary>
    ''' Encrypts strValue, or decrypts it when fDecrypt is True, through a late-bound COM object. On
    ''' any error it logs and returns strValue unchanged, so callers cannot tell failure from
    ''' success by the result.
    ''' </summary>
    Public Function EncryptString(ByVal strValue As String, Optional ByVal fDecrypt As Boolean = False) As String
        Dim strBuf As String
        Dim objVM As Object
        Dim strErr As String = ""
        Dim strVal As Object = strValue
        ' With Resume Next, errors from CreateObject and from the late-bound calls set Err instead
        ' of throwing, which is why Err.Number is checked after each step.
        On Error Resume Next
        ' The COM class is created by ProgID on every call; nothing is cached between calls.
        objVM = CreateObject("CommonVMO.Velocity")
        If Err.Number <> 0 Then
            strErr = "Error creating CommonVMO.Velocity object; Error #" & Err.Number & ", " & Err.Description
            LogError("EncryptString failed: " & strErr, True, True, False)
            Return strValue
        End If
        ' strVal is typed Object so the late-bound call receives a Variant-style argument.
        If fDecrypt Then
            strBuf = objVM.DecryptApplicationRole(strVal)
        Else
            strBuf = objVM.EncryptApplicationRole(strVal)
        End If
        ' A single check covers whichever of the two calls was made, and the message names that
        ' call.
        If Err.Number <> 0 Then
            If fDecrypt Then
                strErr = "Error returned from DecryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            Else
                strErr = "Error returned from EncryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            End If
            objVM = Nothing
            LogError("EncryptString failed: " & strErr, True, True, False)
            ' Returning the input on failure matches the earlier create-failure path.
            Return strValue
        End If
        On Error Resume Next
        Return strBuf
    End Function

    ''' <summary>
    ''' Runs the scheduling loop until g_fShutdown is set, then waits for the worker and records the
    ''' stop event.
    ''' </summary>
    Private Sub StartServer()
        ' Marks init as successful before the loop, so GetInitInfo callers see success while the
        ' loop runs.
        SetInitInfo(New MyGlobals.CInitInfo(True, ""))

        'get the last check time
        Dim dtLastCheck As Date
        ' Starting from the last recorded check start means a restart does not trigger an
        ' immediate check if the interval has not yet passed since then.
        dtLastCheck = g_objDb.GetLastCertCheckStartTime()
        MyGlobals.Log("Last Check time was at: " & dtLastCheck.ToString(), 0)

        'initialize lngCheckInterval to nominal value
        Dim lngCheckInterval As Long
        ' Converted from minutes to seconds because DateDiff below counts seconds; for example,
        ' 150 minutes gives 9000.
        lngCheckInterval = m_intCheckInterval * 60
        'sanity check on the lngCheckInterval
        If lngCheckInterval <= 0 Then
            MyFunctions.WriteToEventLog("Check interval is <= 0, credentials will never be checked", EventLogEntryType.Warning)
        End If

        Dim threadCheckCerts As Threading.Thread = Nothing
        ' Each pass either starts a worker, clears a finished one, or does nothing, then sleeps
        ' five seconds; shutdown is therefore noticed within about five seconds.
        While Not g_fShutdown
            'delay between checks for shutdown signal
            If lngCheckInterval > 0 Then
                ' Only one worker runs at a time, and a new one is considered only after the
                ' previous reference has been cleared on an earlier pass.
                If threadCheckCerts Is Nothing Then
                    ' For example, with the last start at 10:00 and a 600-second interval, the
                    ' first pass at or after 10:10:00 starts a worker.
                    If DateDiff(DateInterval.Second, dtLastCheck, Now()) >= lngCheckInterval Then
                        threadCheckCerts = New Threading.Thread(AddressOf CCert.CheckAllUserCredentialCertificates)
                        threadCheckCerts.Start()
                        ' Timing is measured from start to start; if a run takes longer than the
                        ' interval, the next one starts on the first poll after it has been
                        ' cleared.
                        dtLastCheck = Now()
                    End If
                Else
                    ' Clearing the finished thread here delays the next due-time check by at least
                    ' one five-second sleep.
                    If Not threadCheckCerts.IsAlive Then
                        threadCheckCerts = Nothing
                    End If
                End If
            End If
            ' Five-second granularity means checks can start up to about five seconds later than
            ' due.
            Threading.Thread.Sleep(5000)
        End While

        'graceful thread shutdown and abort thread if needed
        Dim lngThreadAbortDelaySeconds As Integer = 0
        ' Waits up to about ten one-second sleeps for the worker to finish on its own, then calls
        ' Abort.
        If threadCheckCerts IsNot Nothing Then
            While threadCheckCerts.IsAlive
                ' After ten waits the loop aborts the thread and exits even if it is still alive.
                If lngThreadAbortDelaySeconds >= 10 Then
                    Try
                        threadCheckCerts.Abort()
                    Catch ex As Exception
                        'ignore errors when aborting the thread
                    End Try
                    Exit While
                End If
                Threading.Thread.Sleep(1000)
                lngThreadAbortDelaySeconds += 1
            End While
        End If
        threadCheckCerts = Nothing

        'shutting down
        LogMsg(vbCrLf & Now().ToString() & ": CertScheduler Process is shutting down...", True, False)

        'log the service stop to velocity database
        Dim strError As String = ""
        ' The stop event is logged after the worker has been handled; as with the start event, a
        ' failure is only logged.
        If Not LogSchedulerEventToVelocity(g_objDb, New CertSdk.CCertSchedulerEvent.CServiceStopped("ScheduledCertCheck"), strError) Then
            strError = "ERROR, LogSchedulerEventToVelocity failed: " & strError
            LogError(strError, True, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the caller's variable with a new mutex that the calling thread does not own at
    ''' creation.
    ''' </summary>
    Public Sub CreateMutex(ByRef mNew As Threading.Mutex)
        mNew = New Threading.Mutex(False)
    End Sub

    ''' <summary>
    ''' Releases the mutex created in DoInit; Resume Next means a Nothing or already-closed handle
    ''' does not throw here.
    ''' </summary>
    Private Sub DoTerminate()
        On Error Resume Next
        g_mFile.Close()
        g_mFile = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the shared init info under g_mInitInfo, so GetInitInfo never reads a half-written
    ''' value; Nothing is ignored.
    ''' </summary>
    Public Sub SetInitInfo(ByVal objInit As CInitInfo)
        ' Returns before waiting, so a Nothing argument never takes the mutex.
        If objInit Is Nothing Then Return
        ' WaitOne and ReleaseMutex must be called on the same thread, which holds here because
        ' both are in this method.
        g_mInitInfo.WaitOne()
        g_objInit = objInit
        g_mInitInfo.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Returns a copy made by MakeCopy under the same mutex, or Nothing when no init info has been
    ''' set yet.
    ''' </summary>
    Public Sub GetInitInfo(ByRef objInit As CInitInfo)
        objInit = Nothing
        g_mInitInfo.WaitOne()
        If g_objInit IsNot Nothing Then
            ' The copy lets callers read the value after the mutex is released.
            objInit = g_objInit.MakeCopy()
        End If
        g_mInitInfo.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Writes the exception's full text to the event log; it does not stop the process from
    ''' terminating.
    ''' </summary>
    Private Sub CatchUnhandledDomainException(Sender As Object, e As UnhandledExceptionEventArgs)
        MyFunctions.WriteToEventLog("Unhandled Domain Exception:" & vbCrLf & e.ExceptionObject.ToString(), EventLogEntryType.Error)
    End Sub

End Module
