' Runs a TCP listener service that answers certificate-check requests from clients, with
' RunService calling DoInit, StartServer, WaitForThreads and DoTerminate in that order. DoInit
' merges three XML configuration sources into one document, and LoadRequiredConfig reads listener,
' database and certificate-check settings from it into shared globals and fields. StartServer
' binds the listener, records success or failure through SetInitInfo, then accepts connections
' until g_fShutdown is set. Each client goes to ProcessClient on its own thread with its own
' CVelocityDb. The thread count, debug file and init info are shared between threads and guarded
' by mutexes.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports System.Text
Imports VelConfig
Imports VelocityCertCheck
Imports CertSdk
Imports TouchSecureMsg
Imports AlveZa

Friend Class ServiceFunctions
    ''' <summary>
    ''' Merged configuration built by DoInit: a "config" root with listener and cert-check settings
    ''' as direct children and the database settings under a "velocityConfig" child.
    ''' </summary>
    Private m_docConfig As XmlDocument
    ''' <summary>
    ''' Debug log path; a blank value makes WriteDebugLine do nothing, which is how a log file that
    ''' cannot be written turns file logging off.
    ''' </summary>
    Private m_strDebugFile As String = ""
    Private m_strCertCheckDebugFile As String = ""
    ''' <summary>
    ''' The four database settings are filled by LoadRequiredConfig and copied into a fresh
    ''' CVelocityDb for every accepted client.
    ''' </summary>
    Private m_strVelocityDb As String = ""
    Private m_strVelocitySqlServer As String = ""
    Private m_strVelocityAppRole As String = ""
    Private m_strVelocityAppRolePassword As String = ""
    ''' <summary>
    ''' Set only after the listener has started, from the address actually bound, and used in the
    ''' startup message.
    ''' </summary>
    Private m_strIPAddressString As String = ""

    Public Sub New()

    End Sub

    Public Sub RunService()
        ' Registered before any other work, so an exception that escapes init or a client thread
        ' still reaches the event log.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CatchUnhandledDomainException

        'set up member variables
        m_strDebugFile = ""
        m_strCertCheckDebugFile = ""
        m_strVelocityDb = ""
        m_strVelocitySqlServer = ""
        m_strVelocityAppRole = ""
        m_strVelocityAppRolePassword = ""
        m_strIPAddressString = ""

        'Do initialization
        Dim strError As String = ""
        ' On failure the mutexes are released and a failed CInitInfo is stored, so a caller
        ' polling GetInitInfo sees the error text instead of waiting for a start that will not
        ' happen.
        If Not DoInit(strError) Then
            WriteToEventLog("DoInit failed with error: " & strError, EventLogEntryType.Error)
            DoTerminate()
            Dim objInit As New CInitInfo(False, "DoInit failed with error: " & strError)
            SetInitInfo(objInit)
            Return
        End If

        'start up the listener server, watch for connections
        StartServer()

        'make sure all active threads are complete
        WaitForThreads()

        'tidy up
        DoTerminate()
    End Sub


    ''' <summary>
    ''' The flag is set before the listener is stopped, so when Stop makes the pending
    ''' AcceptTcpClient throw, the accept loop sees the flag and exits instead of trying again.
    ''' </summary>
    Public Sub DoServerShutdown()
        g_fShutdown = True
        'stop the listener
        On Error Resume Next
        ' Errors are ignored so shutdown still completes if the listener was never created or is
        ' already stopped.
        g_sckServer.Stop()
        On Error GoTo 0

    End Sub

    Private Sub DoTerminate()
        ' Resume Next lets each remaining handle be closed even if an earlier Close fails or a
        ' handle is Nothing.
        On Error Resume Next
        g_mThreadCount.Close()
        g_mThreadCount = Nothing
        g_mFile.Close()
        g_mFile = Nothing
        g_mCertCheckFile.Close()
        g_mCertCheckFile = Nothing
    End Sub

    Public Sub WaitForThreads()
        ' Polls every 100 ms without a timeout; this returns only once every ProcessClient thread
        ' has reached its DecrementThreadCount.
        While g_lngThreadCount > 0
            Thread.Sleep(100)
        End While
    End Sub

    Public Shared Sub CreateMutex(ByRef mNew As System.Threading.Mutex)
        ' Created unowned, so the first WaitOne by any thread acquires it; ByRef lets the caller
        ' pass a global that receives the new mutex.
        mNew = New Mutex(False)
    End Sub

    ''' <summary>
    ''' Builds m_docConfig, checks that both log files can be written, then hands the document to
    ''' LoadRequiredConfig; the first failing step sets strError and returns False.
    ''' </summary>
    Private Function DoInit(ByRef strError As String) As Boolean
        strError = ""

        'do general initialization stuff
        CreateMutex(g_mThreadCount)
        ' These mutexes must exist before any logging or thread counting, which is why they are
        ' created first.
        CreateMutex(g_mFile)
        CreateMutex(g_mCertCheckFile)

        'set up the Xml document that will hold our config data
        m_docConfig = New XmlDocument()
        Dim ndConfigRoot As XmlNode = m_docConfig.CreateElement("config")
        m_docConfig.AppendChild(ndConfigRoot)

        'either use the config data from the app.config/web.config file, or from Velocity (if configured to do so)
        If g_eCCServerMode = VelConfig.CConfig.enCCServerMode.cmVelocity Then
            'load the config data from Velocity
            If Not VelConfig.CConfig.GetTouchSecureListenerConfig(g_ndConfigRoot, strError) Then
                strError = "GetTouchSecureListenerConfig failed: " & strError
                Return False
            End If

            Dim ndChild As XmlNode
            ' ImportNode with deep copy is needed because nodes belonging to another XmlDocument
            ' cannot be appended directly to this one.
            For Each ndChild In g_ndConfigRoot.ChildNodes
                ndConfigRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
            Next

            If Not VelConfig.CConfig.GetVelocityConfig(g_ndVelocityConfigRoot, strError) Then
                strError = "GetVelocityConfig failed: " & strError
                Return False
            End If

            ' Database settings are kept under their own element because LoadRequiredConfig
            ' selects "velocityConfig" and passes that subtree to LoadVelocityDbConfig.
            Dim ndVelocityConfig As XmlNode = m_docConfig.CreateElement("velocityConfig")
            ndConfigRoot.AppendChild(ndVelocityConfig)
            Dim ndValueChild As XmlNode
            For Each ndValueChild In g_ndVelocityConfigRoot.ChildNodes
                ndVelocityConfig.AppendChild(m_docConfig.ImportNode(ndValueChild, True))
            Next

            If Not VelConfig.CConfig.GetCertCheckConfig(g_ndCertCheckConfigRoot, strError) Then
                strError = "GetCertCheckConfig failed: " & strError
                Return False
            End If

            Dim ndChild2 As XmlNode
            ' Cert-check children go straight under the root after the listener settings. If both
            ' sources hold an element with the same name, SelectSingleNode in LoadRequiredConfig
            ' finds the listener's copy first.
            For Each ndChild2 In g_ndCertCheckConfigRoot.ChildNodes
                ndConfigRoot.AppendChild(m_docConfig.ImportNode(ndChild2, True))
            Next
        Else
            'app/web.config mode
            'load the config data from the app.config/web.config file
            If g_ndConfigRoot Is Nothing Then
                strError = "app config root data not set"
                Return False
            End If

            Dim ndChild As XmlNode
            For Each ndChild In g_ndConfigRoot.ChildNodes
                ndConfigRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
            Next

            If g_ndVelocityConfigRoot Is Nothing Then
                strError = "Velocity config root data not set"
                Return False
            End If

            Dim ndVelocityConfig As XmlNode = m_docConfig.CreateElement("velocityConfig")
            ndConfigRoot.AppendChild(ndVelocityConfig)
            Dim ndValueChild As XmlNode
            For Each ndValueChild In g_ndVelocityConfigRoot.ChildNodes
                ndVelocityConfig.AppendChild(m_docConfig.ImportNode(ndValueChild, True))
            Next

            If g_ndCertCheckConfigRoot Is Nothing Then
                strError = "CertCheck config root data not set"
                Return False
            End If

            Dim ndChild2 As XmlNode
            For Each ndChild2 In g_ndCertCheckConfigRoot.ChildNodes
                ndConfigRoot.AppendChild(m_docConfig.ImportNode(ndChild2, True))
            Next
        End If

        'set the debug file
        m_strDebugFile = AppPath() & "TouchSecureListenerLog.txt"

        'set the CertCheck debug file
        m_strCertCheckDebugFile = AppPath() & "TouchSecureCertCheckLog.txt"

        Dim strErr As String = ""
        Dim sw As StreamWriter

        'make sure debug files can be written
        strErr = ""
        ' The file is opened for appending, so the lines of earlier runs are kept. On failure the
        ' path is blanked, which turns file logging off instead of failing init.
        On Error Resume Next
        sw = New StreamWriter(m_strDebugFile, True)
        sw.Close()
        If Err.Number <> 0 Then
            strErr = "Error creating log file '" & m_strDebugFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0
        If strErr <> "" Then
            m_strDebugFile = ""
            WriteToEventLog(strErr, EventLogEntryType.Error)
        End If

        'make sure CertCheck debug files can be written
        strErr = ""
        ' This uses the same check as the main log: the file is opened for append, and a failure
        ' only blanks the path and writes to the event log.
        On Error Resume Next
        sw = New StreamWriter(m_strCertCheckDebugFile, True)
        sw.Close()
        If Err.Number <> 0 Then
            strErr = "Error creating CertCheck log file '" & m_strCertCheckDebugFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0
        If strErr <> "" Then
            m_strCertCheckDebugFile = ""
            WriteToEventLog(strErr, EventLogEntryType.Error)
        End If

        'now load up all of our config data
        If Not LoadRequiredConfig(m_docConfig, strError) Then
            strError = "LoadRequiredConfig failed with error: " & strError
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same steps as DoInit, but it ignores the server mode and always needs the three roots to be
    ''' preset. It also opens both log files without the append flag, so any existing log content is
    ''' truncated.
    ''' </summary>
    Private Function OLD_DoInit(ByRef strError As String) As Boolean
        strError = ""

        'do general initialization stuff
        CreateMutex(g_mThreadCount)
        CreateMutex(g_mFile)
        CreateMutex(g_mCertCheckFile)

        'set up the Xml document that will hold our config data
        m_docConfig = New XmlDocument()
        Dim ndConfigRoot As XmlNode = m_docConfig.CreateElement("config")
        m_docConfig.AppendChild(ndConfigRoot)

        'load the config data from the app.config/web.config file
        If g_ndConfigRoot Is Nothing Then
            strError = "app config root data not set"
            Return False
        End If

        Dim ndChild As XmlNode
        For Each ndChild In g_ndConfigRoot.ChildNodes
            ndConfigRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
        Next

        If g_ndVelocityConfigRoot Is Nothing Then
            strError = "Velocity config root data not set"
            Return False
        End If

        Dim ndVelocityConfig As XmlNode = m_docConfig.CreateElement("velocityConfig")
        ndConfigRoot.AppendChild(ndVelocityConfig)
        Dim ndValueChild As XmlNode
        For Each ndValueChild In g_ndVelocityConfigRoot.ChildNodes
            ndVelocityConfig.AppendChild(m_docConfig.ImportNode(ndValueChild, True))
        Next

        If g_ndCertCheckConfigRoot Is Nothing Then
            strError = "CertCheck config root data not set"
            Return False
        End If

        Dim ndChild2 As XmlNode
        For Each ndChild2 In g_ndCertCheckConfigRoot.ChildNodes
            ndConfigRoot.AppendChild(m_docConfig.ImportNode(ndChild2, True))
        Next

        'set the debug file
        m_strDebugFile = AppPath() & "TouchSecureListenerLog.txt"

        'set the CertCheck debug file
        m_strCertCheckDebugFile = AppPath() & "TouchSecureCertCheckLog.txt"

        Dim strErr As String = ""
        Dim sw As StreamWriter

        'make sure debug files can be written
        strErr = ""
        On Error Resume Next
        sw = New StreamWriter(m_strDebugFile)
        sw.Close()
        If Err.Number <> 0 Then
            strErr = "Error creating log file '" & m_strDebugFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0
        If strErr <> "" Then
            m_strDebugFile = ""
            WriteToEventLog(strErr, EventLogEntryType.Error)
        End If

        'make sure CertCheck debug files can be written
        strErr = ""
        On Error Resume Next
        sw = New StreamWriter(m_strCertCheckDebugFile)
        sw.Close()
        If Err.Number <> 0 Then
            strErr = "Error creating CertCheck log file '" & m_strCertCheckDebugFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0
        If strErr <> "" Then
            m_strCertCheckDebugFile = ""
            WriteToEventLog(strErr, EventLogEntryType.Error)
        End If

        'now load up all of our config data
        If Not LoadRequiredConfig(m_docConfig, strError) Then
            strError = "LoadRequiredConfig failed with error: " & strError
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads direct children of the merged root. The settings ip, port and velocityConfig with a
    ''' sqlServer value are always required; the cert-check API, type, license and URLs are required
    ''' only in CA mode with cmEvsator.
    ''' </summary>
    Private Function LoadRequiredConfig(ByVal doc As XmlDocument, ByRef strError As String) As Boolean
        strError = ""
        Dim ndRoot As XmlNode = GetRootNode(doc)

        'get the ip to listen on.
        Dim ndValue As XmlNode = ndRoot.SelectSingleNode("ip")
        If ndValue IsNot Nothing Then
            ' A missing "ip" element leaves g_strIP unchanged, so the check below fails only if no
            ' earlier value was set.
            g_strIP = ndValue.InnerText
        End If
        If g_strIP = "" Then
            strError = "'ip' value not loaded from config file"
            Return False
        End If

        'get the port to listen on.
        Dim fVald As Boolean = False
        ndValue = ndRoot.SelectSingleNode("port")
        If ndValue IsNot Nothing Then
            ' Port is accepted only if GetInt parses it; an absent or unparsable value fails init.
            If GetInt(ndValue.InnerText, g_intPort) Then fVald = True
        End If
        If fVald = False Then
            strError = "'port' value not loaded from config file"
            Return False
        End If

        'look for a returnValidCertStatus value.
        Dim fReturnValidCertStatus As Boolean
        ndValue = ndRoot.SelectSingleNode("returnValidCertStatus")
        If ndValue IsNot Nothing Then
            ' Optional: g_fAlwaysReturnValidCertStatus changes only when the text parses as a
            ' boolean, and is otherwise left as it was.
            If GetBool(ndValue.InnerText, fReturnValidCertStatus) Then
                g_fAlwaysReturnValidCertStatus = fReturnValidCertStatus
            End If
        End If

        'load up Velocity db info.  Db name, sql server, app role, and app role password are 
        'all loaded as part of this call
        Dim ndVelConfig As XmlNode = ndRoot.SelectSingleNode("velocityConfig")
        If ndVelConfig Is Nothing Then
            strError = "'velocityConfig' data not found in config file"
            Return False
        End If

        ' Errors here are reported only through strError, not a return value, so a non-empty
        ' strError afterwards means failure.
        AlveZa.CConfig.LoadVelocityDbConfig(ndVelConfig, m_strVelocityDb, m_strVelocitySqlServer, m_strVelocityAppRole, m_strVelocityAppRolePassword, strError)
        If strError <> "" Then
            strError = "LoadVelocityDbConfig failed with error: " & strError
            Return False
        End If

        'validate required values
        If m_strVelocityDb = "" Then m_strVelocityDb = "Velocity"
        If m_strVelocitySqlServer = "" Then
            strError = "Velocity 'sqlServer' value not found"
            Return False
        End If

        'look for the CertValidator assembly file path.  The default path is the CertValidator folder under the app path
        g_strCertValidatorAssemblyPath = ""
        ndValue = ndRoot.SelectSingleNode("certValidatorPath")
        If ndValue IsNot Nothing Then
            Dim strPath As String = ndValue.InnerText
            strPath = GetValidPathString(strPath)
            If strPath <> "" Then g_strCertValidatorAssemblyPath = strPath
        End If
        ' The default ends in a backslash because the startup log adds "CertValidator.dll"
        ' straight onto this path.
        If g_strCertValidatorAssemblyPath = "" Then g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"

        'load up the validateCertMode value.  The default value will be CheckVelocity
        g_eReaderCheckCertMode = enReaderCheckCertMode.CheckVelocity
        ndValue = ndRoot.SelectSingleNode("validateCertMode")
        If ndValue IsNot Nothing Then
            ' Comparison is case-insensitive. For example "CA" or "CertificateAuthority" selects
            ' CheckCA, and any other text, including empty, keeps CheckVelocity.
            Dim strVal As String = LCase(ndValue.InnerText)
            If strVal = "ca" Or strVal = "certificateauthority" Then
                g_eReaderCheckCertMode = enReaderCheckCertMode.CheckCA
            End If
        End If

        If g_eReaderCheckCertMode = enReaderCheckCertMode.CheckCA Then
            'load up the api to use for cert checking
            'valid values are "corestreet", "evsator"
            ndValue = ndRoot.SelectSingleNode("certCheckApi")
            If ndValue Is Nothing Then
                strError = "'certCheckApi' value not found; must be one of either 'corestreet' or 'evsator'"
                Return False
            End If

            ' Lowercased before matching, so "EVSATOR" maps to cmEvsator; an unknown value fails
            ' init rather than falling back to a default.
            Dim strCertCheckApi As String = LCase(ndValue.InnerText)
            Select Case strCertCheckApi
                Case "corestreet"
                    g_eCheckCertApi = enCheckCertApi.cmCorestreet
                Case "evsator"
                    g_eCheckCertApi = enCheckCertApi.cmEvsator
                Case Else
                    strError = "Unrecognized value found for 'certCheckApi'; must be one of either 'corestreet' or 'evsator'"
                    Return False
            End Select

            ' Only the 'evsator' API reads the type, timeout, license and URL settings.
            ' 'corestreet' needs none of them here.
            If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                'load up the cert check type
                'valid values are "ocsp" or "scvp"
                ndValue = ndRoot.SelectSingleNode("certCheckType")
                If ndValue Is Nothing Then
                    strError = "'certCheckType' value not found; must be one of either 'ocsp' or 'scvp'"
                    Return False
                End If

                Dim strCertCheckType As String = LCase(ndValue.InnerText)
                Select Case strCertCheckType
                    Case "ocsp"
                        g_eCheckCertType = enCheckCertType.ctOcsp
                    Case "scvp"
                        g_eCheckCertType = enCheckCertType.ctScvp
                    Case Else
                        strError = "Unrecognized value found for 'certCheckType'; must be one of either 'ocsp' or 'scvp'"
                        Return False
                End Select

                'get the max time allowed to wait for a CertCheck response.  Value is in seconds
                ndValue = ndRoot.SelectSingleNode("certCheckTimeout")
                If ndValue IsNot Nothing Then
                    Dim intVal As Integer
                    If GetInt(ndValue.InnerText, intVal) Then
                        ' Zero, negative or unparsable timeouts are ignored, leaving
                        ' g_intEvsatorTimeout at its existing value.
                        If intVal > 0 Then g_intEvsatorTimeout = intVal
                    End If
                End If

                'get the system id for Evsator
                If Not CEvsaTor.GetEvsatorSystemId(GetCertValidatorFile(), g_strEvsatorSystemId, strError) Then
                    strError = "GetEvsatorSystemId failed: " & strError
                    Return False
                End If

                'get the evsator license key.  This key is based explicitly to our system id.  If our system id changes,
                'we must request a new license key.  The new license key must be added to our config file.
                ndValue = ndRoot.SelectSingleNode("evsatorLicense")
                If ndValue Is Nothing Then
                    strError = "'evsatorLicense' value not found; current API system id is: " & g_strEvsatorSystemId
                    Return False
                End If
                g_strEvsatorLicense = ndValue.InnerText
                If g_strEvsatorLicense = "" Then
                    strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                    Return False
                End If

                'load the SCVP url
                Dim strUrl As String = ""
                Dim strUrls As String = ""

                ndValue = ndRoot.SelectSingleNode("evsatorScvpUrl")
                If ndValue IsNot Nothing Then
                    strUrl = ndValue.InnerText
                End If

                'load the OCSP urls
                ndValue = ndRoot.SelectSingleNode("evsatorOcspUrls")
                If ndValue IsNot Nothing Then
                    strUrls = ndValue.InnerText
                End If

                'do final validation on all loaded Evsator config values
                If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                    If g_eCheckCertType = enCheckCertType.ctScvp Then
                        If IsHttpUrl(strUrl) Then g_strEvsatorScvpUrl = strUrl
                        If g_strEvsatorScvpUrl = "" Then
                            strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"
                            If strUrl <> "" Then strError = strError & "; (value '" & strUrl & "' is not in a recognized http/https format)"
                            Return False
                        End If
                    ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
                        If strUrls <> "" Then
                            Dim arr() As String = Split(strUrls, "|")
                            Dim intIdx As Integer
                            Dim colUrls As New Collection
                            For intIdx = 0 To UBound(arr)
                                If IsHttpUrl(arr(intIdx)) Then colUrls.Add(arr(intIdx))
                            Next
                            If colUrls.Count > 0 Then
                                ReDim g_arrEvsatorOcspUrls(colUrls.Count - 1)
                                ' The VB Collection is 1-based, so item intIdx goes to array slot
                                ' intIdx - 1.
                                For intIdx = 1 To colUrls.Count
                                    g_arrEvsatorOcspUrls(intIdx - 1) = CStr(colUrls.Item(intIdx))
                                Next
                            End If
                        End If
                        ' If no entry passes, the array is not assigned here, and this check is
                        ' what reports the missing OCSP URLs.
                        If g_arrEvsatorOcspUrls Is Nothing Then
                            strError = "'evsatorOcspUrls' value not loaded for Evsator ocsp mode; | delimited url string expected"
                            Return False
                        End If
                    End If
                End If
            End If


        End If

        ndValue = Nothing
        ndRoot = Nothing
        Return True
    End Function

    Private Function IsHttpUrl(ByVal strUrl As String) As Boolean
        If InStr(strUrl, "http://", CompareMethod.Text) = 1 Then
            Return True
        ElseIf InStr(strUrl, "https://", CompareMethod.Text) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing until some start result has been stored; the read happens while holding
    ''' g_mInitInfo, so it cannot interleave with SetInitInfo.
    ''' </summary>
    Public Sub GetInitInfo(ByRef objInit As CInitInfo)
        objInit = Nothing
        g_mInitInfo.WaitOne()
        If g_objListenerInit IsNot Nothing Then objInit = g_objListenerInit.MakeCopy()
        g_mInitInfo.ReleaseMutex()
    End Sub

    Public Sub SetInitInfo(objInit As CInitInfo)
        ' A Nothing argument is ignored, so once a result is stored it is replaced but never
        ' cleared.
        If objInit IsNot Nothing Then
            g_mInitInfo.WaitOne()
            g_objListenerInit = objInit
            g_mInitInfo.ReleaseMutex()
        End If
    End Sub

    Private Sub StartServer()

        'create the TCP listener object using the configured IP and port number.
        Dim ipInterface As IPAddress = GetIP(g_strIP)
        ' Uses g_strIP and g_intPort, which LoadRequiredConfig has already checked are present.
        g_sckServer = New TcpListener(ipInterface, g_intPort)

        'start the listener
        Dim strError As String = ""

        Try
            g_sckServer.Start()
        Catch ex As Exception
            strError = "Unable to start listening on port: " & g_intPort & "; Returned error is: '" & ex.Message & "'"
        End Try

        If strError <> "" Then
            WriteToEventLog("StartServer error: " & strError, EventLogEntryType.Error)
            WriteDebugLine(Now.ToString & vbTab & "StartServer error: " & strError)
            ' Setting the shutdown flag lets RunService fall through to WaitForThreads, which
            ' returns at once with no clients, and then to DoTerminate.
            g_fShutdown = True
            Dim objInit As New CInitInfo(False, "StartServer error: " & strError)
            SetInitInfo(objInit)
            Return
        End If

        ' Success is stored only after Start has returned, so a caller of GetInitInfo sees True
        ' only once the port is actually bound.
        Dim objInit2 As New CInitInfo(True, "")
        SetInitInfo(objInit2)

        m_strIPAddressString = ipInterface.ToString()

        'write out that we're listening to our debug log
        Dim strListen As New StringBuilder()
        With strListen
            .AppendLine("TouchSecureListener component is listening on port: '" & g_intPort & "' at IP: '" & m_strIPAddressString & "'")
            .AppendLine("ValidateCert Mode is: '" & g_eReaderCheckCertMode.ToString() & "'")
            Dim strWork As String
            If g_fAlwaysReturnValidCertStatus = True Then
                strWork = "ON"
            Else
                strWork = "OFF"
            End If
            .AppendLine("Always Return ValidCertStatus option is turned: " & strWork)
            If g_eReaderCheckCertMode = enReaderCheckCertMode.CheckCA Then
                Dim strApi As String = ""
                If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
                    strApi = "CORESTREET"
                ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                    strApi = "EVSATOR"
                End If
                .AppendLine("CheckCert API is: '" & strApi & "'")
                If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                    .AppendLine("Evsator SystemId is: '" & g_strEvsatorSystemId & "'")
                    .AppendLine("Evsator CertCheck timeout is: '" & g_intEvsatorTimeout & "'")
                    If g_eCheckCertType = enCheckCertType.ctScvp Then
                        .AppendLine("Evsator CheckCert type is: 'SCVP'")
                        .AppendLine("Evsator SCVP Url is: '" & g_strEvsatorScvpUrl & "'")
                    ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
                        .AppendLine("Evsator CheckCert type is: 'OCSP'")
                        .AppendLine("Evsator OCSP Urls are: " & GetEvsatorOcspUrlString())
                    End If
                End If
                .AppendLine("CheckCert assembly file path is: '" & g_strCertValidatorAssemblyPath & "CertValidator.dll'")

                'get more verbose version data
                Dim strVer As String = ""
                Dim strVerError As String = ""
                ' A failure to get version data is only written into the startup message and does
                ' not stop the service.
                If Not GetEvsatorVersionInfo(strVer, strVerError) Then
                    .AppendLine("GetEvsatorVersionInfo failed with error: " & strVerError)
                Else
                    .AppendLine("Evsator API version is: " & strVer)
                End If
            End If
        End With

        WriteDebugLine(Now.ToString & vbTab & "TouchSecureListener Component started successfully.  " & strListen.ToString())
        WriteToEventLog("TouchSecureListener Component started successfully.  " & strListen.ToString(), EventLogEntryType.Information)

        While (Not g_fShutdown)
            'delegate accepting TCP client connection requests to our ProcessClient() method.  This happens
            'in a separate thread so we can accept any number of clients concurrently.
            Dim objClient As TcpClient = Nothing
            Dim fException As Boolean = False
            Try
                ' AcceptTcpClient blocks. An exception, such as the one thrown when
                ' DoServerShutdown stops the listener, is swallowed, and the loop then checks
                ' g_fShutdown.
                objClient = g_sckServer.AcceptTcpClient()
            Catch ex As Exception
                fException = True
            End Try

            If Not fException And objClient IsNot Nothing Then
                Dim thrMine As New Thread(AddressOf ProcessClient)
                ' The client, thread and database object are passed in one Collection in this
                ' order, because ProcessClient reads them back by position 1, 2 and 3.
                Dim colThread As New Collection
                colThread.Add(objClient)
                colThread.Add(thrMine)

                'create and send a unique velocity db object to the thread
                Dim objVelDb As New CVelocityDb(m_strVelocityAppRole, m_strVelocityAppRolePassword, m_strVelocityDb, m_strVelocitySqlServer)

                colThread.Add(objVelDb)

                ' The count goes up before the thread starts, so WaitForThreads cannot see zero
                ' while a thread that was just launched is still running.
                IncrementThreadCount()
                thrMine.Start(colThread)

                'release the client and thread objects to the garbage collector
                colThread = Nothing
                objClient = Nothing
                thrMine = Nothing
            End If

            If g_fShutdown Then Exit While
        End While
        WriteDebugLine(Now.ToString & vbTab & "Service is shutting down...")
    End Sub

    Private Function GetEvsatorOcspUrlString() As String
        If g_arrEvsatorOcspUrls Is Nothing Then
            Return ""
        Else
            Dim intIdx As Integer
            Dim sb As New StringBuilder
            For intIdx = 0 To g_arrEvsatorOcspUrls.Length - 1
                If intIdx > 0 Then sb.Append("; ")
                sb.Append("'" & g_arrEvsatorOcspUrls(intIdx) & "'")
            Next
            Return sb.ToString()
        End If
    End Function

    ''' <summary>
    ''' fWriteLine False writes the text with no line ending. Appends from all client threads are
    ''' serialised by g_mFile.
    ''' </summary>
    Private Sub WriteDebugLine(ByVal str As String, Optional ByVal fWriteLine As Boolean = True)
        If m_strDebugFile <> "" Then
            ' With Resume Next, a failure to open or write the file still lets ReleaseMutex run,
            ' so other threads are not left blocked on g_mFile.
            On Error Resume Next
            g_mFile.WaitOne()
            Dim sw As StreamWriter = File.AppendText(m_strDebugFile)
            If fWriteLine Then
                sw.WriteLine(str)
            Else
                sw.Write(str)
            End If
            sw.Close()
            g_mFile.ReleaseMutex()
            On Error GoTo 0
        End If
    End Sub

    Public Sub IncrementThreadCount()
        ' The read-modify-write is done under a mutex because client threads decrement the count
        ' concurrently.
        g_mThreadCount.WaitOne()
        g_lngThreadCount = g_lngThreadCount + 1
        g_mThreadCount.ReleaseMutex()
    End Sub

    Public Sub DecrementThreadCount()
        g_mThreadCount.WaitOne()
        g_lngThreadCount = g_lngThreadCount - 1
        g_mThreadCount.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Handles one client on its own thread. Every return path closes the client and calls
    ''' DecrementThreadCount once, which WaitForThreads relies on.
    ''' </summary>
    Private Sub ProcessClient(ByVal objCollection As Object)
        Dim colThread As Collection = CType(objCollection, Collection)
        Dim objClient As TcpClient = CType(colThread.Item(1), TcpClient)
        Dim tr As Thread = CType(colThread.Item(2), Thread)
        Dim objVel As CVelocityDb = CType(colThread.Item(3), CVelocityDb)

        colThread = Nothing
        objCollection = Nothing

        WriteDebugLine(vbCrLf & "Accepted connection from new client at: " & Now().ToString())
        Dim strClientIP As String = ""
        Dim intClientPort As Integer
        Dim strClientString As String = ""
        ' When the remote endpoint cannot be read as an IPEndPoint, the IP and description stay
        ' blank and the later events and log lines carry empty client details.
        Dim IP As IPEndPoint = CType(objClient.Client.RemoteEndPoint, System.Net.IPEndPoint)
        If IP IsNot Nothing Then
            strClientIP = IP.Address.ToString()
            intClientPort = IP.Port
            strClientString = "(client IP=" & strClientIP & ", port=" & intClientPort & ")"
        End If
        WriteDebugLine(Now.ToString & vbTab & "Client connection info is: " & strClientString)


        Dim strReaderStatus As String = ""
        Dim byteCardBinId() As Byte = Nothing
        Dim strError As String = ""
        Dim objDbVel As CDb

        'call the method to handle the cert request.
        Dim objTSMessaging As TCPHandleClient
        With objVel
            ' handleCertRequest gets a CDb built from the same four settings, while events are
            ' logged through objVel itself.
            objDbVel = New CDb(.m_strAppRole, .m_strAppRolePassword, .m_strDbName, .m_strSqlServerName)
        End With

        Dim fCertFound As Boolean
        Dim velocityStatus As CertCheck.enCertStatus = Nothing
        Dim velocityHostUserId As Long
        Dim strFirstName, strLastName As String
        Dim strErrorMsg As String

        Dim strHandleError As String
        Dim fSuccess As Boolean

        strFirstName = ""
        strLastName = ""
        strErrorMsg = ""
        strHandleError = ""

        'call handleCertRequest
        On Error Resume Next
        objTSMessaging = New TCPHandleClient(objClient, g_fAlwaysReturnValidCertStatus)
        If Err.Number <> 0 Then
            strHandleError = "Exception creating TouchSecureMsg instance; #" & Err.Number & ", " & Err.Description
        Else
            fSuccess = objTSMessaging.handleCertRequest(objDbVel, strReaderStatus, byteCardBinId, fCertFound, velocityStatus, velocityHostUserId, strFirstName, strLastName, strErrorMsg)
            If Err.Number <> 0 Then
                strHandleError = "Exception calling handleCertRequest; #" & Err.Number & ", " & Err.Description
            End If
        End If
        On Error GoTo 0

        'log the event to Velocity, and return the error back to the client
        If strHandleError <> "" Then
            strError = strHandleError
            Dim strLogError As String = ""
            If Not LogTouchSecureEventToVelocity(objVel, New CTouchSecureEvent.CErrorProcessingMsgEvent("TouchSecureListener", strClientIP, strError), strLogError) Then
                strError = strError & vbCrLf & "LogTouchSecureEventToVelocity failed: " & strLogError
            End If
            'log the cert status to the event log.  This error needs to be logged, so we can see what various clients are doing
            WriteToEventLog("ERROR for client " & strClientString & "; " & strError, EventLogEntryType.Error)
            WriteDebugLine(Now.ToString & vbTab & "ERROR for client " & strClientString & "; " & strError)
            DecrementThreadCount()
            On Error Resume Next
            objClient.Close()
            On Error GoTo 0
            Return
        End If

        'check if we were successful.  If the status is failed, we're done.
        If Not fSuccess Then
            strError = strErrorMsg
            Dim strLogError As String = ""
            If Not LogTouchSecureEventToVelocity(objVel, New CTouchSecureEvent.CErrorProcessingMsgEvent("TouchSecureListener", strClientIP, strError), strLogError) Then
                strError = strError & vbCrLf & "LogTouchSecureEventToVelocity failed: " & strLogError
            End If
            strError = "handleCertRequest failed: " & strError
            'log the cert status to the event log.  This error needs to be logged, so we can see what various clients are doing
            WriteToEventLog("ERROR for client " & strClientString & "; " & strError, EventLogEntryType.Error)
            WriteDebugLine(Now.ToString & vbTab & "ERROR for client " & strClientString & "; " & strError)
            DecrementThreadCount()
            On Error Resume Next
            objClient.Close()
            On Error GoTo 0
            Return
        End If

        'handleCertRequest completed successfully.
        WriteDebugLine(Now.ToString & vbTab & "handleCertRequest succeeded! readerStatus=" & strReaderStatus & ",certFound=" & fCertFound.ToString() & ",velocityStatus=" & velocityStatus.ToString() & ",hostUserId=" & velocityHostUserId.ToString() & ",firstName=" & strFirstName & ",lastName=" & strLastName)

        'convert the byteCardBinId array to a fascn string
        Dim strFascn As String = ""
        If Not byteCardBinId Is Nothing Then
            Dim y As Long
            Dim sb As New StringBuilder
            Dim strHexByte As String

            For y = 0 To byteCardBinId.Length - 1
                ' Convert.ToString with base 16 gives lowercase hex without padding, so each byte
                ' is padded to two digits. For example bytes 10 and 255 become "0aff".
                strHexByte = Convert.ToString(byteCardBinId(CInt(y)), 16)
                If Len(strHexByte) = 1 Then strHexByte = "0" & strHexByte
                sb.Append(strHexByte)
            Next y
            strFascn = sb.ToString()
        End If
        WriteDebugLine(Now.ToString & vbTab & "cert fascn value=" & strFascn)

        Dim objTouchSecureEvent As CTouchSecureEvent = Nothing
        ' The reader status is matched case-insensitively. Anything other than "valid" or
        ' "invalid", including an empty string, is logged as an unknown status carrying the raw
        ' text.
        Select Case LCase(strReaderStatus)
            Case "valid"
                objTouchSecureEvent = New CTouchSecureEvent.CValidVelocityCertEvent("TouchSecureListener", strClientIP, strFascn)
            Case "invalid"
                objTouchSecureEvent = New CTouchSecureEvent.CInvalidVelocityCertEvent("TouchSecureListener", strClientIP, strFascn)
            Case Else
                objTouchSecureEvent = New CTouchSecureEvent.CUnknownTouchSecureCertStatusEvent("TouchSecureListener", strReaderStatus, strClientIP, strFascn)
        End Select


        'log the event to Velocity
        Dim strVelocityStatusDetail As String = ""
        ' On this success path a logging failure only reaches the debug file; the connection is
        ' still closed and the thread count still goes down.
        If Not LogTouchSecureEventToVelocity(objVel, objTouchSecureEvent, strVelocityStatusDetail) Then
            WriteDebugLine(Now.ToString & vbTab & "LogCertCheckEventToVelocity failed: " & strVelocityStatusDetail)
        End If

        'close the connection from our side
        On Error Resume Next
        objClient.Close()
        On Error GoTo 0
        DecrementThreadCount()
    End Sub

    ''' <summary>
    ''' Returns False with a message when no database object is given; otherwise it passes the
    ''' server name, database name and app role password to CTouchSecureEvent.LogEvent and prefixes
    ''' any error it returns.
    ''' </summary>
    Private Function LogTouchSecureEventToVelocity(ByVal objVelDb As CVelocityDb, ByVal objEvent As CTouchSecureEvent, ByRef strError As String) As Boolean
        strError = ""
        If objVelDb Is Nothing Then
            strError = "Velocity data not found"
            Return False
        End If

        If Not CTouchSecureEvent.LogEvent(objEvent, objVelDb.m_strSqlServerName, objVelDb.m_strDbName, objVelDb.m_strAppRolePassword, strError) Then
            strError = "LogEvent failed with error: " & strError
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only records the exception text in the event log; it does not handle the exception or keep
    ''' the process running.
    ''' </summary>
    Private Sub CatchUnhandledDomainException(ByVal Sender As Object, ByVal e As UnhandledExceptionEventArgs)
        WriteToEventLog("Unhandled Domain Exception:" & vbCrLf & e.ExceptionObject.ToString(), EventLogEntryType.Error)
    End Sub

End Class
