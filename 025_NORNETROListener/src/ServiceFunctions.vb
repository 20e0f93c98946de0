Imports System.Net.Sockets
Imports System.Text
Imports AlveZa

Friend Class ServiceFunctions
    ''' <summary>
    ''' Raised by ProcessClient on that client's own thread, after the reply has gone back and the
    ''' socket is closed. It carries the reader's remote IP and port and the outer XML of the
    ''' nornetro document built for the message. Handlers run synchronously, so a slow handler
    ''' delays the forwarding to XML servers that follows the RaiseEvent. It also holds that client
    ''' thread, which keeps g_lngThreadCount above zero until the handler returns.
    ''' </summary>
    Public Event NORNETROTransactionMessage(ByVal strNornetroIP As String, ByVal intNornetroPort As Integer, ByVal strMsg As String)

    'Service Init
    Private m_docMessages As Xml.XmlDocument = Nothing
    ''' <summary>
    ''' Both message templates, m_docMessages and this one, are loaded once by DoInit and only read
    ''' afterwards. The accept loops never pass them to a client thread directly. Each connection
    ''' gets its own XmlDocument rebuilt from OuterXml, so parsing on one thread never touches a
    ''' document that another thread is using.
    ''' </summary>
    Private m_docOcspMessages As Xml.XmlDocument = Nothing
    ''' <summary>
    ''' Merged configuration built by DoInit. The app config children sit directly under a config
    ''' root and the cert-check config children follow them; the Velocity config children sit under
    ''' a velocityConfig element. Client threads read readerDataFilePath and xmlDataFilePath from it
    ''' for every message, so it must not change once StartServer begins accepting.
    ''' </summary>
    Private m_docConfig As Xml.XmlDocument = Nothing
    ''' <summary>
    ''' Full path of the reader debug log. It is empty when no debugFilePath is configured or the
    ''' file could not be created, and WriteDebugLine skips its file step entirely while it is
    ''' empty.
    ''' </summary>
    Private m_strDebugFile As String = ""
    ''' <summary>
    ''' Same rule as m_strDebugFile, for the cert-check log written by WriteOcspDebugLine.
    ''' </summary>
    Private m_strOcspDebugFile As String = ""
    ''' <summary>
    ''' Holds one CRUUFuncs.CReaderData per configured reader entry, and entries with the same IP
    ''' are all kept. LoadRequiredConfig replaces the whole collection. The start-up reader commands
    ''' lock this object while enumerating it, so code that adds to it or replaces it while those
    ''' threads run must lock the same instance.
    ''' </summary>
    Private m_colReaderData As New Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Connection string for the NORNETRO database. Each thread that needs the database builds its
    ''' own CDb from this and m_strDbName instead of sharing one instance.
    ''' </summary>
    Private m_strConnString As String = ""
    ''' <summary>
    ''' Database name taken from the Database= part of m_strConnString by ParseConnString. It is
    ''' required unless m_fDisableNornetroDb is True.
    ''' </summary>
    Private m_strDbName As String = ""
    ''' <summary>
    ''' When True, no CDb is created for logging or saving. The debug helpers then write only to
    ''' files, transaction ids come from an in-memory counter, and SaveOcspTransactionResponse
    ''' reports success without saving anything.
    ''' </summary>
    Private m_fDisableNornetroDb As Boolean = False
    ''' <summary>
    ''' The four Velocity values are copied into a new CVelocityDb for every cert-check connection.
    ''' In Velocity database mode the database and server are cleared, and the role fields keep the
    ''' empty values that RunService gave them.
    ''' </summary>
    Private m_strVelocityDb As String = ""
    Private m_strVelocitySqlServer As String = ""
    Private m_strVelocityAppRole As String = ""
    Private m_strVelocityAppRolePassword As String = ""

    ''' <summary>
    ''' Text form of the address the main listener bound to. StartServer sets it only to build the
    ''' start-up status message.
    ''' </summary>
    Private m_strIPAddressString As String = ""

    ''' <summary>
    ''' Handles of the two start-up threads. StartServer keeps them so it can wait for them during
    ''' shutdown. StartServer or StartCertCheckListener aborts and clears them when a listener fails
    ''' to start.
    ''' </summary>
    Private m_thOptionalDataInit As Threading.Thread = Nothing

    Private m_thTimeClockInit As Threading.Thread = Nothing

    Private Class CReaderTransaction
        Public m_lngDbId As Long = 0
        Public m_strDateTime As String = ""
        Public m_strReaderIP As String = ""
        Public m_lngReaderPort As Long = 0
        Public m_bRequest() As Byte = Nothing
        Public m_lngMessageNumber As Long = 0
        Public m_docParsedData As Xml.XmlDocument = Nothing
        Public m_bResponse() As Byte = Nothing
        Public m_strMessageError As String = ""
        Public m_lngTransactionId As Long = 0
    End Class

    ''' <summary>
    ''' Entry point for one service run, and it blocks for the service's whole life. The steps are
    ''' DoInit, then StartServer (which returns only after shutdown or a failed main-listener
    ''' start), then WaitForThreads and DoTerminate. Start-up success or failure is reported through
    ''' SetInitInfo rather than a return value, so callers read the outcome with GetInitInfo.
    ''' </summary>
    Public Sub RunService()
        ' Registered before anything else, so an exception that escapes any thread started later,
        ' including client and check threads, is at least written to the event log.
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf CatchUnhandledDomainException

        'Need to set this again because the class instance is marked as the entry point
        m_docMessages = Nothing
        m_docOcspMessages = Nothing
        m_strDebugFile = ""
        m_strOcspDebugFile = ""
        m_colReaderData = New Collection
        m_strConnString = ""
        m_strDbName = ""
        m_fDisableNornetroDb = False
        m_strVelocityDb = ""
        m_strVelocitySqlServer = ""
        m_strVelocityAppRole = ""
        m_strVelocityAppRolePassword = ""
        m_strIPAddressString = ""
        m_thOptionalDataInit = Nothing
        m_thTimeClockInit = Nothing

        'Initialize globals
        Dim strError As String = ""
        ' Every failing return in DoInit happens before the two start-up threads are started, so
        ' on failure only the mutexes DoInit created need closing. On success the start-up threads
        ' are already running when StartServer is called.
        If (DoInit(strError) = False) Then
            'Init failed, write to event log and terminate
            WriteToEventLog("DoInit failed with error: " & strError, EventLogEntryType.Error)
            DoTerminate()

            ' Only the main-listener slot (False) is set here. The cert-check slot is left as it
            ' was, because StartCertCheckListener never ran.
            Dim objInit As New CInitInfo(False, "DoInit failed with error: " & strError)
            SetInitInfo(False, objInit)
            Return
        End If

        'Start the server
        StartServer()

        'Wait for all threads to terminate
        WaitForThreads()

        'Terminate globals
        DoTerminate()


    End Sub

    ''' <summary>
    ''' Called from outside, and also by both listener start-up paths when a bind fails. g_fShutdown
    ''' is set first because the accept loops and the start-up reader loops all test it. Stopping a
    ''' TcpListener closes its socket, so a thread blocked in AcceptTcpClient gets an exception,
    ''' sees the flag and leaves its loop.
    ''' </summary>
    Public Sub DoServerShutdown()
        g_fShutdown = True

        'close the socket; if it isn't open, this will simply fail
        On Error Resume Next
        ' Under On Error Resume Next a failure here, such as a listener that was never created, is
        ' skipped, and the second Stop is still attempted.
        g_sckServer.Stop()
        g_sckOcsp.Stop()
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Closes the seven mutexes created by DoInit and clears their globals. It must run only after
    ''' WaitForThreads, because counted client threads use g_mThreadCount and g_mOcspThreadCount on
    ''' their way out. Resume Next lets each close go ahead even when an earlier one fails or its
    ''' mutex was never made.
    ''' </summary>
    Private Sub DoTerminate()
        On Error Resume Next
        g_mThreadCount.Close()
        g_mThreadCount = Nothing

        g_mOcspThreadCount.Close()
        g_mOcspThreadCount = Nothing

        g_mFile.Close()
        g_mFile = Nothing

        g_mOcspFile.Close()
        g_mOcspFile = Nothing

        g_mCertStatus.Close()
        g_mCertStatus = Nothing

        g_mOcspTransactionId.Close()
        g_mOcspTransactionId = Nothing

        g_mDbMutex.Close()
        g_mDbMutex = Nothing
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Polls every 100 ms until every counted main-listener thread has finished, then does the same
    ''' for the counted cert-check threads. Only threads that call the Increment methods are
    ''' included. The two start-up threads are not counted.
    ''' </summary>
    Public Sub WaitForThreads()
        'Wait for all threads to terminate
        Do While g_lngThreadCount > 0
            System.Threading.Thread.Sleep(100)
        Loop

        Do While g_lngOcspThreadCount > 0
            System.Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Creates an unnamed mutex that no thread owns yet and stores it through the ByRef argument,
    ''' so the globals can be passed in directly. A .NET mutex belongs to the thread that acquired
    ''' it. For that reason each WaitOne in this class is paired with a ReleaseMutex later in the
    ''' same method, on the same thread.
    ''' </summary>
    Public Shared Sub CreateMutex(ByRef mNew As System.Threading.Mutex)
        mNew = New System.Threading.Mutex(False)

    End Sub

    ''' <summary>
    ''' Prepares everything StartServer needs and returns False with strError set at the first
    ''' failure. The order matters. The mutexes come first because WriteDebugLine, which
    ''' LoadRequiredConfig can call, takes g_mFile. The debug file paths are set before
    ''' LoadRequiredConfig so that such a line can reach the file.
    ''' </summary>
    Private Function DoInit(ByRef strError As String) As Boolean
        strError = ""

        CreateMutex(g_mThreadCount)
        CreateMutex(g_mOcspThreadCount)
        CreateMutex(g_mFile)
        CreateMutex(g_mOcspFile)
        CreateMutex(g_mCertStatus)
        CreateMutex(g_mOcspTransactionId)
        CreateMutex(g_mDbMutex)

        'Load messages
        Dim strMsgFile As String = FilePathOnly(System.Reflection.Assembly.GetExecutingAssembly.Location()) & "Message.xml"
        ' Message.xml is looked for beside the executing assembly, while OCSPMessage.xml below is
        ' looked for under AppPath(). The two files are located by different helpers.
        m_docMessages = New Xml.XmlDocument
        On Error Resume Next
        m_docMessages.Load(strMsgFile)
        If (Err.Number <> 0) Then
            strError = "Error loading Message.xml file from: '" & strMsgFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If (strError <> "") Then
            Return False
        End If

        m_docOcspMessages = New Xml.XmlDocument
        On Error Resume Next
        m_docOcspMessages.Load(AppPath() & "OCSPMessage.xml")
        If (Err.Number <> 0) Then
            strError = "Error loading OCSPMessage.xml file; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If (strError <> "") Then
            Return False
        End If

        'Load config
        'Load application settings and velocity settings into one config document
        m_docConfig = New Xml.XmlDocument
        ' A new document is built instead of reusing the source nodes. ImportNode with deep=True
        ' copies each child, so the global config nodes are left unchanged.
        Dim ndRoot As Xml.XmlNode = m_docConfig.CreateElement("config")
        m_docConfig.AppendChild(ndRoot)

        If (g_ndConfigRoot Is Nothing) Then
            strError = "app config root data not set"
            Return False
        End If

        Dim ndConfig As Xml.XmlNode
        ' App config children are appended before the cert-check children. For a setting name that
        ' appears in both sources, the app config copy comes first, and SelectSingleNode in
        ' LoadRequiredConfig and in the client threads returns that one.
        For Each ndConfig In g_ndConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndConfig, True))
        Next
        If (g_ndVelocityConfigRoot Is Nothing) Then
            strError = "Velocity config root data not set"
            Return False
        End If

        ' Velocity settings are kept under their own velocityConfig element, which
        ' LoadRequiredConfig hands whole to LoadVelocityDbConfig.
        Dim ndVelocityRoot As Xml.XmlNode = m_docConfig.CreateElement("velocityConfig")
        ndRoot.AppendChild(ndVelocityRoot)

        Dim ndVelocityConfig As Xml.XmlNode
        For Each ndVelocityConfig In g_ndVelocityConfigRoot.ChildNodes
            ndVelocityRoot.AppendChild(m_docConfig.ImportNode(ndVelocityConfig, True))
        Next

        'add checkcert config data to config data app will use
        If (g_ndCertCheckConfigRoot Is Nothing) Then
            strError = "CertCheck config root data not set"
            Return False
        End If

        Dim ndCertCheckConfig As Xml.XmlNode
        For Each ndCertCheckConfig In g_ndCertCheckConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndCertCheckConfig, True))
        Next

        'Check that if debug path load successfully, that we can write to path
        Dim ndDebug As Xml.XmlNode = ndRoot.SelectSingleNode("debugFilePath")
        ' debugFilePath is read from its value attribute. With no element, or with an empty value,
        ' both debug paths stay empty and file logging is off.
        If (Not (ndDebug Is Nothing)) Then
            Dim strPath As String = ""
            GetAttributeValue(ndDebug, "value", strPath)
            If (strPath <> "") Then
                m_strDebugFile = GetValidPathString(strPath) & "debug.txt"
                m_strOcspDebugFile = GetValidPathString(strPath) & "ocspDebug.txt"

                Dim strDebugError As String = ""

                On Error Resume Next
                ' debug.txt and ocspDebug.txt are opened for appending, so the lines of earlier
                ' runs are kept. A file that cannot be created turns off only that one file log,
                ' and start-up continues.
                Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(m_strDebugFile, True)
                sw.Close()
                If (Err.Number <> 0) Then
                    strDebugError = "Error creating debug file '" & m_strDebugFile & "'; #" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0

                If (strDebugError <> "") Then
                    'Error creating new file 
                    m_strDebugFile = ""
                    WriteToEventLog(strDebugError, EventLogEntryType.Error)
                End If


                ' The error text is reset here so that a failure on the first file does not also
                ' turn off the second.
                strDebugError = ""
                On Error Resume Next
                sw = New System.IO.StreamWriter(m_strOcspDebugFile, True)
                sw.Close()
                If (Err.Number <> 0) Then
                    strDebugError = "Error creating ocspDebug file '" & m_strOcspDebugFile & "'; #" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0

                If (strDebugError <> "") Then
                    'Error creating new file 
                    m_strOcspDebugFile = ""
                    WriteToEventLog(strDebugError, EventLogEntryType.Error)
                End If

            End If
        End If

        'Load a few pieces of info from the config file
        If Not (LoadRequiredConfig(m_docConfig, strError)) Then
            strError = "LoadRequiredConfig failed with error: " & strError
            Return False
        End If

        'Turn on optional reader data
        m_thOptionalDataInit = New Threading.Thread(New System.Threading.ThreadStart(AddressOf TurnOnOptionalReaderDataOnInit))
        ' The init threads start only after LoadRequiredConfig has filled m_colReaderData,
        ' m_fDisableNornetroDb and the database settings they read. They run at the same time as
        ' each other and as StartServer.
        m_thOptionalDataInit.Start()

        'Set the reader clocks
        m_thTimeClockInit = New Threading.Thread(New System.Threading.ThreadStart(AddressOf SendSetRealTimeClockOnInit))
        ' DoInit returns True right after starting the two threads and does not wait for them, so
        ' their reader commands run while StartServer binds its listeners.
        m_thTimeClockInit.Start()

        Return True

    End Function

    ''' <summary>
    ''' Performs the same steps as DoInit, except that both debug files are opened without the
    ''' append flag, so an existing debug.txt and ocspDebug.txt are emptied at start-up.
    ''' </summary>
    Private Function OLD_DoInit(ByRef strError As String) As Boolean
        strError = ""

        CreateMutex(g_mThreadCount)
        CreateMutex(g_mOcspThreadCount)
        CreateMutex(g_mFile)
        CreateMutex(g_mOcspFile)
        CreateMutex(g_mCertStatus)
        CreateMutex(g_mOcspTransactionId)
        CreateMutex(g_mDbMutex)

        'Load messages
        Dim strMsgFile As String = FilePathOnly(System.Reflection.Assembly.GetExecutingAssembly.Location()) & "Message.xml"
        m_docMessages = New Xml.XmlDocument
        On Error Resume Next
        m_docMessages.Load(strMsgFile)
        If (Err.Number <> 0) Then
            strError = "Error loading Message.xml file from: '" & strMsgFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If (strError <> "") Then
            Return False
        End If

        m_docOcspMessages = New Xml.XmlDocument
        On Error Resume Next
        m_docOcspMessages.Load(AppPath() & "OCSPMessage.xml")
        If (Err.Number <> 0) Then
            strError = "Error loading OCSPMessage.xml file; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If (strError <> "") Then
            Return False
        End If

        'Load config
        'Load application settings and velocity settings into one config document
        m_docConfig = New Xml.XmlDocument
        Dim ndRoot As Xml.XmlNode = m_docConfig.CreateElement("config")
        m_docConfig.AppendChild(ndRoot)

        If (g_ndConfigRoot Is Nothing) Then
            strError = "app config root data not set"
            Return False
        End If

        Dim ndConfig As Xml.XmlNode
        For Each ndConfig In g_ndConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndConfig, True))
        Next
        If (g_ndVelocityConfigRoot Is Nothing) Then
            strError = "Velocity config root data not set"
            Return False
        End If

        Dim ndVelocityRoot As Xml.XmlNode = m_docConfig.CreateElement("velocityConfig")
        ndRoot.AppendChild(ndVelocityRoot)

        Dim ndVelocityConfig As Xml.XmlNode
        For Each ndVelocityConfig In g_ndVelocityConfigRoot.ChildNodes
            ndVelocityRoot.AppendChild(m_docConfig.ImportNode(ndVelocityConfig, True))
        Next

        'add checkcert config data to config data app will use
        If (g_ndCertCheckConfigRoot Is Nothing) Then
            strError = "CertCheck config root data not set"
            Return False
        End If

        Dim ndCertCheckConfig As Xml.XmlNode
        For Each ndCertCheckConfig In g_ndCertCheckConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndCertCheckConfig, True))
        Next

        'Check that if debug path load successfully, that we can write to path
        Dim ndDebug As Xml.XmlNode = ndRoot.SelectSingleNode("debugFilePath")
        If (Not (ndDebug Is Nothing)) Then
            Dim strPath As String = ""
            GetAttributeValue(ndDebug, "value", strPath)
            If (strPath <> "") Then
                m_strDebugFile = GetValidPathString(strPath) & "debug.txt"
                m_strOcspDebugFile = GetValidPathString(strPath) & "ocspDebug.txt"

                Dim strDebugError As String = ""

                On Error Resume Next
                Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(m_strDebugFile)
                sw.Close()
                If (Err.Number <> 0) Then
                    strDebugError = "Error creating debug file '" & m_strDebugFile & "'; #" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0

                If (strDebugError <> "") Then
                    'Error creating new file 
                    m_strDebugFile = ""
                    WriteToEventLog(strDebugError, EventLogEntryType.Error)
                End If


                strDebugError = ""
                On Error Resume Next
                sw = New System.IO.StreamWriter(m_strOcspDebugFile)
                sw.Close()
                If (Err.Number <> 0) Then
                    strDebugError = "Error creating ocspDebug file '" & m_strOcspDebugFile & "'; #" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0

                If (strDebugError <> "") Then
                    'Error creating new file 
                    m_strOcspDebugFile = ""
                    WriteToEventLog(strDebugError, EventLogEntryType.Error)
                End If

            End If
        End If

        'Load a few pieces of info from the config file
        If Not (LoadRequiredConfig(m_docConfig, strError)) Then
            strError = "LoadRequiredConfig failed with error: " & strError
            Return False
        End If

        'Turn on optional reader data
        m_thOptionalDataInit = New Threading.Thread(New System.Threading.ThreadStart(AddressOf TurnOnOptionalReaderDataOnInit))
        m_thOptionalDataInit.Start()

        m_thTimeClockInit = New Threading.Thread(New System.Threading.ThreadStart(AddressOf SendSetRealTimeClockOnInit))
        m_thTimeClockInit.Start()

        Return True

    End Function

    ''' <summary>
    ''' This runs on its own thread started by DoInit and uses its own CDb, or none when the NORNETRO
    ''' database is disabled. In that case WriteDebugLine writes only to the debug file.
    ''' </summary>
    Private Sub TurnOnOptionalReaderDataOnInit()
        'Create new db instance, if needed
        Dim objDb As CDb = Nothing

        If (Not (m_fDisableNornetroDb)) Then
            objDb = New CDb(m_strDbName, m_strConnString)
        End If

        WriteDebugLine(objDb, Now.ToString & vbTab & "TurnOnOptionalReaderDataOnInit is starting...", True)

        'Turn on optional reader data
        Dim intReaderCount As Integer
        ' No IP filter is given and fIsServiceInit is True. Every eligible reader is tried, and a
        ' failed send is logged as a Warning. intReaderCount counts the readers a send was
        ' attempted for, including failed ones.
        TurnOnOptionalDataInReader(objDb, , True, intReaderCount)

        WriteDebugLine(objDb, Now.ToString & vbTab & "TurnOnOptionalReaderDataOnInit has COMPLETED! Optional data reader count = " & intReaderCount, True)

        objDb = Nothing

        ' The word "successfully" is written whatever the individual sends returned. Per-reader
        ' failures are logged separately inside TurnOnOptionalDataInReader.
        WriteToEventLog("TurnOnOptionalReaderDataOnInit completed successfully with optional data reader count = " & intReaderCount, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Runs on its own start-up thread. It sets the clock of every configured reader, then asks
    ''' every reader for its firmware version, one reader at a time. It uses its own CDb, or none
    ''' when the NORNETRO database is disabled, in which case its lines go only to the debug file.
    ''' </summary>
    Private Sub SendSetRealTimeClockOnInit()
        'Create new db instance, if needed
        Dim objDb As CDb = Nothing

        If (Not (m_fDisableNornetroDb)) Then
            objDb = New CDb(m_strDbName, m_strConnString)
        End If

        WriteDebugLine(objDb, Now.ToString & vbTab & "SendSetRealTimeClockOnInit is starting...", True)

        Dim intReaderCount As Integer
        ' Sent to every configured reader with no IP filter, and failures are logged as Warnings.
        ' The 1938 pass on the other start-up thread differs: it reaches only readers with
        ' checkOcsp False and send1938 True.
        SendSetRealTimeClockCommand(objDb, , True, intReaderCount)
        ' The firmware pass starts only after the clock pass has finished for all readers or
        ' stopped early on shutdown. Its send failures are logged at Error level even at start-up.
        SendGetFirmwareVersionCommand(objDb)

        WriteDebugLine(objDb, Now.ToString & vbTab & "SendSetRealTimeClockOnInit has COMPLETED!", True)

        ' intReaderCount counts the readers a 1058 was attempted for, failures included.
        WriteToEventLog("SendSetRealTimeClockOnInit completed successfully with reader count = " & intReaderCount, EventLogEntryType.Information)

        objDb = Nothing
    End Sub

    ''' <summary>
    ''' Reads the ip and port attributes of a reader or xmlServer element. A missing ip attribute
    ''' and an empty one give the same error text. The port can be any integer GetIntAttribute
    ''' accepts; no range check is made here.
    ''' </summary>
    Private Function LoadIPAndPort(ByVal nd As Xml.XmlNode, ByRef strIP As String, ByRef intPort As Integer, Optional ByRef strError As String = "") As Boolean
        strError = ""

        If Not (GetAttributeValue(nd, "ip", strIP)) Then
            strError = "'ip' not found"
            Return False
        End If

        If (strIP = "") Then
            strError = "'ip' not found"
            Return False
        End If

        ' CType to XmlElement raises InvalidCastException if nd is not an element. Both callers
        ' pass nodes selected by element name.
        If Not (GetIntAttribute(CType(nd, Xml.XmlElement), "port", intPort)) Then
            strError = "'port' not found"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fills the listener globals, the check-API settings, the database settings and
    ''' m_colReaderData from one of two sources. When CDb.GetVelocityDBMode is True, everything
    ''' comes from GetPIVCertCheckSetting and the function returns early; otherwise the merged
    ''' config document is read. It returns False with strError at the first missing or invalid
    ''' setting. Globals set before that point keep their new values.
    ''' </summary>
    Private Function LoadRequiredConfig(ByVal doc As Xml.XmlDocument, ByRef strError As String) As Boolean
        strError = ""

        ' This default-constructed CDb is used only to ask for the database mode and for the
        ' Velocity-mode settings. It is separate from the NORNETRO CDb instances built from
        ' m_strConnString.
        Dim objDb As New CDb

        ' In Velocity database mode every setting comes from GetPIVCertCheckSetting, and the
        ' config document below is not read. In this mode the NORNETRO database is always disabled,
        ' and every reader is created with checkOcsp and send1938 both True.
        ' TurnOnOptionalDataInReader needs checkOcsp False, so it sends 1938 to none of these
        ' readers.
        If (objDb.GetVelocityDBMode()) Then
            'New config load method
            g_strIP = objDb.GetPIVCertCheckSetting("enrollmentListener", "ip")
            ' CInt raises an exception for a blank or non-numeric setting. A bad port in this mode
            ' therefore leaves through that exception instead of through strError.
            g_intPort = CInt(objDb.GetPIVCertCheckSetting("nornetroListener", "port"))
            g_intOcspPort = CInt(objDb.GetPIVCertCheckSetting("nornetroListener", "ocspPort"))

            m_strVelocityDb = ""
            m_strVelocitySqlServer = ""

            g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"
            ' The stored setting is numbered one lower than enCheckCertApi: a stored 0 becomes
            ' enum value 1. certCheckType below uses the same shift against enCheckCertType.
            g_eCheckCertApi = CInt(objDb.GetPIVCertCheckSetting("certCheckApi", "certCheckApi")) + 1

            If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
                g_eCheckCertType = CInt(objDb.GetPIVCertCheckSetting("certCheckApi", "certCheckType")) + 1
                ' Unlike the config-document path, this takes the timeout as given, with no check
                ' that it is positive.
                g_intEvsatorTimeout = CInt(objDb.GetPIVCertCheckSetting("certCheckApi", "certCheckTimeout"))

                g_strEvsatorSystemId = objDb.GetPIVCertCheckSetting("certCheckApi", "EvsaTorSystemID")

                g_strEvsatorScvpUrl = objDb.GetPIVCertCheckSetting("certCheckApi", "evsatorScvpUrl")
                ' Read as an Object. It is compared with an empty string and converted with CStr
                ' through late binding.
                Dim vEvsatorOcspUrls As Object = objDb.GetPIVCertCheckSetting("certCheckApi", "evsatorOcspUrls")
                Select Case g_eCheckCertType
                    Case enCheckCertType.ctScvp
                        If (g_strEvsatorScvpUrl = "") Then
                            strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"
                            Return False
                        End If

                        If Not (IsHttpUrl(g_strEvsatorScvpUrl)) Then
                            strError = strError & "'evsatorScvpUrl' value '" & g_strEvsatorScvpUrl & "' is not in a recognized http/https format)"
                            Return False
                        End If

                    Case enCheckCertType.ctOcsp
                        If (vEvsatorOcspUrls <> "") Then
                            'Fill the array
                            Dim arrUrls() As String = Split(CStr(vEvsatorOcspUrls), "|")

                            'Load url strings array
                            Dim colUrls As New Microsoft.VisualBasic.Collection
                            Dim I As Integer
                            For I = 0 To UBound(arrUrls)
                                If (IsHttpUrl(arrUrls(I))) Then
                                    'Given value is a url, add it
                                    colUrls.Add(arrUrls(I))
                                End If
                            Next

                            If (colUrls.Count() > 0) Then
                                ReDim g_arrEvsatorOcspUrls(colUrls.Count - 1)

                                For I = 1 To colUrls.Count()
                                    'Collection is 1-based, array is 0-based
                                    g_arrEvsatorOcspUrls(I - 1) = colUrls(I)
                                Next
                            End If
                        End If

                        If (g_arrEvsatorOcspUrls Is Nothing) Then
                            strError = "'evsatorOcspUrls' value not loaded for Evsator ocsp mode; | delimited url string expected"
                            Return False
                        End If

                End Select
            End If

            m_fDisableNornetroDb = True

            m_colReaderData = New Collection

            ' Each '|'-separated entry is read as ip,port,timezoneOffset, optionally followed
            ' by xmlIP,xmlPort. The third item goes through CInt before the blank check, so
            ' it has to be numeric. An entry with fewer than three items is skipped, as is the
            ' one empty entry an empty setting yields. For example, "readerIP,3001,-5,xmlIP,8080"
            ' adds a reader on port 3001 with offset -5 that forwards XML to xmlIP on port
            ' 8080.
            Dim arr() As String = Split(objDb.GetPIVCertCheckSetting("nornetroListener", "nornetroReader"), "|")
            For Each strLine As String In arr
                Dim arrItems() As String = Split(strLine, ",")
                If (UBound(arrItems) < 2) Then Continue For
                Dim objXmlServer As CRUUFuncs.CXmlServer = Nothing

                'add ability to forward xml to another server
                '4th and 5th item, if present and they both have values, represent a different xmlServer ip and port to send CHUID data to
                If (UBound(arrItems) > 3) Then
                    ' Both forwarding values must be non-empty. CInt on the fifth item then raises
                    ' an exception if the port text is not numeric.
                    If ((arrItems(3) <> "") And (arrItems(4) <> "")) Then
                        objXmlServer = New CRUUFuncs.CXmlServer(arrItems(3), CInt(arrItems(4)))
                    End If
                End If

                'Third item is the reader's timezone offset
                Dim intTimeZoneOffset As Integer = CInt(arrItems(2))

                ' An entry whose ip or port item is blank is dropped without an error, after its
                ' timezone offset has already been converted.
                If ((arrItems(0) <> "") And (arrItems(1) <> "")) Then

                    If Not (objXmlServer Is Nothing) Then
                        ' IPs are compared as lowercased text only. A forwarding target equal to
                        ' this service's listening IP and to either its main port or its
                        ' cert-check port would send the XML back into this service's own
                        ' listener. The whole load then fails rather than just skipping the entry.
                        If (LCase(objXmlServer.m_strXmlIP) = LCase(g_strIP)) Then
                            'xml server and current service have the same IP values

                            'xml ip == this service's ip
                            If (objXmlServer.m_intXmlPort = g_intPort) Then
                                strError = "xmlServer ip and port values cannot be the same as this service's ip and port values"
                                Return False

                                'xml ip == this service's ip and xmlServer.port == this service's ocsp port
                            ElseIf (objXmlServer.m_intXmlPort = g_intOcspPort) Then
                                strError = "xmlServer ip and port values cannot be the same as this service's ip and ocsp port values"
                                Return False

                            End If
                        End If
                    End If

                    Dim objReader As New CRUUFuncs.CReaderData(arrItems(0), CInt(arrItems(1)), True, True, intTimeZoneOffset, objXmlServer, "")
                    m_colReaderData.Add(objReader)
                End If
            Next

            Return True
        End If

        ' From here on the merged config document is used. Each setting is looked up as a direct
        ' child of its root, and the first match in document order wins.
        Dim root As Xml.XmlNode = GetRootNode(doc)

        ' ip, port, ocspPort, debugFilePath, connString, disableNornetroDb, readerDataFilePath and
        ' xmlDataFilePath are read from a value attribute. certValidatorPath, certCheckApi,
        ' certCheckType, certCheckTimeout, evsatorLicense and the two URL settings are read from
        ' element text instead.
        Dim nd As Xml.XmlNode = root.SelectSingleNode("ip")
        If Not (nd Is Nothing) Then
            GetAttributeValue(nd, "value", g_strIP)
        End If

        If (g_strIP = "") Then
            strError = "'ip' value not loaded from config file"
            Return False
        End If

        ' fGoodData is reset before each numeric setting, so a missing element and a non-integer
        ' value give the same error.
        Dim fGoodData As Boolean = False
        nd = root.SelectSingleNode("port")
        If Not (nd Is Nothing) Then
            If (GetIntAttribute(CType(nd, Xml.XmlElement), "value", g_intPort)) Then
                fGoodData = True
            End If
        End If

        If Not (fGoodData) Then
            strError = "'port' value not loaded from config file"
            Return False
        End If

        fGoodData = False
        nd = root.SelectSingleNode("ocspPort")
        If Not (nd Is Nothing) Then
            If (GetIntAttribute(CType(nd, Xml.XmlElement), "value", g_intOcspPort)) Then
                fGoodData = True
            End If
        End If

        If Not (fGoodData) Then
            strError = "'ocspPort' value not loaded from config file"
            Return False
        End If

        ' Both listeners bind the same IP, so equal ports would make the second bind fail at
        ' start-up. This check rejects such a configuration earlier.
        If (g_intPort = g_intOcspPort) Then
            strError = "'port' value and 'ocspPort' values cannot be the same"
            Return False
        End If

        'Get velocity data
        Dim ndVelocity As Xml.XmlNode = root.SelectSingleNode("velocityConfig")
        ' This is the velocityConfig element DoInit created, which holds copies of the Velocity
        ' config children.
        If (ndVelocity Is Nothing) Then
            strError = "'velocityConfig' data not found in config file"
            Return False
        End If

        'strError is populated by LoadVelocityDbConfig; check it directly here
        AlveZa.CConfig.LoadVelocityDbConfig(ndVelocity, m_strVelocityDb, m_strVelocitySqlServer, m_strVelocityAppRole, m_strVelocityAppRolePassword, strError)
        If (Not (strError = "")) Then
            strError = "LoadVelocityDbConfig failed with error: " & strError
            Return False
        End If

        If (m_strVelocityDb = "") Then m_strVelocityDb = "Velocity"

        If (m_strVelocitySqlServer = "") Then
            strError = "Velocity 'sqlServer' value not found"
            Return False
        End If

        'location of Corestreet SDK dll file
        g_strCertValidatorAssemblyPath = ""
        ' A certValidatorPath with empty text, or one that GetValidPathString turns into an empty
        ' string, falls back to the CertValidator folder under AppPath(). Velocity database mode
        ' always uses that folder.
        nd = root.SelectSingleNode("certValidatorPath")
        If Not (nd Is Nothing) Then
            Dim strPath As String = nd.InnerText
            strPath = GetValidPathString(strPath)
            If (strPath <> "") Then
                g_strCertValidatorAssemblyPath = strPath
            End If
        End If

        If (g_strCertValidatorAssemblyPath = "") Then
            g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"
        End If


        'Get cert check api type
        nd = root.SelectSingleNode("certCheckApi")
        If (nd Is Nothing) Then
            strError = "'certCheckApi' value not found; must be one of either 'corestreet' or 'evsator'"
            Return False
        End If

        ' Compared after LCase, so any letter case is accepted. Any other text, including the
        ' right word with surrounding spaces, fails the load.
        Select Case LCase(nd.InnerText)
            Case "corestreet"
                g_eCheckCertApi = enCheckCertApi.cmCorestreet

            Case "evsator"
                g_eCheckCertApi = enCheckCertApi.cmEvsator

            Case Else
                strError = "Unrecognized value found for 'certCheckApi'; must be one of either 'corestreet' or 'evsator'"
                Return False
        End Select

        ' Everything in this block applies only to the cmEvsator API. With cmCorestreet, no check
        ' type, timeout, license or URL is read here, and g_eCheckCertType keeps its earlier
        ' value.
        If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
            nd = root.SelectSingleNode("certCheckType")
            If (nd Is Nothing) Then
                strError = "'certCheckType' value not found; must be one of either 'ocsp' or 'scvp'"
                Return False
            End If

            Select Case LCase(nd.InnerText)
                Case "ocsp"
                    g_eCheckCertType = enCheckCertType.ctOcsp

                Case "scvp"
                    g_eCheckCertType = enCheckCertType.ctScvp

                Case Else
                    strError = "Unrecognized value found for 'certCheckType'; must be one of either 'ocsp' or 'scvp'"
                    Return False
            End Select

            ' A timeout that is absent, not an integer, or not positive leaves
            ' g_intEvsatorTimeout at its previous value.
            nd = root.SelectSingleNode("certCheckTimeout")
            If (Not (nd Is Nothing)) Then
                Dim intCertCheckTimeout As Integer = 0
                If (GetInt(nd.InnerText, intCertCheckTimeout)) Then
                    If (intCertCheckTimeout > 0) Then
                        g_intEvsatorTimeout = intCertCheckTimeout
                    End If
                End If
            End If

            'If evsator api is used, load the systemid value from the license
            'The systemid value is calculated from values in the license and provided to the app via the API
            If Not (CEvsaTor.GetEvsatorSystemId(GetCertValidatorFile(), g_strEvsatorSystemId, strError)) Then
                ' The system id is obtained before the license is read, so both license errors
                ' below can report it.
                strError = "GetEvsatorSystemId failed: " & strError
                Return False
            End If

            nd = root.SelectSingleNode("evsatorLicense")
            If (nd Is Nothing) Then
                strError = "'evsatorLicense' value not found; current API system id is: " & g_strEvsatorSystemId
                Return False
            End If

            ' The license text is stored as it is, without trimming. It is later passed to each
            ' cmEvsator check thread.
            g_strEvsatorLicense = nd.InnerText

            If (g_strEvsatorLicense = "") Then
                strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                Return False
            End If

            Dim strEvsatorScvpUrl As String = ""
            Dim strEvsatorOcspUrls As String = ""

            nd = root.SelectSingleNode("evsatorScvpUrl")
            If Not (nd Is Nothing) Then
                strEvsatorScvpUrl = nd.InnerText
            End If

            nd = root.SelectSingleNode("evsatorOcspUrls")
            If Not (nd Is Nothing) Then
                strEvsatorOcspUrls = nd.InnerText
            End If


            'add support for evsator OCSP api calls
            If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
                Select Case g_eCheckCertType
                    Case enCheckCertType.ctScvp
                        If (IsHttpUrl(strEvsatorScvpUrl)) Then
                            g_strEvsatorScvpUrl = strEvsatorScvpUrl
                        End If

                        If (g_strEvsatorScvpUrl = "") Then
                            strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"

                            If (strEvsatorScvpUrl <> "") Then
                                strError = strError & "; (value '" & strEvsatorScvpUrl & "' is not in a recognized http/https format)"
                            End If

                            Return False
                        End If

                    Case enCheckCertType.ctOcsp
                        If (strEvsatorOcspUrls <> "") Then
                            Dim arrimU() As String = Split(strEvsatorOcspUrls, "|")
                            Dim i As Integer

                            'Load url strings array
                            Dim colUrls As New Microsoft.VisualBasic.Collection
                            For i = 0 To UBound(arrimU)
                                If (IsHttpUrl(arrimU(i))) Then
                                    'Given value is a url, add it
                                    colUrls.Add(arrimU(i))
                                End If
                            Next

                            If (colUrls.Count() > 0) Then
                                ReDim g_arrEvsatorOcspUrls(colUrls.Count - 1)

                                For i = 1 To colUrls.Count()
                                    'Collection is 1-based, array is 0-based
                                    g_arrEvsatorOcspUrls(i - 1) = colUrls(i)
                                Next
                            End If
                        End If

                        If (g_arrEvsatorOcspUrls Is Nothing) Then
                            strError = "'evsatorOcspUrls' value not loaded for Evsator ocsp mode; | delimited url string expected"
                            Return False
                        End If
                End Select
            End If
        End If

        'Load db settings
        nd = root.SelectSingleNode("disableNornetroDb")
        ' disableNornetroDb is read from its value attribute. A value GetBool cannot parse leaves
        ' m_fDisableNornetroDb as it was, which is False after the reset in RunService.
        If Not (nd Is Nothing) Then
            Dim strDisable As String = ""
            GetAttributeValue(nd, "value", strDisable)
            Dim fDisable As Boolean = False
            If (GetBool(strDisable, fDisable)) Then
                m_fDisableNornetroDb = fDisable
            End If
        End If

        nd = root.SelectSingleNode("connString")
        If Not (nd Is Nothing) Then
            GetAttributeValue(nd, "value", m_strConnString)
        End If

        ' connString is required only when the database is enabled. With the database disabled, an
        ' empty value leaves m_strDbName empty too, and nothing further checks it.
        If ((m_strConnString = "") And Not (m_fDisableNornetroDb)) Then
            strError = "'connString' value not loaded from config file"
            Return False
        End If

        Dim strSqlServer As String = ""
        ' The server part is parsed, but only the database name is kept beyond this call.
        ParseConnString(m_strConnString, strSqlServer, m_strDbName)

        If ((m_strDbName = "") And Not (m_fDisableNornetroDb)) Then
            strError = "Unable to parse NORNETROListener database name from connection string; connection string value must be in a format similar to: 'Server=MyServer;Database=NORNETROListener;Trusted_Connection=yes'"
            Return False
        End If

        'verify that we can connect to the db; ignore any errors, only logging them
        If Not (m_fDisableNornetroDb) Then
            ' A separate CDb is made here only to test the messages table. A failure is logged as
            ' a Warning, and start-up continues with the database still enabled.
            Dim objNewDb As New CDb(m_strDbName, m_strConnString)
            Dim strTableError As String = ""

            If Not (objNewDb.CheckMessagesTable(strTableError)) Then
                'Need to write error to the log
                strTableError = "Unable to connect to NORNETRO_OCSP database: " & strTableError
                WriteToEventLog(strTableError, EventLogEntryType.Warning)
                ' Passing Nothing for the database sends this line only to the debug file, which
                ' DoInit set up before calling this function.
                WriteDebugLine(Nothing, Now.ToString & vbTab & "ERROR!  " & strTableError, True)
            End If
        End If

        ' The reader list is rebuilt from scratch on each load, so readers from a previous load do
        ' not carry over.
        m_colReaderData = New Collection
        ' Each nornetroReader element needs ip and port attributes, and an element without them is
        ' skipped without an error. An xmlServer child that lacks a usable ip or port is
        ' ignored, and the reader then has no XML forwarding.
        Dim ndReaders As Xml.XmlNodeList = root.SelectNodes("nornetroReader")
        For Each nd In ndReaders
            'add xmlServer ip and port properties to nornetroReader xml elements
            Dim objXmlServer As CRUUFuncs.CXmlServer = Nothing
            Dim nodeXml As Xml.XmlNode = nd.SelectSingleNode("xmlServer")
            If (Not (nodeXml Is Nothing)) Then
                Dim strXmlIP As String = ""
                Dim intXmlPort As Integer
                If (LoadIPAndPort(nodeXml, strXmlIP, intXmlPort)) Then
                    objXmlServer = New CRUUFuncs.CXmlServer(strXmlIP, intXmlPort)
                End If
            End If

            Dim strIP As String = ""
            Dim intPort As Integer

            'add 'checkOcsp' flag to NORNETROReader XML file
            'Added flag 'send1938' to enable/disable sending 1938 messages
            Dim fCheckOcsp As Boolean = True
            Dim fSend1938 As Boolean = True
            Dim strAttrName As String = ""
            Dim fAttrValue As Boolean

            ' checkOcsp is located through GetAttributeName before its value is read, while
            ' send1938 is read directly by that exact name.
            If ((GetAttributeName(nd, "checkOcsp", strAttrName)) AndAlso (GetBoolAttribute(nd, strAttrName, fAttrValue))) Then
                'checkOcsp attribute was found and its value is a boolean
                fCheckOcsp = fAttrValue

            End If

            If (GetBoolAttribute(nd, "send1938", fAttrValue)) Then
                'Send1938 attribute was found and a value was obtained
                fSend1938 = fAttrValue
            End If


            'set timezone for reader
            'Xml attribute 'timezoneOffset' represents the number of hours to add to the current time before sending a 'set clock' time reader command
            Dim intTimeZoneOffset As Integer = 0 'Default to 0; UTC or Zulu time or GMT zone
            Dim intTimeZone As Integer = 0

            ' An absent or non-integer timezoneOffset leaves 0. The value is stored on the reader
            ' and passed as it is to Send1058Message, and to the heartbeat and time-sync replies
            ' built in ProcessClient. For example, -5 is handed over as -5 in each case.
            If (GetIntAttribute(CType(nd, Xml.XmlElement), "timezoneOffset", intTimeZone)) Then
                'Reader timezone setting was found; use it
                intTimeZoneOffset = intTimeZone
            End If

            ' A reader element whose ip or port is missing is skipped without an error. However,
            ' an xmlServer that points back at this service still fails the whole load through the
            ' check below.
            If (LoadIPAndPort(nd, strIP, intPort)) Then

                'xml server cannot use this service's IP and ports
                If Not (objXmlServer Is Nothing) Then
                    If (LCase(objXmlServer.m_strXmlIP) = LCase(g_strIP)) Then
                        'xml server and current service have the same IP address values

                        'xml server.port == service port
                        If (objXmlServer.m_intXmlPort = g_intPort) Then
                            strError = "xmlServer ip and port values cannot be the same as this service's ip and port values"
                            Return False

                            'xml server.port == service ocspPort
                        ElseIf (objXmlServer.m_intXmlPort = g_intOcspPort) Then
                            strError = "xmlServer ip and port values cannot be the same as this service's ip and ocsp port values"
                            Return False

                        End If
                    End If
                End If


                Dim objReader As New CRUUFuncs.CReaderData(strIP, intPort, fCheckOcsp, fSend1938, intTimeZoneOffset, objXmlServer, "")
                m_colReaderData.Add(objReader)
            End If
        Next

        nd = Nothing
        ndReaders = Nothing
        root = Nothing

        Return True

    End Function

    ''' <summary>
    ''' The string is split on ';' and then on '='. Only the keys server and database are read,
    ''' compared without case and with spaces trimmed, and a part with more than one '=' is
    ''' skipped. For example, "Server=MyServer;Database=NORNETROListener;Trusted_Connection=yes"
    ''' gives server MyServer and database NORNETROListener.
    ''' </summary>
    Private Sub ParseConnString(ByVal strConnString As String, ByRef strSqlServer As String, ByRef strDb As String)
        strSqlServer = ""
        strDb = ""

        If (strConnString <> "") Then
            Dim arr() As Object = Split(strConnString, ";")
            Dim I As Integer
            For I = 0 To UBound(arr)
                Dim str As String
                str = CStr(arr(I))
                If (str <> "") Then
                    Dim arrKey() As Object = Split(str, "=")
                    If (UBound(arrKey) = 1) Then
                        Dim strKey As String = Trim(LCase(arrKey(0)))
                        Dim strValue As String = Trim(CStr(arrKey(1)))
                        ' Duplicate keys are allowed, and a later Server= or Database= part
                        ' overwrites the earlier value.
                        If (strKey = "server") Then
                            strSqlServer = strValue
                        ElseIf (strKey = "database") Then
                            strDb = strValue
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Private Function IsHttpUrl(ByVal strUrl As String) As Boolean
        If (InStr(strUrl, "http://", CompareMethod.Text) = 1) Then
            'Starts with http://
            Return True

        ElseIf (InStr(strUrl, "https://", CompareMethod.Text) = 1) Then
            'Starts with https://
            Return True

        End If

        Return False
    End Function

    ''' <summary>
    ''' Sends command 1938, with the optional-data feature flags, to each configured reader that has
    ''' checkOcsp False and send1938 True. When strCurrentIP is given, it sends only to the reader
    ''' whose IP matches, ignoring case. The sends run one after another on the calling thread while
    ''' the lock on m_colReaderData is held, so a slow or unreachable reader delays the rest and any
    ''' other code waiting for that lock.
    ''' </summary>
    Private Sub TurnOnOptionalDataInReader(ByVal objDb As CDb, Optional ByVal strCurrentIP As String = "", Optional ByVal fIsServiceInit As Boolean = False, _
                                                        Optional ByRef intSentReaderCount As Integer = 0)
        intSentReaderCount = 0

        Dim fFilterIP As Boolean = False

        If (strCurrentIP <> "") Then
            fFilterIP = True
        End If

        'Configure optional data flags
        'Use to calculate the 'feature set' for the reader
        Dim intFlag As Integer = 0

        'Flags to be set
        intFlag = intFlag Or 4 'Printed information on card 
        intFlag = intFlag Or 16 'Always 1
        intFlag = intFlag Or 128 'Send front and back PIV card images

        intFlag = intFlag Or &H200 'Send decoded CHUID messages
        intFlag = intFlag Or &H400 'Send SDK Extended Fields

        ' At this point intFlag is 4 + 16 + 128 + &H200 (512) + &H400 (1024) = 1684, or &H694.
        ' Every reader sent 1938 below receives this same feature set.
        Dim fSuccess As Boolean
        Dim intReaderMessageNumber As Integer
        Dim strErrorMsg As String
        Dim objReader As CRUUFuncs.CReaderData

        ' The init threads walk the reader list at the same time; one at a time keeps its enumeration whole.
        SyncLock m_colReaderData
        For Each objReader In m_colReaderData
            Dim fSkipReader As Boolean = True
            'add 'checkOcsp' flag to NORNETROReader XML file
            'Added flag 'send1938' to enable/disable sending 1938 messages

            'Only readers with fCheckOcsp = false and fSend1938 = true get the 1938 message
            If ((Not objReader.m_fCheckOcsp) AndAlso objReader.m_fSend1938) Then
                fSkipReader = False
            End If

            If Not (fSkipReader) Then
                If (fFilterIP) Then
                    'Only send to the reader with the given IP
                    If (LCase(objReader.m_strIP) <> LCase(strCurrentIP)) Then
                        fSkipReader = True
                    End If
                End If
            End If

            If Not (fSkipReader) Then

                strErrorMsg = ""
                ' intReaderMessageNumber receives the number of the reader's reply and is only
                ' logged. Unlike the 1058 and 1024 commands, no particular reply number is
                ' checked.
                fSuccess = CMessage.Send1938Message(intFlag, objReader.m_strIP, objReader.m_intPort, intReaderMessageNumber, strErrorMsg)
                If Not (fSuccess) Then
                    'Write to event log and debug log
                    Dim intEventLogLevel As EventLogEntryType
                    If (fIsServiceInit) Then
                        'Service has just been re/started; we cannot control whether or not the reader is up/running
                        intEventLogLevel = EventLogEntryType.Warning
                    Else
                        intEventLogLevel = EventLogEntryType.Error
                    End If

                    WriteToEventLog("Error returned when trying to turn on 'PrintedInformation' and 'FacialImage' data flags for NORNETRO Reader at IP=" & objReader.m_strIP & " and Port=" & CStr(objReader.m_intPort) & "; Returned error is: " & strErrorMsg, intEventLogLevel)
                    WriteDebugLine(objDb, "Error returned when trying to turn on 'PrintedInformation' and 'FacialImage' data flags for NORNETRO Reader at IP=" & objReader.m_strIP & " and Port=" & CStr(objReader.m_intPort) & "; Returned error is: " & strErrorMsg, True)
                Else
                    WriteDebugLine(objDb, "Message '" & CStr(intReaderMessageNumber) & "' was returned from message '1938' that was sent to turn on 'PrintedInformation' and 'FacialImage' data for NORNETRO Reader at IP=" & objReader.m_strIP & " and Port=" & CStr(objReader.m_intPort), True)
                End If

                ' Counts attempts, so a reader whose send failed is still included in the total.
                intSentReaderCount = intSentReaderCount + 1
            End If

            ' Checked after every reader, including skipped ones. A shutdown therefore stops the
            ' walk between readers, but never in the middle of a send.
            If (g_fShutdown) Then
                Exit For
            End If
        Next
        End SyncLock

        objReader = Nothing
    End Sub

    ' Use to send a reader command to SetRealTimeClock  [Reader msg# 1058]
    Private Sub SendSetRealTimeClockCommand(ByVal objDb As CDb, Optional ByVal strCurrentIP As String = "", Optional ByVal fIsServiceInit As Boolean = False, _
        Optional ByRef intSentReaderCount As Integer = 0)

        ' Sends command 1058, with each reader's timezone offset, to every reader, or only to the
        ' one matching strCurrentIP, whatever its checkOcsp and send1938 flags. A reply numbered
        ' 1059 counts as success. Any other number is logged as a Warning, even after start-up.
        Dim strErrorMsg As String = ""

        Dim intResponseMsgNumber As Integer

        intSentReaderCount = 0
        ' The lock is held for the whole walk, including each network send.
        SyncLock m_colReaderData
        For Each objReader As CRUUFuncs.CReaderData In m_colReaderData

            ' only send the command to the reader with the given IP, if one is given
            Dim bSkipReader As Boolean = False

            ' With an empty strCurrentIP every reader is included; otherwise the IP comparison
            ' ignores case.
            If ((strCurrentIP <> "") AndAlso (LCase(strCurrentIP) <> LCase(objReader.m_strIP))) Then
                bSkipReader = True
            End If

            If Not (bSkipReader) Then
                Dim strReaderInfoString As String

                ' add timezone information to log messages only if timezoneOffset is non-zero
                If (objReader.m_intTimeZoneOffset <> 0) Then
                    strReaderInfoString = "(IP=" & objReader.m_strIP & ", Port=" & CStr(objReader.m_intPort) & ",TimezoneOffset=" & CStr(objReader.m_intTimeZoneOffset) & ")"
                Else
                    strReaderInfoString = "(IP=" & objReader.m_strIP & ", Port=" & CStr(objReader.m_intPort) & ")"
                End If

                Dim intEventLogLevel As EventLogEntryType
                ' This level applies only to a failed send. An unexpected reply number is always
                ' logged as a Warning.
                If (fIsServiceInit) Then
                    'Service has just been re/started; we cannot control whether or not the reader is up/running
                    intEventLogLevel = EventLogEntryType.Warning
                Else
                    intEventLogLevel = EventLogEntryType.Error
                End If

                ' send time zone adjusted time commands to identified reader
                If (Not (CMessage.Send1058Message(objReader.m_strIP, objReader.m_intPort, intResponseMsgNumber, strErrorMsg, objReader.m_intTimeZoneOffset))) Then
                    WriteToEventLog("Error returned when trying to send 'set real-time clock' command to NORNETRO Reader " & strReaderInfoString & ".  Returned error is: " & strErrorMsg, intEventLogLevel)
                    WriteDebugLine(objDb, "Error returned when trying to send 'set real-time clock' command to NORNETRO Reader " & strReaderInfoString & ".  Returned error is: " & strErrorMsg, True)

                ElseIf (intResponseMsgNumber <> 1059) Then
                    'Returned message did not indicate that the time was successfully set in the reader
                    WriteToEventLog("Unexpeced message number returned from NORNETRO Reader " & strReaderInfoString & " when sending 'set real-time clock' command; received message number: '" & CStr(intResponseMsgNumber) & "'", EventLogEntryType.Warning)
                    WriteDebugLine(objDb, "Unexpeced message number returned from NORNETRO Reader " & strReaderInfoString & " when sending 'set real-time clock' command; received message number: '" & CStr(intResponseMsgNumber) & "'", True)

                Else
                    'Message 1059 was returned by the reader
                    WriteDebugLine(objDb, "Message '" & CStr(intResponseMsgNumber) & "' was returned from NORNETRO Reader " & strReaderInfoString & " for message '1058' that was sent to set the 'real-time clock'", True)

                End If

                ' Counted whether or not the send succeeded.
                intSentReaderCount = intSentReaderCount + 1
            End If

            ' A Return inside SyncLock still releases the lock, so a shutdown during the walk does
            ' not leave m_colReaderData locked.
            If (g_fShutdown) Then Return
        Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Sends command 1024 to every configured reader in turn and expects reply 1025. The version
    ''' text only reaches the debug log. Send failures are logged at Error level and other reply
    ''' numbers as Warnings. The m_colReaderData lock is held for the whole walk, and the walk stops
    ''' after the current reader on shutdown.
    ''' </summary>
    Private Sub SendGetFirmwareVersionCommand(ByVal objDb As CDb)
        Dim strFirmwareVersion As String = ""
        Dim strErrorMsg As String = ""
        Dim intMsgNumber As Integer
        SyncLock m_colReaderData
        For Each objReader As CRUUFuncs.CReaderData In m_colReaderData
            Dim strReaderInfoString As String = "(IP=" & objReader.m_strIP & ", Port=" & CStr(objReader.m_intPort) & ")"

            strFirmwareVersion = ""
            If Not (CMessage.Send1024GetFirmwareVersion(objReader.m_strIP, objReader.m_intPort, intMsgNumber, strFirmwareVersion, strErrorMsg)) Then
                WriteToEventLog("Error returned when trying to get firmware version for NORNETRO Reader " & strReaderInfoString & ".  Returned error is: " & strErrorMsg, EventLogEntryType.Error)

            ElseIf (intMsgNumber <> 1025) Then
                WriteToEventLog("Unexpected message number returned from NORNETRO reader " & strReaderInfoString & " when sending 'get firmware version' command; received message number: '" & CStr(intMsgNumber) & "'", EventLogEntryType.Warning)

            Else
                WriteDebugLine(objDb, "GetFirmwareVersion '1024' message returned value '" & strFirmwareVersion & "' for NORNETRO Reader " & strReaderInfoString, True)

            End If

            If (g_fShutdown) Then Return
        Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' The four counters below change only under their own mutex. Every counted thread calls the
    ''' matching Increment once at its start and the Decrement once on each exit path. A missing
    ''' Decrement keeps WaitForThreads looping forever, and an extra one lets it return while
    ''' threads are still running.
    ''' </summary>
    Public Sub IncrementThreadCount()
        g_mThreadCount.WaitOne()
        g_lngThreadCount = g_lngThreadCount + 1
        g_mThreadCount.ReleaseMutex()
    End Sub

    Public Sub DecrementThreadCount()
        g_mThreadCount.WaitOne()
        g_lngThreadCount = g_lngThreadCount - 1
        g_mThreadCount.ReleaseMutex()
    End Sub

    Public Sub IncrementOcspThreadCount()
        g_mOcspThreadCount.WaitOne()
        g_lngOcspThreadCount = g_lngOcspThreadCount + 1
        g_mOcspThreadCount.ReleaseMutex()
    End Sub

    Public Sub DecrementOcspThreadCount()
        g_mOcspThreadCount.WaitOne()
        g_lngOcspThreadCount = g_lngOcspThreadCount - 1
        g_mOcspThreadCount.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Ties a cert-check message to a database transaction. A 3014 starts a new transaction and
    ''' saves the message; any other number saves the message under the last transaction id recorded
    ''' for the same reader IP. The database calls run under g_mDbMutex and the dictionary access
    ''' under g_mOcspTransactionId. The two are never held together, so there is no lock order to
    ''' keep.
    ''' </summary>
    Public Function GetOcspTransactionId(ByVal objDb As CDb, ByVal lngMessageNumber As Long, ByVal dtDateTime As DateTime,
                                         ByVal strReaderIP As String, ByVal lngReaderPort As Long, ByVal bReaderMessage() As Byte,
                                         ByRef lngDbTransactionId As Long, ByRef lngDbMessageId As Long,
                                         ByRef fNewTransactionId As Boolean, ByRef strError As String) As Boolean
        strError = ""
        fNewTransactionId = False

        ' Example: reader A sends 3014 and gets transaction 7, stored under A's lowercased IP; a
        ' later 3020 from A is saved under 7. A second 3014 from A replaces 7 with the new id.
        ' Messages are therefore grouped by the most recent 3014 from each IP, not by connection.
        If (lngMessageNumber = 3014) Then
            'Need a new transaction id and then save the message
            g_mDbMutex.WaitOne()

            Dim fSuccess As Boolean = objDb.StartNewMessageTransaction(lngMessageNumber, dtDateTime, strReaderIP, lngReaderPort, bReaderMessage, lngDbMessageId, lngDbTransactionId, strError)

            g_mDbMutex.ReleaseMutex()

            If Not (fSuccess) Then
                strError = "StartNewMessageTransaction failed: " & strError
                Return False
            End If

            fNewTransactionId = True

            ' Keys are lowercased, so IP text that differs only in letter case maps to the same
            ' entry.
            Dim strDictionaryKey As String = LCase(strReaderIP)

            g_mOcspTransactionId.WaitOne()

            ' Remove followed by Add replaces any previous transaction for this reader.
            If (g_htOcspTransactionId.ContainsKey(strDictionaryKey)) Then
                g_htOcspTransactionId.Remove(strDictionaryKey)
            End If
            g_htOcspTransactionId.Add(strDictionaryKey, lngDbTransactionId)

            g_mOcspTransactionId.ReleaseMutex()

            Return True

        Else
            'message is not the first message in the transaction; load transaction id from the dictionary

            Dim strDictionaryKey As String = LCase(strReaderIP)
            Dim fFoundTransactionId As Boolean = False

            g_mOcspTransactionId.WaitOne()

            If (g_htOcspTransactionId.ContainsKey(strDictionaryKey)) Then
                lngDbTransactionId = CLng(g_htOcspTransactionId.Item(strDictionaryKey))
                fFoundTransactionId = True
            End If

            g_mOcspTransactionId.ReleaseMutex()

            'Need to exit and return error if no valid transaction id is found
            If Not (fFoundTransactionId) Then
                strError = "Transaction id has not been created for message with message number '" & CStr(lngMessageNumber) & "'; '3014', and reader ip '" & strReaderIP & "'; message must be the first message for each transaction"
                Return False
            End If

            g_mDbMutex.WaitOne()

            Dim fSuccess As Boolean = objDb.SaveTransactionMessage(lngMessageNumber, dtDateTime, strReaderIP, lngReaderPort, bReaderMessage, lngDbTransactionId, lngDbMessageId, strError)

            g_mDbMutex.ReleaseMutex()

            If Not (fSuccess) Then
                strError = "SaveTransactionMessage failed: " & strError
                Return False
            End If


            Return True
        End If

    End Function

    ''' <summary>
    ''' Counterpart of GetOcspTransactionId used when the NORNETRO database is disabled. Ids come
    ''' from the in-memory counter g_lngNoDbTransactionId, and lngDbMessageId is always -1 because
    ''' nothing is saved. The per-IP dictionary rules are the same as with the database.
    ''' </summary>
    Public Function GetOcspTransactionIdWithIgnoredDb(ByVal objDb As CDb, ByVal lngMessageNumber As Long, ByVal dtDateTime As DateTime,
                                         ByVal strReaderIP As String, ByVal lngReaderPort As Long, ByVal bReaderMessage() As Byte,
                                         ByRef lngDbTransactionId As Long, ByRef lngDbMessageId As Long,
                                         ByRef fNewTransactionId As Boolean, ByRef strError As String) As Boolean

        lngDbMessageId = -1
        strError = ""
        fNewTransactionId = False

        If (lngMessageNumber = 3014) Then
            'Need a new transaction id
            g_mDbMutex.WaitOne()

            ' g_mDbMutex is reused here so that the increment and the read form one step. Example:
            ' with the counter at 4, this 3014 gets 5 and the counter stays at 5.
            g_lngNoDbTransactionId = g_lngNoDbTransactionId + 1
            lngDbTransactionId = g_lngNoDbTransactionId

            g_mDbMutex.ReleaseMutex()

            fNewTransactionId = True

            Dim strDictionaryKey As String = LCase(strReaderIP)

            g_mOcspTransactionId.WaitOne()

            If (g_htOcspTransactionId.ContainsKey(strDictionaryKey)) Then
                g_htOcspTransactionId.Remove(strDictionaryKey)
            End If
            g_htOcspTransactionId.Add(strDictionaryKey, lngDbTransactionId)

            g_mOcspTransactionId.ReleaseMutex()

            Return True

        Else
            'message is not the first message in the transaction; load transaction id from the dictionary

            Dim strDictionaryKey As String = LCase(strReaderIP)
            Dim fFoundTransactionId As Boolean = False

            g_mOcspTransactionId.WaitOne()

            If (g_htOcspTransactionId.ContainsKey(strDictionaryKey)) Then
                lngDbTransactionId = CLng(g_htOcspTransactionId.Item(strDictionaryKey))
                fFoundTransactionId = True
            End If

            g_mOcspTransactionId.ReleaseMutex()

            'Need to exit and return error if no valid transaction id is found
            If Not (fFoundTransactionId) Then
                strError = "Transaction id has not been created for message with message number '" & CStr(lngMessageNumber) & "'; '3014', and reader ip '" & strReaderIP & "'; message must be the first message for each transaction"
                Return False
            End If

            Return True
        End If

    End Function


    ''' <summary>
    ''' With the NORNETRO database disabled this returns True without saving anything, so callers
    ''' treat it as success.
    ''' </summary>
    Public Function SaveOcspTransactionResponse(ByVal fDisableNornetroDb As Boolean, ByVal objDb As CDb, ByVal lngDbMessageId As Long, ByVal lngDbTransactionId As Long, ByVal docParsedData As Xml.XmlDocument,
                                                  ByVal strResponseDescription As String, ByVal bResponse() As Byte,
                                                  ByVal strResponseError As String, ByVal strCertName As String, ByVal strCertMsg As String,
                                                  ByVal strCertMsgType As String, ByRef strSaveError As String) As Boolean
        strSaveError = ""

        If (fDisableNornetroDb) Then Return True

        If (objDb Is Nothing) Then
            strSaveError = "objDb instance is NULL"
            Return False
        End If

        ' The save calls and log writes made through CDb in this class are serialized by
        ' g_mDbMutex, whichever CDb instance they use.
        g_mDbMutex.WaitOne()

        Dim fSuccess As Boolean = False
        If Not (objDb.SaveMessageResponse(lngDbMessageId, lngDbTransactionId, docParsedData, strResponseDescription, bResponse, strResponseError, strCertName, strCertMsg, strCertMsgType, strSaveError)) Then
            strSaveError = "SaveMessageResponse failed: " & strSaveError
        Else
            fSuccess = True
        End If

        g_mDbMutex.ReleaseMutex()

        Return fSuccess

    End Function

    ''' <summary>
    ''' Starts a fresh check record for a reader. Any earlier record for the same lowercased IP is
    ''' dropped and replaced by a new CCheckAuthCert, built from the cert bytes and the current
    ''' global API and check type. A check thread still working on the dropped record later writes
    ''' into an object that is no longer in the table, so that result is never read.
    ''' </summary>
    Public Sub SetCheckCertData(ByVal strClientIP As String, ByVal bCert() As Byte)
        Dim strDictionaryKey As String = LCase(strClientIP)
        g_mCertStatus.WaitOne()

        If (g_htCertStatus.ContainsKey(strDictionaryKey)) Then
            g_htCertStatus.Remove(strDictionaryKey)
        End If

        Dim objStatus As New CCheckAuthCert(bCert, g_eCheckCertApi, g_eCheckCertType)

        g_htCertStatus.Add(strDictionaryKey, objStatus)
        objStatus = Nothing

        g_mCertStatus.ReleaseMutex()
    End Sub

    'Returns authcert instance, if found for client ip
    Public Function GetCheckCertData(ByVal strClientIP As String, ByRef obj As CCheckAuthCert) As Boolean
        ' Hands back the shared object itself. Callers that read or change its fields afterwards
        ' must take g_mCertStatus themselves, as the check threads do.
        obj = Nothing

        Dim strDictionaryKey As String = LCase(strClientIP)

        Dim fFound As Boolean = False

        g_mCertStatus.WaitOne()

        If (g_htCertStatus.ContainsKey(strDictionaryKey)) Then
            obj = CType(g_htCertStatus.Item(strDictionaryKey), CCheckAuthCert)
            fFound = True
        End If

        g_mCertStatus.ReleaseMutex()

        Return fFound

    End Function

    ''' <summary>
    ''' This reports a result only after the check thread has set m_fChecked. It returns False
    ''' while the check is still running and when no record exists. For an API other than
    ''' Corestreet or Evsator it also returns False, although the out fields are then filled
    ''' with an error. The whole read happens under g_mCertStatus, so all fields come from one
    ''' update.
    ''' </summary>
    Public Function GetCheckCertDataStatus(ByVal strClientIP As String, ByRef eStatus As CCertFunctions.enCertMessageType, Optional ByRef strCertName As String = "", _
        Optional ByRef strCertMsg As String = "", Optional ByRef strCertMsgType As String = "", Optional ByRef bAuthCertData() As Byte = Nothing, _
        Optional ByRef eCheckApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED, Optional ByRef eCheckType As enCheckCertType = enCheckCertType.ctUNDEFINED) As Boolean

        ' All outputs are cleared first, so a False return never carries values from a previous
        ' call.
        eStatus = CCertFunctions.enCertMessageType.mtUNDEFINED
        eCheckApi = enCheckCertApi.cmUNDEFINED
        eCheckType = enCheckCertType.ctUNDEFINED
        strCertName = ""
        strCertMsg = ""
        strCertMsgType = ""
        bAuthCertData = Nothing

        Dim strDictionaryKey As String = LCase(strClientIP)

        Dim objCheckAuthCert As CCheckAuthCert = Nothing

        Dim fFound As Boolean = False

        g_mCertStatus.WaitOne()

        If (g_htCertStatus.ContainsKey(strDictionaryKey)) Then
            objCheckAuthCert = CType(g_htCertStatus.Item(strDictionaryKey), CCheckAuthCert)

            ' A record whose check is still running counts as not found. ProcessCertCheckClient
            ' answers a 3020 in that state with the ServerProcessing reply.
            If (objCheckAuthCert.m_fChecked) Then

                eCheckApi = objCheckAuthCert.m_eApi
                eCheckType = objCheckAuthCert.m_eType

                If (objCheckAuthCert.m_eApi = enCheckCertApi.cmCorestreet) Then
                    ' A check error takes priority over any status the record holds. It is
                    ' reported as mtCertError, with the message prefixed by the API name.
                    If (objCheckAuthCert.m_strCheckError <> "") Then
                        eStatus = CCertFunctions.enCertMessageType.mtCertError
                        strCertMsgType = "error"
                        strCertName = objCheckAuthCert.m_strCertName
                        strCertMsg = "CORESTREET CheckCert Error: " & objCheckAuthCert.m_strCheckError
                        bAuthCertData = objCheckAuthCert.m_bCert

                    Else
                        eStatus = objCheckAuthCert.m_eCertStatus
                        strCertName = objCheckAuthCert.m_strCertName
                        strCertMsg = objCheckAuthCert.m_strCertMsg

                        bAuthCertData = objCheckAuthCert.m_bCert

                        Select Case eStatus
                            Case CCertFunctions.enCertMessageType.mtCertError
                                strCertMsgType = "error"

                            Case CCertFunctions.enCertMessageType.mtInvalidCert
                                strCertMsgType = "invalid"

                            Case CCertFunctions.enCertMessageType.mtValidCert
                                strCertMsgType = "valid"

                            Case Else
                                strCertMsgType = "undefined"
                        End Select
                    End If

                    fFound = True

                ElseIf (objCheckAuthCert.m_eApi = enCheckCertApi.cmEvsator) Then
                    ' For Evsator the cert bytes are returned even on error, so the caller
                    ' can still match them against the current card.
                    bAuthCertData = objCheckAuthCert.m_bCert

                    ' The prefix names the check type in the message. For example, an OCSP check
                    ' error reads "EVSATOR ValidateOCSP Error: " followed by the stored text; an
                    ' undefined type keeps "CheckCert".
                    Dim strCheckCertPrefix As String = "CheckCert"
                    If (objCheckAuthCert.m_eType = enCheckCertType.ctOcsp) Then
                        strCheckCertPrefix = "ValidateOCSP"
                    ElseIf (objCheckAuthCert.m_eType = enCheckCertType.ctScvp) Then
                        strCheckCertPrefix = "ValidateSCVP"
                    End If

                    If (objCheckAuthCert.m_strCheckError <> "") Then
                        eStatus = CCertFunctions.enCertMessageType.mtCertError
                        strCertMsgType = "error"
                        strCertName = objCheckAuthCert.m_strCertName
                        strCertMsg = "EVSATOR " & strCheckCertPrefix & " Error: " & objCheckAuthCert.m_strCheckError

                    Else
                        eStatus = objCheckAuthCert.m_eCertStatus
                        strCertName = objCheckAuthCert.m_strCertName
                        strCertMsg = objCheckAuthCert.m_strCertMsg

                        Select Case eStatus
                            Case CCertFunctions.enCertMessageType.mtCertError
                                strCertMsgType = "error"

                            Case CCertFunctions.enCertMessageType.mtInvalidCert
                                strCertMsgType = "invalid"

                            Case CCertFunctions.enCertMessageType.mtValidCert
                                strCertMsgType = "valid"

                            Case Else
                                strCertMsgType = "undefined"
                        End Select
                    End If

                    fFound = True

                Else
                    eStatus = CCertFunctions.enCertMessageType.mtCertError
                    strCertName = objCheckAuthCert.m_strCertName
                    strCertMsgType = "error"
                    strCertMsg = "UNEXPECTED ERROR, unsupported checkcert mode '" & objCheckAuthCert.m_eApi.ToString() & "'"

                End If

            End If
        End If

        g_mCertStatus.ReleaseMutex()

        objCheckAuthCert = Nothing

        Return fFound

    End Function

    ''' <summary>
    ''' Drops the check record for a reader. Nothing happens when the IP has no record.
    ''' </summary>
    Public Sub RemoveOcspCertData(ByVal strClientIP As String)
        Dim strDictionaryKey As String = LCase(strClientIP)
        g_mCertStatus.WaitOne()
        If (g_htCertStatus.ContainsKey(strDictionaryKey)) Then
            g_htCertStatus.Remove(strDictionaryKey)
        End If

        g_mCertStatus.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Starts the cert-check listener on its own thread, then binds the main listener on the same
    ''' IP and runs its accept loop on the calling thread until g_fShutdown is set. A bind failure
    ''' here shuts the whole service down. On shutdown it waits a limited time for the two start-up
    ''' threads before returning to RunService.
    ''' </summary>
    Private Sub StartServer()
        Dim thCertCheck As System.Threading.Thread
        thCertCheck = New System.Threading.Thread(AddressOf StartCertCheckListener)
        thCertCheck.Start()

        Dim ip As System.Net.IPAddress = MySockFunctions.GetIP(g_strIP)
        g_sckServer = New TcpListener(ip, g_intPort)


        Dim strError As String = ""
        'service is done loading, start the listener
        Try
            ' Start binds the port and begins listening. It throws when, for example, the port is
            ' already in use or the address does not belong to this machine.
            g_sckServer.Start()
        Catch ex As Exception
            'Do not throw error if the listener cannot be started
            strError = "Unable to start listening on port: " & CStr(g_intPort) & "; Returned error is: '" & ex.Message & "'"
        End Try

        ' ST_574
        ' Service may have been shutdown before the entire initialization is ready
        ' In that case do a clean exit without starting the listening process
        '
        Dim objDb As CDb = Nothing
        ' Created after the bind attempt, so the failure path can log through it as well.
        If (Not (m_fDisableNornetroDb)) Then
            objDb = New CDb(m_strDbName, m_strConnString)
        End If

        If (strError <> "") Then
            WriteToEventLog("StartServer error: " & strError, EventLogEntryType.Error)
            WriteDebugLine(objDb, Now.ToString & vbTab & "StartServer error: " & strError, True)

            'Dispose database instance
            objDb = Nothing

            ' The init threads check g_fShutdown after each reader. DoServerShutdown sets it
            ' and also stops the cert-check listener, so its blocked accept returns.
            DoServerShutdown()

            ' Any exception from Abort is ignored, and the handle is cleared either way.
            If (m_thTimeClockInit IsNot Nothing) Then
                Try
                    m_thTimeClockInit.Abort()
                Catch exA1 As Exception
                End Try
                m_thTimeClockInit = Nothing
            End If

            If (m_thOptionalDataInit IsNot Nothing) Then
                Try
                    m_thOptionalDataInit.Abort()
                Catch ex As Exception
                End Try
                m_thOptionalDataInit = Nothing
            End If

            Dim objError1 As New CInitInfo(False, "StartServer error: " & strError)
            SetInitInfo(False, objError1)

            Return

        Else
            ' The listener slot is marked successful only after the bind. The cert-check slot is
            ' set separately by StartCertCheckListener on its own thread.
            Dim objError1 As New CInitInfo(True, "")
            SetInitInfo(False, objError1)
        End If

        'determine the listening ip address
        m_strIPAddressString = ip.ToString()

        ' Status text written once at start-up, to both the debug log and the event log.
        Dim strStat As New System.Text.StringBuilder()
        With strStat
            .AppendLine("NORNETROListener component is listening on port: '" & g_intPort & "' at IP: '" & m_strIPAddressString & "'")
            .AppendLine("NORNETROListener database connection string is: '" & m_strConnString & "'")
            If (Not (m_fDisableNornetroDb)) Then
                .AppendLine("NORNETROListener database is NOT disabled")
            Else
                .AppendLine("NORNETROListener database is DISABLED; transaction data will not be saved to this database")
            End If
            .AppendLine("CertCheck port is: '" & CStr(g_intOcspPort) & "'")
            Dim strCheckCertApi As String = ""
            If (g_eCheckCertApi = enCheckCertApi.cmCorestreet) Then
                strCheckCertApi = "CORESTREET"
            ElseIf (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
                strCheckCertApi = "EVSATOR"
            End If
            .AppendLine("CheckCert API is: '" & strCheckCertApi & "'")

            If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
                .AppendLine("Evsator SystemId is: '" & g_strEvsatorSystemId & "'")
                .AppendLine("Evsator CertCheck timeout is: '" & CStr(g_intEvsatorTimeout) & "'")

                If (g_eCheckCertType = enCheckCertType.ctScvp) Then
                    .AppendLine("Evsator CheckCert type is: 'SCVP'")
                    .AppendLine("Evsator SCVP Url is: '" & g_strEvsatorScvpUrl & "'")
                ElseIf (g_eCheckCertType = enCheckCertType.ctOcsp) Then
                    .AppendLine("Evsator CheckCert type is: 'OCSP'")
                    .AppendLine("Evsator OCSP Urls are: " & GetEvsatorOcspUrlString())
                End If

            End If

            .AppendLine("CheckCert assembly file path is: '" & g_strCertValidatorAssemblyPath & "CertValidator.dll'")

            Dim strEvsatorApiVersion As String = ""
            Dim strEvsatorApiVersionError As String = ""
            ' The version lookup runs whatever API is configured. A failure only adds a line to
            ' the status text.
            If (Not (GetEvsatorVersionInfo(strEvsatorApiVersion, strEvsatorApiVersionError))) Then
                ' Not vital to running the service; write the error in the log file
                .AppendLine("GetEvsatorVersionInfo failed with error: " & strEvsatorApiVersionError)
            Else
                .AppendLine("Evsator API version is: " & strEvsatorApiVersion)
            End If

            .AppendLine("Listening for the following configured NORNETRO Readers:")

            If (m_colReaderData.Count > 0) Then
                Dim objReader As CRUUFuncs.CReaderData
                For Each objReader In m_colReaderData
                    .AppendLine(objReader.GetStatString)
                Next
            Else
                .AppendLine("No NORNETRO Readers have been configured for this service!")
            End If
        End With

        WriteDebugLine(objDb, Now.ToString & vbTab & "NORNETROListener Process started successfully.  " & (strStat.ToString), True)
        WriteToEventLog("NORNETROListener Process started successfully.  " & (strStat.ToString), EventLogEntryType.Information)

        ' Each pass blocks in AcceptTcpClient. The Stop in DoServerShutdown makes that call throw,
        ' fError is set, and the g_fShutdown test at the bottom ends the loop.
        Do While (g_fShutdown = False)
            Dim sckClient As System.Net.Sockets.TcpClient = Nothing
            Dim fError As Boolean = False
            Try
                sckClient = g_sckServer.AcceptTcpClient
            Catch exA As Exception
                'no connect, ignore?
                fError = True
            End Try

            ' Accepted clients are handed off at once, so the loop can go back to accepting. The
            ' client thread, not this loop, owns and closes the socket.
            If ((fError = False) And Not (sckClient Is Nothing)) Then
                'talk to client in thread
                Dim thClient As System.Threading.Thread
                thClient = New System.Threading.Thread(AddressOf ProcessClient)

                Dim colVals As Collection
                colVals = New Collection()
                colVals.Add(sckClient)  '<-  socket with client connection {key: "skt"}
                colVals.Add(thClient)  '<-  thread reference {Key: "th"}
                colVals.Add(m_strConnString)     '<-  db connection string  {key: "connstring"}
                colVals.Add(m_fDisableNornetroDb)  '<-  db disabled flag {key: "disableDb"}
                ' Each client gets its own copy of the message template, rebuilt from the
                ' template's XML text.
                Dim docThread As Xml.XmlDocument = New Xml.XmlDocument
                docThread.LoadXml(m_docMessages.OuterXml)
                colVals.Add(docThread)  '<- message doc  {key: "msg"}
                ' Add is called without keys, so ProcessClient reads these items back by position:
                ' socket, thread, connection string, disable flag, message document. This order
                ' must stay in step with ProcessClient.
                thClient.Start(colVals)
                colVals = Nothing
                sckClient = Nothing
                thClient = Nothing
            End If

            If (g_fShutdown) Then Exit Do

        Loop

        ' One counter covers both start-up threads. Each thread is polled once a second while its
        ' ThreadState is exactly Running, and once ten polls have passed, Abort is requested on
        ' every further poll. If the first thread used up all ten polls, the second is neither
        ' waited for nor aborted. Any state other than Running ends a wait at once.
        Dim intExitLoops = 0
        If (m_thOptionalDataInit IsNot Nothing) Then
            'Wait up to 10 seconds for this thread to exit
            Do While (m_thOptionalDataInit.ThreadState = Threading.ThreadState.Running)
                System.Threading.Thread.Sleep(1000)
                intExitLoops = intExitLoops + 1

                If (intExitLoops >= 10) Then
                    Try
                        m_thOptionalDataInit.Abort()
                    Catch ex As Exception

                    End Try
                End If
            Loop

            m_thOptionalDataInit = Nothing
        End If

        If ((m_thTimeClockInit IsNot Nothing) And (intExitLoops < 10)) Then
            'Wait up to 10 seconds for this thread to exit
            Do While (m_thTimeClockInit.ThreadState = Threading.ThreadState.Running)
                System.Threading.Thread.Sleep(1000)
                intExitLoops = intExitLoops + 1

                If (intExitLoops >= 10) Then
                    Try
                        m_thTimeClockInit.Abort()
                    Catch ex As Exception

                    End Try
                End If
            Loop

            m_thTimeClockInit = Nothing
        End If

        WriteDebugLine(objDb, Now.ToString & vbTab & "Service is shutting down...", True)

        objDb = Nothing
    End Sub

    ''' <summary>
    ''' Joins the OCSP URLs for the status text, each in single quotes and separated by "; "; for
    ''' example, two URLs a and b give 'a'; 'b'. Returns an empty string when no array was loaded.
    ''' </summary>
    Private Function GetEvsatorOcspUrlString() As String
        If (g_arrEvsatorOcspUrls IsNot Nothing) Then
            Dim sb As New System.Text.StringBuilder
            Dim indexUrl As Integer
            For indexUrl = 0 To g_arrEvsatorOcspUrls.Length - 1
                If (indexUrl > 0) Then
                    sb.Append("; ")
                End If
                sb.Append("'" & g_arrEvsatorOcspUrls(indexUrl) & "'")
            Next

            Return sb.ToString()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Runs on the thread StartServer starts first. It binds the cert-check port on the same IP as
    ''' the main listener and accepts clients until g_fShutdown is set. A bind failure shuts the
    ''' whole service down, which also ends StartServer's accept loop, and records the error in the
    ''' cert-check init slot.
    ''' </summary>
    Private Sub StartCertCheckListener()

        Dim ip As System.Net.IPAddress = MySockFunctions.GetIP(g_strIP)
        g_sckOcsp = New TcpListener(ip, g_intOcspPort)

        Dim strError As String = ""
        'service is done loading, start the listener
        Try
            g_sckOcsp.Start()
        Catch ex As Exception
            strError = "Unable to start listening on CertCheck port: " & CStr(g_intOcspPort) & "; Return error is '" & ex.Message & "'"
        End Try

        If (strError <> "") Then
            WriteToEventLog("StartCertCheckListener error: " & strError, EventLogEntryType.Error)

            'Get db instance, if needed
            Dim objDb As CDb = Nothing
            If (Not (m_fDisableNornetroDb)) Then
                objDb = New CDb(m_strDbName, m_strConnString)
            End If
            WriteDebugLine(objDb, "StartCertCheckListener error: " & strError, True)
            'Dispose database instance
            objDb = Nothing

            DoServerShutdown()

            If (m_thTimeClockInit IsNot Nothing) Then
                Try
                    m_thTimeClockInit.Abort()
                Catch ex As Exception
                End Try
                m_thTimeClockInit = Nothing
            End If

            If (m_thOptionalDataInit IsNot Nothing) Then
                Try
                    m_thOptionalDataInit.Abort()
                Catch ex As Exception
                End Try
                m_thOptionalDataInit = Nothing
            End If

            Dim objError1 As New CInitInfo(False, "StartCertCheckListener error: " & strError)
            ' True selects the cert-check slot, so this result never overwrites the main-listener
            ' outcome.
            SetInitInfo(True, objError1)

            Return
        Else
            Dim objError1 As New CInitInfo(True, "")
            SetInitInfo(True, objError1)

        End If

        ' Same accept pattern as in StartServer. The Stop in DoServerShutdown makes
        ' AcceptTcpClient throw, and the loop ends on the g_fShutdown test.
        Do While (g_fShutdown = False)
            Dim sckClient As System.Net.Sockets.TcpClient = Nothing
            Dim fError As Boolean = False
            Try
                sckClient = g_sckOcsp.AcceptTcpClient
            Catch exA As Exception
                'no connect, ignore?
                fError = True
            End Try

            If ((fError = False) And Not (sckClient Is Nothing)) Then
                'talk to client in thread
                Dim thClient As System.Threading.Thread
                thClient = New System.Threading.Thread(AddressOf ProcessCertCheckClient)

                Dim colVals As Collection
                colVals = New Collection()
                colVals.Add(sckClient)  '<-  socket with client connection {key: "skt"}
                colVals.Add(thClient)  '<-  thread reference {Key: "th"}
                colVals.Add(m_strConnString)     '<-  db connection string  {key: "connstring"}
                colVals.Add(m_fDisableNornetroDb)  '<-  db disabled flag {key: "disableDb"}
                Dim docThread As Xml.XmlDocument = New Xml.XmlDocument
                docThread.LoadXml(m_docOcspMessages.OuterXml)
                colVals.Add(docThread)  '<- message doc  {key: "msg"}
                ' A new CVelocityDb is added for each connection as a sixth item.
                ' ProcessCertCheckClient reads the items back by position, so this order must
                ' match it.
                Dim objVelDb As New CVelocityDb(m_strVelocityAppRole, m_strVelocityAppRolePassword, m_strVelocityDb, m_strVelocitySqlServer)
                colVals.Add(objVelDb)
                thClient.Start(colVals)
                colVals = Nothing
                sckClient = Nothing
                thClient = Nothing
                objVelDb = Nothing
            End If

            If (g_fShutdown) Then Exit Do

        Loop

    End Sub

    'Listen for client data
    Private Sub ProcessClient(ByVal objCollection As Object)
        ' Counted first, so WaitForThreads waits for this thread. Each Return below is preceded by
        ' exactly one DecrementThreadCount.
        IncrementThreadCount()

        ' Items are taken by position, in the order StartServer added them. The message document
        ' arrives as an XmlDocument and is used as an XmlNode, which XmlDocument derives from.
        Dim colMe As Collection = CType(objCollection, Collection)
        Dim sckClient As System.Net.Sockets.TcpClient = CType(colMe.Item(1), System.Net.Sockets.TcpClient)
        Dim thMe As System.Threading.Thread = CType(colMe.Item(2), System.Threading.Thread)
        Dim strConnString As String = CStr(colMe.Item(3))
        Dim fDisableNornetroDb As Boolean = CBool(colMe.Item(4))
        Dim ndMessages As Xml.XmlNode = CType(colMe.Item(5), Xml.XmlNode)

        colMe = Nothing
        objCollection = Nothing

        ' This thread's own CDb. With the database disabled it stays Nothing, and every log call
        ' below writes to the debug file only.
        Dim objDb As CDb = Nothing
        If Not (fDisableNornetroDb) Then
            'Create new db instance, if needed
            objDb = New CDb(m_strDbName, strConnString)
        End If

        ' Connection lines are buffered instead of written at once, because they are dropped for
        ' heartbeat (3008) and time-sync (3022) messages. Each read-stage error path writes them
        ' out before its own error line.
        Dim colDebug As New Collection

        colDebug.Add(vbCrLf & "Accepted connection from new client at: " & Now.ToString)

        Dim strClientIP As String = ""
        Dim intClientPort As Integer = 0
        ' If no remote endpoint is available, the IP stays empty, and the cert lookup and
        ' reader-list matches below then find nothing for this client.
        Dim ip As System.Net.IPEndPoint = CType(sckClient.Client.RemoteEndPoint, Net.IPEndPoint)
        Dim strClientString As String = ""
        If (ip IsNot Nothing) Then
            strClientIP = ip.Address.ToString
            intClientPort = ip.Port
            strClientString = "(client IP=" & strClientIP & ", port=" & CStr(intClientPort) & ")"
        End If
        colDebug.Add("Client connection info is: " & strClientString)

        Dim strError As String = "" 'Return value from subs
        'if can, read data
        Dim networkStream As NetworkStream = sckClient.GetStream
        If (networkStream.CanRead = False) Then
            WriteToEventLog("Unable to read client socket " & strClientString, EventLogEntryType.Error)

            WriteDebugLines(objDb, colDebug)
            WriteDebugLine(objDb, "Unable to read client socket " & strClientString, True)

            'Close stream
            networkStream.Close()
            sckClient.Close()
            DecrementThreadCount()
            Return
        End If

        ' Declared with upper bound 2048, so the buffer holds 2049 bytes. bRead.Length is also the
        ' cap on the first allocation of bMessageData.
        Dim bRead(2048) As Byte
        ' Sentinels: lngMessageSize stays -1 until a full 12-byte header has been decoded.
        ' lngTotalHeaderBytesSet is the index of the last header byte stored, -1 for none.
        ' lngTotalMessageBytesSet stays -1 until the header has been copied into bMessageData, and
        ' then counts the bytes stored.
        Dim lngMessageSize As Long = -1
        Dim lngDataLength As Long = -1
        Dim bMessageData() As Byte = Nothing
        Dim bMessageHeader(11) As Byte
        Dim lngTotalHeaderBytesSet As Long = -1
        Dim lngTotalMessageBytesSet As Long = -1
        Dim intMessageNumber As Integer
        Dim fReceivedAllMessageData As Boolean = False
        Dim dtLastRead As Date = Now
        ' Inactivity limit: the connection is dropped when more than 30 seconds pass without any
        ' bytes read.
        Dim lngWaitSeconds As Long = 30

        ' Reads until exactly one whole frame, a 12-byte header plus data plus a 4-byte trailer,
        ' is in bMessageData. Bytes that arrive after the end of the frame are ignored, so one
        ' connection carries one message.
        Do
            Dim fDataAvailable As Boolean

            ' DataAvailable is polled instead of blocking in Read, so the inactivity limit can be
            ' enforced. An error here, such as a socket closed underneath, ends the connection.
            On Error Resume Next
            fDataAvailable = networkStream.DataAvailable
            If (Err.Number <> 0) Then
                Dim strMsg As String = "ERROR for client " & strClientString & "; NetworkStream.DataAvailable call failed: #" & Err.Number & ", " & Err.Description
                WriteToEventLog(strMsg, EventLogEntryType.Error)
                WriteDebugLines(objDb, colDebug)
                WriteDebugLine(objDb, strMsg, True)

                'Close stream
                networkStream.Close()
                sckClient.Close()
                DecrementThreadCount()

                Return
            End If
            On Error GoTo 0

            If (fDataAvailable) Then
                'Read data from stream
                Dim intBytesIn As Long

                On Error Resume Next
                ' Read may return any count from 1 up to the buffer size, and the code below
                ' handles a header or a body split across reads. A zero-byte read is ignored and
                ' does not reset the inactivity timer.
                intBytesIn = networkStream.Read(bRead, 0, bRead.Length)

                If (Err.Number <> 0) Then
                    strError = "Error reading from stream: #" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0

                If (strError <> "") Then
                    WriteToEventLog("ERROR for client " & strClientString & "; " & strError, EventLogEntryType.Error)
                    WriteDebugLines(objDb, colDebug)
                    WriteDebugLine(objDb, "ERROR for client " & strClientString & "; " & strError, True)

                    'Close stream
                    networkStream.Close()
                    sckClient.Close()
                    DecrementThreadCount()

                    Return
                End If

                'Evaluate bytes read ...
                If (intBytesIn > 0) Then
                    'Gather header bytes, if needed
                    Dim I As Long = 0

                    'Get the total message length, message number, and data length values for the message
                    If (lngMessageSize < 0) Then
                        Dim fLoopHeader As Boolean = True
                        Do While (fLoopHeader)
                            'Get next byte from read data and write into header
                            I = I + 1
                            lngTotalHeaderBytesSet = lngTotalHeaderBytesSet + 1
                            bMessageHeader(lngTotalHeaderBytesSet) = bRead((I - 1))

                            'Check if we have all 12 bytes
                            If (lngTotalHeaderBytesSet >= CLng(11)) Then
                                'Have a full header
                                If Not (GetMessageLength(bMessageHeader, lngDataLength, lngMessageSize, intMessageNumber, strError)) Then
                                    WriteToEventLog("ERROR for client " & strClientString & "; GetMessageLength failed: " & strError, EventLogEntryType.Error)
                                    WriteDebugLines(objDb, colDebug)
                                    WriteDebugLine(objDb, "ERROR for client " & strClientString & "; GetMessageLength failed: " & strError, True)

                                    'Close stream
                                    networkStream.Close()
                                    sckClient.Close()
                                    DecrementThreadCount()

                                    Return
                                End If

                                On Error Resume Next
                                ' The first allocation is capped at 2049 bytes however large the
                                ' header says the frame is, and it grows below only as bytes
                                ' actually arrive. Example: a header with data length 100 gives a
                                ' 116-byte frame and a 116-byte array at once.
                                ReDim bMessageData((Math.Min(lngMessageSize, CLng(bRead.Length)) - 1))
                                If (Err.Number <> 0) Then
                                    strError = "ERROR creating data array for incoming reader message with length: " & CStr(lngMessageSize - 1) & "; #" & Err.Number & ", " & Err.Description
                                    WriteToEventLog(strError, EventLogEntryType.Error)
                                    WriteDebugLines(objDb, colDebug)
                                    WriteDebugLine(objDb, strError, True)

                                    'Close stream
                                    networkStream.Close()
                                    sckClient.Close()
                                    DecrementThreadCount()

                                    Return
                                End If
                                On Error GoTo 0

                                'We now have a variable to hold the data; go ahead and put the header in there
                                Dim lngI As Long = 0
                                ' The header is copied to the front, so bMessageData holds the
                                ' complete frame. That whole frame is what is written to
                                ' reader.data and sliced for the payload.
                                Do
                                    bMessageData(lngI) = bMessageHeader(lngI)
                                    lngI += 1
                                Loop Until (lngI > CLng(11))

                                lngTotalMessageBytesSet = 12

                                fLoopHeader = False

                                Exit Do
                            ElseIf (I >= intBytesIn) Then
                                'Do not have a full header yet
                                fLoopHeader = False
                                Exit Do

                            End If
                        Loop
                    End If

                    'Gather remainder of message, if need be
                    If ((lngTotalMessageBytesSet > 0) And Not (bMessageData Is Nothing)) Then
                        For lngI As Long = (I + 1) To intBytesIn
                            If (lngTotalMessageBytesSet < lngMessageSize) Then
                                ' Doubling growth, capped at the frame size. Example: a 5000-byte
                                ' frame starts at 2049 bytes, grows to 4098, then to 5000.
                                If (lngTotalMessageBytesSet >= bMessageData.Length) Then
                                    'Grow the target array as data arrives, up to the full message size
                                    ReDim Preserve bMessageData((Math.Min(lngMessageSize, CLng(bMessageData.Length) * 2) - 1))
                                End If
                                'Still room in the target message array for more data, set the data into the array
                                bMessageData(lngTotalMessageBytesSet) = bRead(lngI - 1)
                                lngTotalMessageBytesSet = lngTotalMessageBytesSet + 1
                            Else
                                ' The frame is complete, and the rest of this read is discarded.
                                Exit For
                            End If
                        Next

                        ' Completion is judged against the size from the header. A 16-byte frame
                        ' with no data completes as soon as its 4-byte trailer arrives.
                        If (lngTotalMessageBytesSet >= lngMessageSize) Then
                            'Have all data
                            fReceivedAllMessageData = True
                        End If
                    End If

                    ' Only a read that returned bytes refreshes the timer. DateDiff below counts
                    ' whole-second boundaries from this time, so the connection is dropped once
                    ' more than 30 boundaries have passed. The check runs every 100 ms.
                    dtLastRead = Now
                End If
            Else
                'No data; pause
                System.Threading.Thread.Sleep(100)

                'Check if exit loop
                If (DateDiff(DateInterval.Second, dtLastRead, Now()) > lngWaitSeconds) Then
                    'Timed out waiting for data; exit loop
                    Dim strMsg As String = "ERROR for client " & strClientString & "; Message timeout.  More than " & CStr(lngWaitSeconds) & " seconds have elapsed since data was received"
                    WriteToEventLog(strMsg, EventLogEntryType.Error)
                    WriteDebugLines(objDb, colDebug)
                    WriteDebugLine(objDb, strMsg, True)

                    'Close stream
                    networkStream.Close()
                    sckClient.Close()
                    DecrementThreadCount()

                    Return
                End If
            End If

            'If we have all data, exit loop
            If (fReceivedAllMessageData) Then
                Exit Do
            End If
        Loop

        If Not (fReceivedAllMessageData) Then
            'Should never happen
            strError = "Unexpected error: unable to receive all data"
            WriteToEventLog("ERROR for client " & strClientString & "; " & strError, EventLogEntryType.Error)
            WriteDebugLines(objDb, colDebug)
            WriteDebugLine(objDb, "ERROR for client " & strClientString & "; " & strError, True)
            DecrementThreadCount()

            'Close stream
            On Error Resume Next
            networkStream.Close()
            sckClient.Close()
            On Error GoTo 0

            Return
        End If

        'Save binary data to file for debugging, if filename is in config
        Dim ndRoot As Xml.XmlNode = GetRootNode(m_docConfig)
        ' readerDataFilePath names a folder. When it is set, each complete frame overwrites
        ' reader.data there (FileMode.Create), so the file holds only the last frame from any
        ' reader. g_mFile serializes this write with the debug-file writes.
        Dim ndVals As Xml.XmlNode = ndRoot.SelectSingleNode("readerDataFilePath")
        If Not (ndVals Is Nothing) Then
            Dim strFilePath As String = ""
            GetAttributeValue(ndVals, "value", strFilePath)

            strFilePath = GetValidPathString(strFilePath)
            If (strFilePath <> "") Then
                strFilePath = strFilePath & "reader.data"

                g_mFile.WaitOne()
                On Error Resume Next
                ' Errors are swallowed by Resume Next, and execution still reaches ReleaseMutex.
                Dim fs As IO.FileStream = New IO.FileStream(strFilePath, IO.FileMode.Create)
                fs.Write(bMessageData, 0, bMessageData.Length)
                fs.Close()
                On Error GoTo 0
                g_mFile.ReleaseMutex()
            End If
        End If

        'Parse data for data after message header
        Dim bIncomingMessageData() As Byte = Nothing
        ' Example: a 116-byte frame gives a 100-byte payload copied from indices 12 through 111,
        ' and the last four bytes, 112 to 115, are left out. A 16-byte frame leaves
        ' bIncomingMessageData as Nothing.
        If (bMessageData.Length > 16) Then
            'Length of data is greater than 16 bytes ( header(12) + checksum(4) )
            'Therefore has enough data to contain an appropriate data block
            'Start reading the actual message at byte 12; this will always leave 4 bytes for the reader checksum value
            ReDim bIncomingMessageData((bMessageData.Length - 16) - 1) 'Size of array is data size - 12 byte header - 4 byte checksum
            Dim lngI2 As Long = bMessageData.Length - 1
            lngI2 = lngI2 - 4

            For lngI As Long = 12 To (lngI2)
                bIncomingMessageData((lngI - 12)) = bMessageData(lngI)
            Next
        End If

        Dim lngDataSize As Long = 0
        If Not (bIncomingMessageData Is Nothing) Then
            lngDataSize = bIncomingMessageData.Length
        End If

        ' From here on objDb is Nothing for heartbeat and time-sync messages. Nothing about them
        ' reaches the database, the buffered connection lines are dropped, and later lines go only
        ' to the debug file.
        If ((intMessageNumber = 3008) Or (intMessageNumber = 3022)) Then
            'heartbeat and time sync messages are not logged
            objDb = Nothing
        Else
            WriteDebugLines(objDb, colDebug)
        End If

        colDebug = Nothing

        'Write event received line item
        WriteDebugLine(objDb, "Message received at: " & CStr(Now) & vbCrLf & "Message #: " & CStr(intMessageNumber) & vbCrLf & "Data Length: " & CStr(lngDataSize), True)

        'Parse the message
        Dim colParsedData As Collection = Nothing
        Dim sbData As New System.Text.StringBuilder()
        Dim bPivCert() As Byte = Nothing
        Dim bCardCert() As Byte = Nothing
        Dim strMessageDescription As String = ""
        ' With no payload, ParseMessageData is skipped. colParsedData and both cert arrays stay
        ' Nothing, so the XML gets only the header fields and the "AuthCert data not found" error.
        If (bIncomingMessageData Is Nothing) Then
        Else
            Dim objChuid As CChuidFuncs.CChuid = Nothing

            ' Parsing uses this thread's own copy of the message template. It fills the
            ' description, the parsed XML nodes, debug text in sbData, and the PIV and card auth
            ' cert bytes when present. A parse failure closes the connection without sending the
            ' reader any reply.
            If Not (CMessage.ParseMessageData(bIncomingMessageData, ndMessages, intMessageNumber, strMessageDescription, colParsedData, strError, sbData, bPivCert, bCardCert, objChuid)) Then
                strError = "ERROR for client " & strClientString & "; Unable to parse message data: " & strError
                WriteDebugLine(objDb, strError, True)

                WriteToEventLog(strError, EventLogEntryType.Error)
                networkStream.Close()
                sckClient.Close()
                DecrementThreadCount()
                Return
            End If
        End If

        If (strMessageDescription <> "") Then
            WriteDebugLine(objDb, "Message #: " & CStr(intMessageNumber) & " with description: '" & strMessageDescription & "' was successfully parsed", True)
        End If

        ' Written without a trailing newline (fWriteLine False), exactly as ParseMessageData
        ' produced it.
        If (sbData.ToString <> "") Then            'there is debug or output data to write
            WriteDebugLine(objDb, sbData.ToString, False)
        End If

        sbData = Nothing

        'Build xml data for the server
        Dim docXmlData As New Xml.XmlDocument
        ' The document has this shape: a nornetro root holding nornetroListenerDateTime, messageNumber,
        ' messageDescription, readerIP, readerPort and checkCertResult in that order, followed
        ' by the parsed message nodes.
        docXmlData.AppendChild(docXmlData.CreateElement("nornetro"))
        'Add reader and transaction data as the first child nodes
        Dim nd As Xml.XmlNode
        Dim lngField As Long
        ' The time is read again here, so nornetroListenerDateTime is the moment the XML was
        ' built, slightly after the receive time logged above.
        For lngField = 1 To 5              'Added nornetroListenerDateTime, messageNumber, messageDescription, readerIP, readerPort
            Dim strVariable As String = ""
            Dim strValue As String = ""

            Select Case lngField
                Case 1
                    strVariable = "nornetroListenerDateTime"
                    strValue = Now.ToString

                Case 2
                    strVariable = "messageNumber"
                    strValue = CStr(intMessageNumber)

                Case 3
                    strVariable = "messageDescription"
                    strValue = strMessageDescription

                Case 4
                    strVariable = "readerIP"
                    strValue = strClientIP

                Case 5
                    strVariable = "readerPort"
                    strValue = CStr(intClientPort)

            End Select

            nd = docXmlData.CreateElement(strVariable)
            nd.InnerText = strValue
            docXmlData.FirstChild.AppendChild(nd)
        Next

        'Add the checkCertResult data node
        nd = docXmlData.CreateElement("checkCertResult")
        docXmlData.FirstChild.AppendChild(nd)

        ' checkCertResult gets either exactly one error child or six result children. Results need
        ' three things: at least one auth cert in this message, a finished check record for this
        ' client IP, and checked cert bytes equal to this message's PIV or card cert.
        If ((bPivCert Is Nothing) And (bCardCert Is Nothing)) Then
            Dim ndError1 As Xml.XmlNode = docXmlData.CreateElement("error")
            ndError1.InnerText = "AuthCert data not found for current transaction"
            nd.AppendChild(ndError1)
        Else
            'verify that we have the checkcert data
            Dim strName As String = ""
            Dim strMessage As String = ""
            Dim strMsgType As String = ""
            Dim bAuthCertData() As Byte = Nothing
            Dim eCheckApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
            Dim eCheckType As enCheckCertType = enCheckCertType.ctUNDEFINED
            Dim eStatus As CCertFunctions.enCertMessageType
            ' The check record is looked up by client IP only. It counts as found only after
            ' the check thread has set m_fChecked and only for the Corestreet or Evsator
            ' API, so a check that is still running gives the "not found" error.
            Dim fCheckCertFound As Boolean = GetCheckCertDataStatus(strClientIP, eStatus, strName, strMessage, strMsgType, bAuthCertData, eCheckApi, eCheckType)

            If Not (fCheckCertFound) Then
                Dim ndError1 As Xml.XmlNode = docXmlData.CreateElement("error")
                ndError1.InnerText = "CheckCert cert data not found for current reader"
                nd.AppendChild(ndError1)
            Else
                Dim fIsPivcert As Boolean = False
                ' Example of a full result: the PIV cert matched, the API is cmEvsator with
                ' ctOcsp, and the status is mtValidCert. That gives certType PIV, checkCertMode
                ' "Evsator OCSP" and certStatus ValidCert, followed by the stored name, message
                ' and message type.
                If Not (MatchingOcspCertFound(bPivCert, bCardCert, bAuthCertData, fIsPivcert)) Then

                    Dim ndError1 As Xml.XmlNode = docXmlData.CreateElement("error")
                    ndError1.InnerText = "CheckCert auth cert data is not the same as the current transaction's PIV or Card auth cert data"
                    nd.AppendChild(ndError1)

                Else
                    Dim strCheckMode As String = ""
                    Select Case eCheckApi
                        Case MyGlobals.enCheckCertApi.cmCorestreet
                            strCheckMode = "CORESTREET"

                        Case MyGlobals.enCheckCertApi.cmEvsator
                            strCheckMode = "Evsator"
                            If (eCheckType = MyGlobals.enCheckCertType.ctOcsp) Then
                                strCheckMode = strCheckMode & " OCSP"
                            ElseIf (eCheckType = MyGlobals.enCheckCertType.ctScvp) Then
                                strCheckMode = strCheckMode & " SCVP"
                            End If

                        Case Else
                            strCheckMode = eCheckApi.ToString()
                    End Select

                    Dim strStatus As String = ""
                    Select Case eStatus
                        Case CCertFunctions.enCertMessageType.mtCertError
                            strStatus = "CertError"

                        Case CCertFunctions.enCertMessageType.mtInvalidCert
                            strStatus = "InvalidCert"

                        Case CCertFunctions.enCertMessageType.mtValidCert
                            strStatus = "ValidCert"

                        Case Else
                            strStatus = "[UNKNOWN]"
                    End Select

                    For lngField = 1 To 6
                        Dim strVariable As String = ""
                        Dim strValue As String = ""

                        Select Case lngField
                            Case 1
                                strVariable = "certType"
                                If (fIsPivcert) Then
                                    strValue = "PIV"
                                Else
                                    strValue = "Card"

                                End If

                            Case 2
                                strVariable = "checkCertMode"
                                strValue = strCheckMode

                            Case 3
                                strVariable = "certStatus"
                                strValue = strStatus

                            Case 4
                                strVariable = "certName"
                                strValue = strName

                            Case 5
                                strVariable = "certMessage"
                                strValue = strMessage

                            Case 6
                                strVariable = "certMessageType"
                                strValue = strMsgType

                        End Select

                        Dim ndNode As Xml.XmlNode = docXmlData.CreateElement(strVariable)
                        ndNode.InnerText = strValue
                        nd.AppendChild(ndNode)
                    Next
                End If

            End If
        End If

        ' Parsed message nodes follow checkCertResult. ImportNode copies them from this thread's
        ' template document into docXmlData.
        If Not (colParsedData Is Nothing) Then
            Dim ndChildNode As Xml.XmlNode
            For Each ndChildNode In colParsedData
                docXmlData.FirstChild.AppendChild(docXmlData.ImportNode(ndChildNode, True))
            Next
        End If

        'Save xml data for debugging; xml file path comes from config file
        ndVals = ndRoot.SelectSingleNode("xmlDataFilePath")
        ' When xmlDataFilePath is set, each message's XML overwrites xmlData.xml in that folder,
        ' and a failed save is ignored.
        If (Not (ndVals Is Nothing)) Then
            Dim strFilePath As String = ""
            GetAttributeValue(ndVals, "value", strFilePath)

            strFilePath = GetValidPathString(strFilePath)
            If (strFilePath <> "") Then
                strFilePath = strFilePath & "xmlData.xml"

                On Error Resume Next
                docXmlData.Save(strFilePath)
                On Error GoTo 0
            End If
        End If

        ' Every message that reaches this point gets one reply. Only the heartbeat and time-sync
        ' replies carry the time, adjusted by the offset of the first reader entry with this
        ' client's IP, or by 0 for an IP that is not in the list.
        Dim bReaderReply() As Byte = Nothing

        Dim fSkipDefaultReply As Boolean = False
        Dim fClockSync As Boolean = False

        Select Case intMessageNumber
            Case 3008
                'Heartbeat message
                'Send heartbeat message back to reader
                Dim intAppliedTimeZoneOffset As Integer = 0 'initialized to UTC; nothing will get added to current time
                ' The first entry whose IP matches, ignoring case, supplies the offset. Later
                ' entries with the same IP are not consulted.
                For Each objReader As CRUUFuncs.CReaderData In m_colReaderData
                    If (LCase(strClientIP) = LCase(objReader.m_strIP)) Then
                        intAppliedTimeZoneOffset = objReader.m_intTimeZoneOffset
                        Exit For
                    End If
                Next

                ' attach time info to response message so Reader knows the server time
                bReaderReply = CMessage.Get3009TimeSyncReply(intAppliedTimeZoneOffset)
                fSkipDefaultReply = True

            Case 3022 'Reader request for time sync
                Dim intAppliedTimeZoneOffset As Integer = 0 'initialized to UTC; nothing will get added to current time
                For Each objReader As CRUUFuncs.CReaderData In m_colReaderData
                    If (LCase(strClientIP) = LCase(objReader.m_strIP)) Then
                        intAppliedTimeZoneOffset = objReader.m_intTimeZoneOffset
                        Exit For
                    End If
                Next

                bReaderReply = CMessage.Get3023ServerTimeRequestReply(intAppliedTimeZoneOffset)
                fSkipDefaultReply = True

            Case Else
                ' Every other message number, including 2004, gets the 2001 reply.
                bReaderReply = CMessage.Get2001ReplyMessage()

                If (intMessageNumber = 2004) Then
                    '2004: card auth client app has disconnected
                    fClockSync = True
                End If

        End Select

        'reply back to the client
        On Error Resume Next
        ' A failed write is only logged. The event and the XML forwarding, or the reader commands,
        ' still happen afterwards.
        sckClient.GetStream.Write(bReaderReply, 0, bReaderReply.Length)

        If (Err.Number <> 0) Then
            strError = "Error returned by GetStream().Write when sending response to reader; #" & Err.Number & ", " & Err.Description
            WriteToEventLog(strError, EventLogEntryType.Warning)
            WriteDebugLine(objDb, strError, True)
        End If
        On Error GoTo 0

        'close the stream & socket
        On Error Resume Next
        ' The reader connection is closed before the event and the forwarding, so the reader does
        ' not wait on them.
        networkStream.Close()
        sckClient.Close()
        On Error GoTo 0

        ' Only ordinary messages raise NORNETROTransactionMessage and are forwarded as XML. 3008,
        ' 3022 and 2004 take the Else branch instead, which re-sends the 1938 optional-data
        ' command to this one reader. The clock is set again only for 2004.
        If (Not (fSkipDefaultReply) And Not (fClockSync)) Then

            'forward xml data to server
            RaiseEvent NORNETROTransactionMessage(strClientIP, intClientPort, docXmlData.OuterXml)

            'Get list of web servers to send xml data to
            Dim strWebServerIP As String = "" 'Resort to default
            ' NORNETROTransactionMessage has already been raised at this point, even when no
            ' xmlServer is configured, and its handlers ran on this client thread. A reader IP
            ' may appear in several nornetroReader entries; the XML is sent to the xmlServer of
            ' every matching entry that has one, one server after another on this thread.
            Dim colMatchingReaderData As New Collection
            For Each objReaderData As CRUUFuncs.CReaderData In m_colReaderData
                If (LCase(strClientIP) = LCase(objReaderData.m_strIP)) Then
                    'Current reader object matches the client
                    If (objReaderData.m_objXmlServer IsNot Nothing) Then
                        'Xml server values found in config; add matching reader data object to collection
                        colMatchingReaderData.Add(objReaderData)
                    End If
                End If
            Next

            If (colMatchingReaderData.Count = 0) Then
                'No xml server is configured for the reader sending info
                Dim strMsg As String = "XML data will not be forwarded!  Unable to find XML Server connection info for the current NORNETRO Client transaction " & strClientString
                WriteDebugLine(objDb, strMsg, True)
            Else
                'send xml data to server(s)
                For Each objReaderData As CRUUFuncs.CReaderData In colMatchingReaderData
                    ' Each send finishes, fails or times out before the next one starts. A failure
                    ' with one server does not stop the sends to the others.
                    strWebServerIP = objReaderData.m_objXmlServer.m_strXmlIP
                    Dim intWebServerPort As Integer = objReaderData.m_objXmlServer.m_intXmlPort

                    Dim strWebServerIPString As String = "(xml IP=" & strWebServerIP & ", port=" & CStr(intWebServerPort) & ")"
                    Dim strResponse As String = ""
                    Dim strSendXml As String = docXmlData.OuterXml
                    Dim fTimedOut As Boolean

                    If Not (MySockFunctions.SendXmlMsg(strWebServerIP, intWebServerPort, strSendXml, strResponse, fTimedOut, strError, False, False)) Then
                        If (Not (fTimedOut)) Then
                            'Do not repeat a message about timing out here; it was or will be written out by the called function 
                            WriteToEventLog("Error sending xml for client " & strClientString & " and xml server " & strWebServerIPString & ": " & strError, EventLogEntryType.Error)
                            WriteDebugLine(objDb, "Error sending xml for client " & strClientString & " and xml server " & strWebServerIPString & ": " & strError, True)
                        End If
                    End If
                Next
            End If

            colMatchingReaderData = Nothing

        Else
            ' The filtered 1938 resend reaches this reader only if its entry has checkOcsp False
            ' and send1938 True. fIsServiceInit is left False, so a failed send is logged as an
            ' Error. For 3008 and 3022 objDb is Nothing here, so these lines go only to the debug
            ' file.
            Dim intReaderCount As Integer

            TurnOnOptionalDataInReader(objDb, strClientIP, , intReaderCount)

            ' The clock is set with this reader's own timezone offset. intReaderCount is simply
            ' overwritten.
            If (fClockSync) Then SendSetRealTimeClockCommand(objDb, strClientIP, , intReaderCount)
        End If

        DecrementThreadCount()

    End Sub

    ': Checks whether the auth cert data from the checkCert response matches the PIV cert or the card auth cert data
    ': if a match is found, fIsPivCert tells whether the PIV cert matched
    Private Function MatchingOcspCertFound(ByVal bPivCert() As Byte, ByVal bCardCert() As Byte, ByVal bOcspCert() As Byte, ByRef fIsPivCert As Boolean) As Boolean
        ' Returns False when there are no checked cert bytes. The PIV cert is compared first, so
        ' if both certs equal the checked bytes, the match is reported as PIV. fIsPivCert is left
        ' untouched when nothing matches.
        If (bOcspCert Is Nothing) Then
            Return False
        End If

        If ((bPivCert IsNot Nothing) AndAlso (BinaryDataIsSame(bPivCert, bOcspCert))) Then
            fIsPivCert = True
            Return True

        ElseIf ((bCardCert IsNot Nothing) AndAlso (BinaryDataIsSame(bCardCert, bOcspCert))) Then
            'The PIV cert data was not matched; match is for the Card auth cert
            fIsPivCert = False
            Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Handles one message on the cert-check port. Framing, the 30-second inactivity limit and
    ''' payload slicing work the same as in ProcessClient. After parsing, it ties the message to a
    ''' transaction, starts a background check of the auth cert for a 3014, answers the reader, and
    ''' saves the reply as the message's response record.
    ''' </summary>
    Private Sub ProcessCertCheckClient(ByVal objCollection As Object)
        ' Taken before anything else and later passed to GetOcspTransactionId as the message time.
        Dim dtStart As Date = Now()

        IncrementOcspThreadCount()

        Dim colMe As Collection = CType(objCollection, Collection)
        Dim sckClient As System.Net.Sockets.TcpClient = CType(colMe.Item(1), System.Net.Sockets.TcpClient)
        Dim thMe As System.Threading.Thread = CType(colMe.Item(2), System.Threading.Thread)
        Dim strConnString As String = CStr(colMe.Item(3))
        Dim fDisableNornetroDb As Boolean = CBool(colMe.Item(4))
        Dim ndMessages As Xml.XmlNode = CType(colMe.Item(5), Xml.XmlNode)
        ' The sixth item is the CVelocityDb built by StartCertCheckListener. It is handed on to
        ' the check thread for event logging.
        Dim objVelDb As CVelocityDb = CType(colMe.Item(6), CVelocityDb)

        colMe = Nothing
        objCollection = Nothing

        Dim objDb As CDb = Nothing

        If Not (fDisableNornetroDb) Then
            'Create new db instance, if needed
            objDb = New CDb(m_strDbName, strConnString)
        End If

        WriteOcspDebugLine(objDb, vbCrLf & "Accepted CertCheck connection from new client at: " & dtStart.ToString, True)

        'Get remote host ip and port
        Dim strClientIP As String = ""
        Dim intClientPort As Integer = 0
        Dim ip As System.Net.IPEndPoint = CType(sckClient.Client.RemoteEndPoint, Net.IPEndPoint)
        Dim strClientString As String = ""
        If (ip IsNot Nothing) Then
            strClientIP = ip.Address.ToString
            intClientPort = ip.Port
            strClientString = "(client IP=" & strClientIP & ", port=" & CStr(intClientPort) & ")"
        End If

        'Write debug line to file with client information
        WriteOcspDebugLine(objDb, "CertCheck Client connection info is: " & strClientString, True)

        Dim strError As String = "" 'Return value from subs

        'if can, read data
        Dim networkStream As NetworkStream = sckClient.GetStream
        If (networkStream.CanRead = False) Then
            WriteToEventLog("Unable to read client CertCheck socket " & strClientString, EventLogEntryType.Error)
            WriteOcspDebugLine(objDb, "Unable to read client CertCheck socket " & strClientString, True)

            'Close stream
            networkStream.Close()
            sckClient.Close()
            DecrementOcspThreadCount()
            Return
        End If

        Dim bRead(2048) As Byte
        Dim lngMessageSize As Long = -1
        Dim lngDataLength As Long = -1
        Dim bMessageData() As Byte = Nothing
        Dim bMessageHeader(11) As Byte
        Dim lngTotalHeaderBytesSet As Long = -1
        Dim lngTotalMessageBytesSet As Long = -1
        Dim intMessageNumber As Integer
        Dim fReceivedAllMessageData As Boolean = False
        Dim dtLastRead As Date = Now
        Dim lngWaitSeconds As Long = 30

        Do
            Dim fDataAvailable As Boolean

            On Error Resume Next
            fDataAvailable = networkStream.DataAvailable
            If (Err.Number <> 0) Then
                Dim strMsg As String = "ERROR for CertCheck client " & strClientString & "; NetworkStream.DataAvailable call failed: #" & Err.Number & ", " & Err.Description
                WriteToEventLog(strMsg, EventLogEntryType.Error)
                WriteOcspDebugLine(objDb, strMsg, True)

                'Close stream
                networkStream.Close()
                sckClient.Close()
                DecrementOcspThreadCount()

                Return
            End If
            On Error GoTo 0

            If (fDataAvailable) Then
                'Read data from stream
                Dim intBytesIn As Long

                On Error Resume Next
                intBytesIn = networkStream.Read(bRead, 0, bRead.Length)

                If (Err.Number <> 0) Then
                    strError = "Error reading from stream: #" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0

                If (strError <> "") Then
                    WriteToEventLog("ERROR for CertCheck client " & strClientString & "; " & strError, EventLogEntryType.Error)
                    WriteOcspDebugLine(objDb, "ERROR for CertCheck client " & strClientString & "; " & strError, True)

                    'Close stream
                    networkStream.Close()
                    sckClient.Close()
                    DecrementOcspThreadCount()

                    Return
                End If

                'Evaluate bytes read ...
                If (intBytesIn > 0) Then
                    'Gather header bytes, if needed
                    Dim I As Long = 0

                    'Get the total message length, message number, and data length values for the message
                    If (lngMessageSize < 0) Then
                        Dim fLoopHeader As Boolean = True
                        Do While (fLoopHeader)
                            'Get next byte from read data and write into header
                            I = I + 1
                            lngTotalHeaderBytesSet = lngTotalHeaderBytesSet + 1
                            bMessageHeader(lngTotalHeaderBytesSet) = bRead((I - 1))

                            'Check if we have all 12 bytes
                            If (lngTotalHeaderBytesSet >= CLng(11)) Then
                                'Have a full header
                                If Not (GetMessageLength(bMessageHeader, lngDataLength, lngMessageSize, intMessageNumber, strError)) Then
                                    WriteToEventLog("ERROR for CertCheck client " & strClientString & "; GetMessageLength failed: " & strError, EventLogEntryType.Error)
                                    WriteOcspDebugLine(objDb, "ERROR for CertCheck client " & strClientString & "; GetMessageLength failed: " & strError, True)

                                    'Close stream
                                    networkStream.Close()
                                    sckClient.Close()
                                    DecrementOcspThreadCount()

                                    Return
                                End If

                                On Error Resume Next
                                ReDim bMessageData((Math.Min(lngMessageSize, CLng(bRead.Length)) - 1))
                                If (Err.Number <> 0) Then
                                    strError = "ERROR creating data array for incoming CertCheck message with length: " & CStr(lngMessageSize - 1) & "; #" & Err.Number & ", " & Err.Description
                                    WriteToEventLog(strError, EventLogEntryType.Error)
                                    WriteOcspDebugLine(objDb, strError, True)

                                    'Close stream
                                    networkStream.Close()
                                    sckClient.Close()
                                    DecrementOcspThreadCount()

                                    Return
                                End If
                                On Error GoTo 0

                                'We now have a variable to hold the data; go ahead and put the header in there
                                Dim lngI As Long = 0
                                Do
                                    bMessageData(lngI) = bMessageHeader(lngI)
                                    lngI += 1
                                Loop Until (lngI > CLng(11))

                                lngTotalMessageBytesSet = 12

                                fLoopHeader = False

                                Exit Do
                            ElseIf (I >= intBytesIn) Then
                                'Do not have a full header yet
                                fLoopHeader = False
                                Exit Do

                            End If
                        Loop
                    End If

                    'Gather remainder of message, if need be
                    If ((lngTotalMessageBytesSet > 0) And Not (bMessageData Is Nothing)) Then
                        For lngI As Long = (I + 1) To intBytesIn
                            If (lngTotalMessageBytesSet < lngMessageSize) Then
                                If (lngTotalMessageBytesSet >= bMessageData.Length) Then
                                    'Grow the target array as data arrives, up to the full message size
                                    ReDim Preserve bMessageData((Math.Min(lngMessageSize, CLng(bMessageData.Length) * 2) - 1))
                                End If
                                'Still room in the target message array for more data, set the data into the array
                                bMessageData(lngTotalMessageBytesSet) = bRead(lngI - 1)
                                lngTotalMessageBytesSet = lngTotalMessageBytesSet + 1
                            Else
                                Exit For
                            End If
                        Next

                        If (lngTotalMessageBytesSet >= lngMessageSize) Then
                            'Have all data
                            fReceivedAllMessageData = True
                        End If
                    End If

                    dtLastRead = Now
                End If
            Else
                'No data; pause
                System.Threading.Thread.Sleep(100)

                'Check if exit loop
                If (DateDiff(DateInterval.Second, dtLastRead, Now()) > lngWaitSeconds) Then
                    'Timed out waiting for data; exit loop
                    Dim strMsg As String = "ERROR for CertCheck client " & strClientString & "; Message timeout.  More than " & CStr(lngWaitSeconds) & " seconds have elapsed since data was received"
                    WriteToEventLog(strMsg, EventLogEntryType.Error)
                    WriteOcspDebugLine(objDb, strMsg, True)

                    'Close stream
                    networkStream.Close()
                    sckClient.Close()
                    DecrementOcspThreadCount()

                    Return
                End If
            End If

            'If we have all data, exit loop
            If (fReceivedAllMessageData) Then
                Exit Do
            End If
        Loop

        If Not (fReceivedAllMessageData) Then
            'Should never happen
            strError = "Unexpected error: unable to receive all data"
            WriteToEventLog("ERROR for CertCheck client " & strClientString & "; " & strError, EventLogEntryType.Error)
            WriteOcspDebugLine(objDb, "ERROR for CertCheck client " & strClientString & "; " & strError, True)
            DecrementOcspThreadCount()

            'Close stream
            On Error Resume Next
            networkStream.Close()
            sckClient.Close()
            On Error GoTo 0

            Return
        End If

        'Save binary data to file for debugging, if filename is in config
        Dim ndRoot As Xml.XmlNode = GetRootNode(m_docConfig)
        Dim ndVals As Xml.XmlNode = ndRoot.SelectSingleNode("readerDataFilePath")
        If Not (ndVals Is Nothing) Then
            Dim strFilePath As String = ""
            GetAttributeValue(ndVals, "value", strFilePath)

            strFilePath = GetValidPathString(strFilePath)
            If (strFilePath <> "") Then
                strFilePath = strFilePath & "CertCheck.data"

                ' Uses g_mOcspFile, so writes to CertCheck.data are serialized among cert-check
                ' threads. As with reader.data, only the last frame is kept.
                g_mOcspFile.WaitOne()

                On Error Resume Next
                Dim fs As IO.FileStream = New IO.FileStream(strFilePath, IO.FileMode.Create)
                fs.Write(bMessageData, 0, bMessageData.Length)
                fs.Close()
                On Error GoTo 0

                g_mOcspFile.ReleaseMutex()
            End If
        End If

        'Parse data for data after message header
        Dim bIncomingMessageData() As Byte = Nothing
        If (bMessageData.Length > 16) Then
            'Length of data is greater than 16 bytes ( header(12) + checksum(4) )
            'Therefore has enough data to contain an appropriate data block
            'Start reading the actual message at byte 12; this will always leave 4 bytes for the reader checksum value
            ReDim bIncomingMessageData((bMessageData.Length - 16) - 1) 'Size of array is data size - 12 byte header - 4 byte checksum
            Dim lngI2 As Long = bMessageData.Length - 1
            lngI2 = lngI2 - 4

            For lngI As Long = 12 To (lngI2)
                bIncomingMessageData((lngI - 12)) = bMessageData(lngI)
            Next
        End If

        Dim lngDataSize As Long = 0
        If Not (bIncomingMessageData Is Nothing) Then
            lngDataSize = bIncomingMessageData.Length
        End If

        'Write debug line about message received
        WriteOcspDebugLine(objDb, "CertCheck Message received at: " & CStr(Now) & vbCrLf & "Message #: " & CStr(intMessageNumber) & vbCrLf & "Data Length: " & CStr(lngDataSize), True)

        'Parse the message
        Dim colParsedData As Collection = Nothing
        Dim sbData As New System.Text.StringBuilder()
        Dim strMessageDescription As String = ""
        ' With no payload, colParsedData stays Nothing. A 3014 without a payload then fails the
        ' authCert check below, and other messages are answered without parsed data.
        If (bIncomingMessageData Is Nothing) Then
        Else
            Dim bPivCert() As Byte = Nothing
            Dim bCardCert() As Byte = Nothing

            ': Added readers card auth cert data to be sent to the server if available
            Dim objChuid1 As CChuidFuncs.CChuid = Nothing

            ' A parse failure closes the connection with no reply. Unlike the failures further
            ' down, it saves no response record, because no transaction id has been assigned yet.
            If Not (CMessage.ParseMessageData(bIncomingMessageData, ndMessages, intMessageNumber, strMessageDescription, colParsedData, strError, sbData, bPivCert, bCardCert, objChuid1)) Then
                strError = "ERROR for CertCheck client " & strClientString & "; Unable to parse message data: " & strError
                WriteOcspDebugLine(objDb, strError, True)
                WriteToEventLog(strError, EventLogEntryType.Error)
                networkStream.Close()
                sckClient.Close()
                DecrementOcspThreadCount()
                Return
            End If
        End If

        'Get the transaction id to be used for this transaction
        Dim lngDbTransactionId As Long = -1
        Dim lngDbMessageId As Long = -1
        Dim fNewTransactionId As Boolean = False

        ' This runs after parsing, so a message that fails to parse is never saved. A non-3014
        ' message from a reader IP with no recorded transaction fails here, and the connection
        ' closes without a reply.
        If Not (fDisableNornetroDb) Then
            If Not (GetOcspTransactionId(objDb, intMessageNumber, dtStart, strClientIP, intClientPort, bMessageData, lngDbTransactionId, lngDbMessageId, fNewTransactionId, strError)) Then
                strError = "ERROR for CertCheck client " & strClientString & "; GetOcspTransactionId failed: " & strError

                WriteOcspDebugLine(objDb, strError, True)
                WriteToEventLog(strError, EventLogEntryType.Error)
                networkStream.Close()
                sckClient.Close()
                DecrementOcspThreadCount()
                Return
            End If
        Else
            If Not (GetOcspTransactionIdWithIgnoredDb(objDb, intMessageNumber, dtStart, strClientIP, intClientPort, bMessageData, lngDbTransactionId, lngDbMessageId, fNewTransactionId, strError)) Then
                strError = "ERROR for CertCheck client " & strClientString & "; GetOcspTransactionIdWithIgnoredDb failed: " & strError

                WriteOcspDebugLine(objDb, strError, True)
                WriteToEventLog(strError, EventLogEntryType.Error)
                networkStream.Close()
                sckClient.Close()
                DecrementOcspThreadCount()
                Return
            End If
        End If

        If (sbData.ToString <> "") Then            'there is debug or output data to write
            WriteOcspDebugLine(objDb, sbData.ToString, False)
        End If

        sbData = Nothing

        If (fNewTransactionId) Then
            WriteOcspDebugLine(objDb, vbCrLf & "**********************************************************************************************" & vbCrLf, True)
            WriteOcspDebugLine(objDb, "This message begins a new CertCheck Transaction ID!  The new Transaction ID is '" & CStr(lngDbTransactionId) & "'", True)
        Else
            WriteOcspDebugLine(objDb, "The CertCheck Transaction ID for this message is '" & CStr(lngDbTransactionId) & "'", True)
        End If

        'Find the auth cert data in the 3014 message and start the cert check
        If (intMessageNumber = 3014) Then
            ' The cert is taken from the first parsed node named authCert. If that node's text is
            ' empty, the search stops anyway and the missing-cert error follows.
            Dim bNornetro3014Cert() As Byte = Nothing

            If Not (colParsedData Is Nothing) Then
                Dim ndResponseNode As Xml.XmlNode
                For Each ndResponseNode In colParsedData
                    If (ndResponseNode.Name = "authCert") Then
                        If (ndResponseNode.InnerText <> "") Then
                            On Error Resume Next
                            ' Invalid Base64 raises an error that Resume Next turns into the
                            ' branch below. That branch saves an error response and closes without
                            ' replying.
                            bNornetro3014Cert = Convert.FromBase64String(ndResponseNode.InnerText)

                            If (Err.Number <> 0) Then
                                strError = "Error converting Base64 encoded AuthCert to binary data; Error #" & Err.Number & ", " & Err.Description
                                WriteOcspDebugLine(objDb, strError, True)
                                WriteToEventLog(strError, EventLogEntryType.Error)

                                Dim strSaveErrorB As String = ""
                                If Not (SaveOcspTransactionResponse(fDisableNornetroDb, objDb, lngDbMessageId, lngDbTransactionId, Nothing, "Error loading AuthCert data", Nothing, strError, "", "", "", strSaveErrorB)) Then
                                    strSaveErrorB = "SaveOcspTransactionResponse failed: " & strSaveErrorB
                                    WriteOcspDebugLine(objDb, strSaveErrorB, True)
                                    WriteToEventLog(strSaveErrorB, EventLogEntryType.Error)
                                End If

                                networkStream.Close()
                                sckClient.Close()
                                DecrementOcspThreadCount()
                                Return
                            End If
                            On Error GoTo 0
                        End If

                        Exit For
                    End If
                Next
            End If

            If (bNornetro3014Cert Is Nothing) Then
                strError = "ERROR, authCert data not received for 3014 message"
                WriteOcspDebugLine(objDb, strError, True)
                WriteToEventLog(strError, EventLogEntryType.Error)

                Dim strSaveError2 As String = ""
                If Not (SaveOcspTransactionResponse(fDisableNornetroDb, objDb, lngDbMessageId, lngDbTransactionId, Nothing, "Error, missing AuthCert data", Nothing, strError, "", "", "", strSaveError2)) Then
                    strSaveError2 = "SaveOcspTransactionResponse failed: " & strSaveError2
                    WriteOcspDebugLine(objDb, strSaveError2, True)
                    WriteToEventLog(strSaveError2, EventLogEntryType.Error)
                End If

                networkStream.Close()
                sckClient.Close()
                DecrementOcspThreadCount()

                Return
            End If

            'add support for evsator OCSP api calls
            If (g_eCheckCertApi = enCheckCertApi.cmCorestreet) Then
                'Start CheckCert session/thread
                SetCheckCertData(strClientIP, bNornetro3014Cert)

                ' SetCheckCertData runs before the thread starts, so the thread's GetCheckCertData
                ' finds the record. The 3015 reply goes out without waiting for the check, and a
                ' later 3020 reads its result. Add is called without keys, so the thread reads the
                ' items by position.
                Dim colVals As Collection
                colVals = New Collection()
                colVals.Add(strClientIP)  '<-  client ip {key 1}
                colVals.Add(objDb)     '<-  db instance  {key 2}
                colVals.Add(objVelDb)     '<-  velocity db object instance  {key 3}
                ' cmCorestreet is chosen whatever g_eCheckCertType holds. This connection's CDb is
                ' shared with the check thread, whose log writes go through g_mDbMutex.
                Dim th As System.Threading.Thread = New System.Threading.Thread(AddressOf CheckAuthCertForReaderWithCorestreet)
                th.Start(colVals)
                th = Nothing
                colVals = Nothing

            ElseIf ((g_eCheckCertApi = enCheckCertApi.cmEvsator) And (g_eCheckCertType = enCheckCertType.ctScvp)) Then
                'Start CheckCert session/thread
                SetCheckCertData(strClientIP, bNornetro3014Cert)

                Dim colVals As Collection
                colVals = New Collection()
                colVals.Add(strClientIP)  '<-  client ip {key 1}
                colVals.Add(objDb)     '<-  db instance  {key 2}
                colVals.Add(g_strEvsatorLicense) '<- evsator licence  {key 3}
                colVals.Add(g_strEvsatorScvpUrl) '<- evsator scvp url  {key 4}
                colVals.Add(g_intEvsatorTimeout) '<- cert check timeout  {key 5}
                colVals.Add(objVelDb)     '<-  velocity db object instance  {key 6}
                Dim th As System.Threading.Thread = New System.Threading.Thread(AddressOf CheckAuthCertForReaderWithEvsatorScvp)
                th.Start(colVals)
                th = Nothing
                colVals = Nothing

            ElseIf ((g_eCheckCertApi = enCheckCertApi.cmEvsator) And (g_eCheckCertType = enCheckCertType.ctOcsp)) Then
                'Start CheckCert session/thread
                SetCheckCertData(strClientIP, bNornetro3014Cert)

                Dim colVals As Collection
                colVals = New Collection()
                colVals.Add(strClientIP)  '<-  client ip {key 1}
                colVals.Add(objDb)     '<-  db instance  {key 2}
                colVals.Add(g_strEvsatorLicense) '<- evsator licence  {key 3}
                ' Where the SCVP branch passes the single URL, this branch passes the URL array.
                ' Both check methods read the license, the URL item and the timeout at positions
                ' 3, 4 and 5.
                colVals.Add(g_arrEvsatorOcspUrls)  '<- evsator url list  {key 4}
                colVals.Add(g_intEvsatorTimeout) '<- cert check timeout  {key 5}
                colVals.Add(objVelDb)     '<-  velocity db object instance  {key 6}
                Dim th As System.Threading.Thread = New System.Threading.Thread(AddressOf CheckAuthCertForReaderWithEvsatorOcsp)
                th.Start(colVals)
                th = Nothing
                colVals = Nothing

            Else
                'UNSUPPORTED checkcert option, write to db and log file and error log
                strError = "UNEXPECTED ERROR, current CheckAuthCertMode value is not valid"
                WriteOcspDebugLine(objDb, strError, True)
                WriteToEventLog(strError, EventLogEntryType.Error)

                Dim strSaveError3 As String = ""
                If Not (SaveOcspTransactionResponse(fDisableNornetroDb, objDb, lngDbMessageId, lngDbTransactionId, Nothing, "Error, missing CheckAuthCertMode value", Nothing, strError, "", "", "", strSaveError3)) Then
                    strSaveError3 = "SaveOcspTransactionResponse failed: " & strSaveError3
                    WriteOcspDebugLine(objDb, strSaveError3, True)
                    WriteToEventLog(strSaveError3, EventLogEntryType.Error)
                End If

                networkStream.Close()
                sckClient.Close()
                DecrementOcspThreadCount()
                Return
            End If

        End If

        'transform data into xml
        'store xml data in db
        Dim docChkCertData As Xml.XmlDocument
        ' Parsed nodes are copied under a checkCertData root and logged. When there are none, the
        ' document is dropped and the response is saved without parsed data.
        docChkCertData = New Xml.XmlDocument
        docChkCertData.AppendChild(docChkCertData.CreateElement("checkCertData"))
        Dim fReaderDataIncluded As Boolean = False

        If Not (colParsedData Is Nothing) Then
            Dim ndChildNode As Xml.XmlNode
            For Each ndChildNode In colParsedData
                fReaderDataIncluded = True
                docChkCertData.FirstChild.AppendChild(docChkCertData.ImportNode(ndChildNode, True))
            Next
        End If

        If (fReaderDataIncluded) Then
            WriteOcspDebugLine(objDb, "The following data was parsed:", True)
            WriteOcspDebugLine(objDb, MyXmlFunctions.FormatXml(docChkCertData.OuterXml) & vbCrLf, True)
        Else
            docChkCertData = Nothing
        End If

        Dim bResponse() As Byte = Nothing
        Dim strEventDescription As String = ""
        Dim strCertName As String = ""
        Dim strCertMsg As String = ""
        Dim strCertMsgType As String = ""
        ' Reply choice: 3014 gets 3015 at once while the check runs; 3020 gets a 3021 whose status
        ' depends on the check record; any other number gets 2001. Example sequence: 3014 gets
        ' 3015; a 3020 before the check finishes gets ServerProcessing; a 3020 after a valid
        ' result gets CertValid.
        Select Case intMessageNumber
            Case 3014
                'Send 3015, success reply message
                bResponse = CMessage.Get3015ReplyMessage()
                strEventDescription = "Sending 3015 reply message"

            Case 3020
                'Get latest ocsp status for client's cert and send back a 3021 message
                Dim strIP As String = strClientIP
                Dim eOcspCertStatus As CCertFunctions.enCertMessageType
                Dim bAuthCertData() As Byte = Nothing

                'add support for evsator OCSP api calls
                Dim eCheckApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
                Dim eCheckType As enCheckCertType = enCheckCertType.ctUNDEFINED

                ' Any finished status other than mtValidCert, including an error or an undefined
                ' status, gets the CertInvalid reply. A missing record, a check still running, or
                ' an unsupported API all give ServerProcessing. The name and message strings
                ' filled here are saved with the response.
                If (GetCheckCertDataStatus(strIP, eOcspCertStatus, strCertName, strCertMsg, strCertMsgType, bAuthCertData, eCheckApi, eCheckType)) Then
                    'Cert status was found for the client ip
                    If (eOcspCertStatus = CCertFunctions.enCertMessageType.mtValidCert) Then
                        Dim strLogString As String
                        bResponse = CMessage.Get3021ReplyMessage(CMessage.enOcspCertStatus.sCertValid)
                        strLogString = "Sending CertValid 3021 message to reader with IP '" & strClientIP & "'"
                        WriteOcspDebugLine(objDb, strLogString, True)
                        strEventDescription = "Sending Cert Valid 3021 message"

                    Else
                        Dim strLogString As String
                        bResponse = CMessage.Get3021ReplyMessage(CMessage.enOcspCertStatus.sCertInvalid)
                        strLogString = "Sending CertInvalid 3021 message to reader with IP '" & strClientIP & "'"
                        WriteOcspDebugLine(objDb, strLogString, True)
                        strEventDescription = "Sending Cert INVALID 3021 message"

                    End If

                Else
                    bResponse = CMessage.Get3021ReplyMessage(CMessage.enOcspCertStatus.sServerProcessing)
                    Dim strLogString As String = "Sending ServerProcessing 3021 message to reader with IP '" & strClientIP & "'"
                    WriteOcspDebugLine(objDb, strLogString, True)
                    strEventDescription = "Sending Server Processing 3021 message"

                End If

            Case Else
                bResponse = CMessage.Get2001ReplyMessage()
                strEventDescription = "Sending 2001 reply message"

        End Select

        'reply back to the client
        Dim fResponseSent As Boolean = False
        ' A failed write saves the response together with the write error. A successful write is
        ' saved after the socket is closed, so each message gets one response save either way.
        On Error Resume Next
        sckClient.GetStream.Write(bResponse, 0, bResponse.Length)
        If (Err.Number <> 0) Then
            strError = "Error returned by GetStream().Write when sending CertCheck response to reader; #" & Err.Number & ", " & Err.Description
            WriteToEventLog(strError, EventLogEntryType.Warning)

            WriteOcspDebugLine(objDb, strError, True)

            'Save transaction
            Dim strSaveError4 As String = ""
            If Not (SaveOcspTransactionResponse(fDisableNornetroDb, objDb, lngDbMessageId, lngDbTransactionId, docChkCertData, "Error sending response", bResponse, strError, strCertName, strCertMsg, strCertMsgType, strSaveError4)) Then
                strSaveError4 = "SaveOcspTransactionResponse failed: " & strSaveError4
                WriteOcspDebugLine(objDb, strSaveError4, True)
                WriteToEventLog(strSaveError4, EventLogEntryType.Error)
            End If

        Else
            fResponseSent = True
        End If
        On Error GoTo 0

        'close the stream & socket
        On Error Resume Next
        networkStream.Close()
        sckClient.Close()
        On Error GoTo 0

        'Save db data for response
        If (fResponseSent) Then
            Dim strSaveError5 As String = ""
            If Not (SaveOcspTransactionResponse(fDisableNornetroDb, objDb, lngDbMessageId, lngDbTransactionId, docChkCertData, strEventDescription, bResponse, "", strCertName, strCertMsg, strCertMsgType, strSaveError5)) Then
                strSaveError5 = "SaveOcspTransactionResponse failed: " & strSaveError5
                WriteOcspDebugLine(objDb, strSaveError5, True)
                WriteToEventLog(strSaveError5, EventLogEntryType.Error)
            End If

        End If

        DecrementOcspThreadCount()
    End Sub

    'Check the reader's auth cert with the Evsator OCSP api
    Private Sub CheckAuthCertForReaderWithEvsatorOcsp(ByVal col As Object)
        ' This runs on its own thread started for a 3014 and is not counted in
        ' g_lngOcspThreadCount, so WaitForThreads does not wait for it. The items are, by
        ' position: the IP, the CDb (Nothing when the NORNETRO database is disabled), the license,
        ' the OCSP URL array, the timeout, and the CVelocityDb.
        Dim colVals As Collection = CType(col, Collection)
        ' Items are read by position in the order ProcessCertCheckClient added them. col and
        ' colVals refer to the same collection.
        Dim strIP As String = CStr(col(1))
        Dim objDb As CDb = CType(col(2), CDb)
        Dim strEvsatorLicense As String = CStr(col(3))
        Dim strOcspUrls() As String = CType(col(4), String())
        Dim intTimeout As Integer = CInt(col(5))
        Dim objVelDb As CVelocityDb = CType(col(6), CVelocityDb)

        ' If the record for this IP has already been removed, the thread ends without doing
        ' anything. If the reader sent another 3014 in the meantime, the record found is the newer
        ' one.
        Dim objAuthCert As CCheckAuthCert = Nothing

        ' Add support for evsator OCSP api calls
        ' Replace singleton method for evsator ocsp ApiCall with an instance method

        If (GetCheckCertData(strIP, objAuthCert)) Then
            Dim strErrorMsg As String = ""
            Dim strCertName As String = ""

            Dim strCertMsg As String = ""
            Dim eCertStatus As CCertFunctions.enCertMessageType
            Dim strCertMsgType As String = ""

            ' The check call below runs without holding g_mCertStatus, so status queries from
            ' other threads are not blocked during the network check. Its results are written back
            ' under the mutex afterwards.
            g_mCertStatus.WaitOne()
            Dim bCert() As Byte = objAuthCert.m_bCert
            g_mCertStatus.ReleaseMutex()

            'add support for CheckCert OCSP api call to evsator
            'Update NORNETROListener to only pass auth cert data to evsator watcher
            If Not (CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile, objAuthCert.m_bCert, strEvsatorLicense, strOcspUrls, strCertName, strCertMsg, eCertStatus, strErrorMsg, CStr(intTimeout))) Then
                strErrorMsg = "CheckCertWithOCSP failed for reader with IP '" & strIP & "' with the following error: " & strErrorMsg

                'Update NORNETROListener to write to VELOCITY db on evsator OCSP errors
                Dim strSaveLogError1 As String = ""
                ' The failure is logged as an error event through objVelDb. If that logging also
                ' fails, its error is appended to the text stored in m_strCheckError, which
                ' GetCheckCertDataStatus later returns.
                If Not (LogCheckCertErrorToVelocity(objVelDb, New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("NORNETROListener", "CheckCertWithOCSP failed: " & strErrorMsg), strSaveLogError1)) Then
                    strSaveLogError1 = "LogCheckCertErrorToVelocity failed: " & strSaveLogError1
                    strErrorMsg = strErrorMsg & vbCrLf & strSaveLogError1
                End If

                WriteToEventLog(strErrorMsg, EventLogEntryType.Error)
                WriteOcspDebugLine(objDb, strErrorMsg, True)

                ' m_fChecked is set together with the error in one locked block. From the next
                ' query on, the record counts as found, with status mtCertError.
                g_mCertStatus.WaitOne()
                With objAuthCert
                    .m_strCheckError = strErrorMsg
                    .m_fChecked = True
                    .m_strCertName = strCertName
                End With
                g_mCertStatus.ReleaseMutex()

                Return
            End If

            ' m_fChecked is set in the same locked block as the results, so GetCheckCertDataStatus
            ' never sees a finished flag with half-written fields.
            g_mCertStatus.WaitOne()
            With objAuthCert
                .m_eCertStatus = eCertStatus
                .m_strCertMsg = strCertMsg
                .m_strCertName = strCertName
                .m_fChecked = True
            End With
            g_mCertStatus.ReleaseMutex()


            Dim objCertCheckEvent As CertSdk.CCertCheckEvent = Nothing

            ' Only the three known statuses produce a logged event. Any other value logs nothing.
            Select Case eCertStatus
                Case CCertFunctions.enCertMessageType.mtCertError
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("NORNETROListener", "CheckCertWithOCSP returned error: " & strCertMsg)

                Case CCertFunctions.enCertMessageType.mtInvalidCert
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CInvalidCertEvent("NORNETROListener", strCertMsgType, strCertName)

                Case CCertFunctions.enCertMessageType.mtValidCert
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CValidCertEvent("NORNETROListener", strCertMsgType, strCertName)
            End Select

            If (objCertCheckEvent IsNot Nothing) Then
                Dim strSaveLogError As String = ""
                If Not (LogCertCheckEventToVelocity(objVelDb, objCertCheckEvent, strSaveLogError)) Then
                    strSaveLogError = "LogCertCheckEventToVelocity failed: " & strSaveLogError
                    WriteToEventLog(strSaveLogError, EventLogEntryType.Error)
                    WriteOcspDebugLine(objDb, strSaveLogError, True)
                End If
            End If

            ' CStr on the enum gives its numeric value, not its name.
            WriteOcspDebugLine(objDb, "CheckCertWithOCSP succeeded for reader with IP '" & strIP & "'; status=" & CStr(eCertStatus) & "; name=" & strCertName & "; msg=" & CStr(strCertMsg), True)

        End If

    End Sub

    'Check the reader's auth cert with the Evsator SCVP api
    Private Sub CheckAuthCertForReaderWithEvsatorScvp(ByVal col As Object)
        ' Same flow as the OCSP check, with the single SCVP URL as item 4 instead of the URL
        ' array.
        Dim colVals As Collection = CType(col, Collection)
        Dim strIP As String = CStr(col(1))
        Dim objDb As CDb = CType(col(2), CDb)
        Dim strEvsatorLicense As String = CStr(col(3))
        Dim strScvpUrl As String = CStr(col(4))
        Dim intTimeout As Integer = CInt(col(5))
        Dim objVelDb As CVelocityDb = CType(col(6), CVelocityDb)

        Dim objAuthCert As CCheckAuthCert = Nothing

        If (GetCheckCertData(strIP, objAuthCert)) Then
            Dim strErrorMsg As String = ""
            Dim strCertName As String = ""

            Dim strCertMsg As String = ""
            Dim eCertStatus As CCertFunctions.enCertMessageType
            Dim strCertMsgType As String = ""

            ' As in the OCSP check, the network call below runs outside g_mCertStatus, and its
            ' results are stored under the mutex afterwards.
            g_mCertStatus.WaitOne()
            Dim bCert() As Byte = objAuthCert.m_bCert
            g_mCertStatus.ReleaseMutex()

            If Not (CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile, objAuthCert.m_bCert, strEvsatorLicense, strScvpUrl, strCertName, strCertMsg, eCertStatus, strErrorMsg, CStr(intTimeout))) Then
                strErrorMsg = "CheckCertWithSCVP failed for reader with IP '" & strIP & "' with the following error: " & strErrorMsg

                'Update NORNETROListener to write to VELOCITY db on evsator errors
                Dim strSaveLogError1 As String = ""
                If Not (LogCheckCertErrorToVelocity(objVelDb, New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("NORNETROListener", "CheckCertWithSCVP failed: " & strErrorMsg), strSaveLogError1)) Then
                    strSaveLogError1 = "LogCheckCertErrorToVelocity failed: " & strSaveLogError1
                    strErrorMsg = strErrorMsg & vbCrLf & strSaveLogError1
                End If

                WriteToEventLog(strErrorMsg, EventLogEntryType.Error)
                WriteOcspDebugLine(objDb, strErrorMsg, True)

                g_mCertStatus.WaitOne()
                With objAuthCert
                    .m_strCheckError = strErrorMsg
                    .m_fChecked = True
                    .m_strCertName = strCertName
                End With
                g_mCertStatus.ReleaseMutex()

                Return
            End If

            ' The results and the finished flag are written together, so a status query sees
            ' either all of them or none.
            g_mCertStatus.WaitOne()
            With objAuthCert
                .m_eCertStatus = eCertStatus
                .m_strCertMsg = strCertMsg
                .m_strCertName = strCertName
                .m_fChecked = True
            End With
            g_mCertStatus.ReleaseMutex()


            Dim objCertCheckEvent As CertSdk.CCertCheckEvent = Nothing

            Select Case eCertStatus
                Case CCertFunctions.enCertMessageType.mtCertError
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("NORNETROListener", "CheckCertWithSCVP returned error: " & strCertMsg)

                Case CCertFunctions.enCertMessageType.mtInvalidCert
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CInvalidCertEvent("NORNETROListener", strCertMsgType, strCertName)

                Case CCertFunctions.enCertMessageType.mtValidCert
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CValidCertEvent("NORNETROListener", strCertMsgType, strCertName)
            End Select

            If (objCertCheckEvent IsNot Nothing) Then
                Dim strSaveLogError As String = ""
                If Not (LogCertCheckEventToVelocity(objVelDb, objCertCheckEvent, strSaveLogError)) Then
                    strSaveLogError = "LogCertCheckEventToVelocity failed: " & strSaveLogError
                    WriteToEventLog(strSaveLogError, EventLogEntryType.Error)
                    WriteOcspDebugLine(objDb, strSaveLogError, True)
                End If
            End If

            WriteOcspDebugLine(objDb, "CheckCertWithSCVP succeeded for reader with IP '" & strIP & "'; status=" & CStr(eCertStatus) & "; name=" & strCertName & "; msg=" & CStr(strCertMsg), True)

        End If

    End Sub

    ''' <summary>
    ''' Builds an X509Certificate from the raw bytes and returns its Subject distinguished name. A
    ''' Nothing input, or bytes the constructor rejects, give False with strError set.
    ''' </summary>
    Private Function GetAuthCertName(ByVal bCert() As Byte, ByRef strName As String, ByRef strError As String) As Boolean
        strError = ""
        strName = ""

        If (bCert Is Nothing) Then
            strError = "cert data is NULL"
            Return False
        End If

        Dim cert As Security.Cryptography.X509Certificates.X509Certificate = Nothing

        Try
            cert = New Security.Cryptography.X509Certificates.X509Certificate(bCert)
        Catch ex As Exception
            strError = "Exception loading cert data: " & ex.Message
            Return False
        End Try

        strName = cert.Subject
        cert = Nothing

        Return True

    End Function

    'Check the reader's auth cert with Corestreet
    Private Sub CheckAuthCertForReaderWithCorestreet(ByVal col As Object)
        ' This follows the same flow as the Evsator checks, with items in the order IP, CDb
        ' and CVelocityDb. It is not counted in g_lngOcspThreadCount.
        Dim colVals As Collection = CType(col, Collection)
        Dim strIP As String = CStr(col(1))
        Dim objDb As CDb = CType(col(2), CDb)
        Dim objVelDb As CVelocityDb = CType(col(3), CVelocityDb)
        Dim objAuthCert As CCheckAuthCert = Nothing

        If (GetCheckCertData(strIP, objAuthCert)) Then
            Dim strErrorMsg As String = ""
            Dim strCertName As String = ""

            Dim strCertMsg As String = ""
            Dim eCertStatus As CCertFunctions.enCertMessageType
            Dim strCertMsgType As String = ""

            g_mCertStatus.WaitOne()
            Dim bCert() As Byte = objAuthCert.m_bCert
            g_mCertStatus.ReleaseMutex()

            ' CheckCertWithCorestreet takes only the validator file and the cert bytes, with no
            ' license, URL or timeout.
            If Not (CCertFunctions.CheckCertWithCorestreet(GetCertValidatorFile, objAuthCert.m_bCert, strCertName, strCertMsg, eCertStatus, strErrorMsg)) Then
                strErrorMsg = "CheckCert failed for reader with IP '" & strIP & "' with the following error: " & strErrorMsg

                'Update NORNETROListener to write to VELOCITY db on cert check errors
                Dim strSaveLogError As String = ""
                If Not (LogCheckCertErrorToVelocity(objVelDb, New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("NORNETROListener", "CheckCert failed: " & strErrorMsg), strSaveLogError)) Then
                    strSaveLogError = "LogCheckCertErrorToVelocity failed: " & strSaveLogError
                    strErrorMsg = strErrorMsg & vbCrLf & strSaveLogError
                End If

                WriteToEventLog(strErrorMsg, EventLogEntryType.Error)
                WriteOcspDebugLine(objDb, strErrorMsg, True)

                ' On failure only the error text and the finished flag are stored. The name and
                ' status keep the values the record was created with.
                g_mCertStatus.WaitOne()
                With objAuthCert
                    .m_strCheckError = strErrorMsg
                    .m_fChecked = True
                End With
                g_mCertStatus.ReleaseMutex()

                Return
            End If

            ' The results and the finished flag are written in one locked block, the same way as
            ' in the two other check methods.
            g_mCertStatus.WaitOne()

            With objAuthCert
                .m_eCertStatus = eCertStatus
                .m_strCertMsg = strCertMsg
                .m_strCertName = strCertName
                .m_fChecked = True
            End With

            g_mCertStatus.ReleaseMutex()


            Dim objCertCheckEvent As CertSdk.CCertCheckEvent = Nothing

            Select Case eCertStatus
                Case CCertFunctions.enCertMessageType.mtCertError
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("NORNETROListener", "CheckCert returned error: " & strCertMsg)

                Case CCertFunctions.enCertMessageType.mtInvalidCert
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CInvalidCertEvent("NORNETROListener", strCertMsgType, strCertName)

                Case CCertFunctions.enCertMessageType.mtValidCert
                    objCertCheckEvent = New CertSdk.CCertCheckEvent.CValidCertEvent("NORNETROListener", strCertMsgType, strCertName)
            End Select

            If (objCertCheckEvent IsNot Nothing) Then
                Dim strSaveLogError As String = ""
                If Not (LogCertCheckEventToVelocity(objVelDb, objCertCheckEvent, strSaveLogError)) Then
                    strSaveLogError = "LogCertCheckEventToVelocity failed: " & strSaveLogError
                    WriteToEventLog(strSaveLogError, EventLogEntryType.Error)
                    WriteOcspDebugLine(objDb, strSaveLogError, True)
                End If
            End If

            WriteOcspDebugLine(objDb, "CheckCert succeeded for reader with IP '" & strIP & "'; status=" & CStr(eCertStatus) & "; name=" & strCertName & "; msg=" & CStr(strCertMsg), True)

        End If

    End Sub

    ''' <summary>
    ''' The three wrappers only narrow the event type each caller can pass, and all of them forward
    ''' it unchanged.
    ''' </summary>
    Private Function LogCheckCertErrorToVelocity(ByVal objVelDb As CVelocityDb, ByVal objEvent As CertSdk.CCertCheckEvent.CCertCheckErrorEvent, ByRef strError As String) As Boolean
        Return LogCertCheckEventToVelocity(objVelDb, objEvent, strError)
    End Function

    Private Function LogValidCertFoundToVelocity(ByVal objVelDb As CVelocityDb, ByVal objEvent As CertSdk.CCertCheckEvent.CValidCertEvent, ByRef strError As String) As Boolean
        Return LogCertCheckEventToVelocity(objVelDb, objEvent, strError)
    End Function

    Private Function LogInvalidCertFailedToVelocity(ByVal objVelDb As CVelocityDb, ByVal objEvent As CertSdk.CCertCheckEvent.CInvalidCertEvent, ByRef strError As String) As Boolean
        Return LogCertCheckEventToVelocity(objVelDb, objEvent, strError)
    End Function

    ''' <summary>
    ''' Common path for the three typed wrappers above. A missing CVelocityDb gives False. Otherwise
    ''' the event is written with the server name, database name and app role password held by
    ''' objVelDb.
    ''' </summary>
    Private Function LogCertCheckEventToVelocity(ByVal objVelDb As CVelocityDb, ByVal objEvent As CertSdk.CCertCheckEvent, ByRef strError As String) As Boolean
        strError = ""

        If (objVelDb Is Nothing) Then
            strError = "Velocity data not found"
            Return False
        End If

        If Not (CertSdk.CCertCheckEvent.LogEvent(objEvent, objVelDb.m_strSqlServerName, objVelDb.m_strDbName, objVelDb.m_strAppRolePassword, strError)) Then
            strError = "LogEvent failed with error: " & strError
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes each buffered line as its own line, in the order added, through WriteDebugLine.
    ''' </summary>
    Private Sub WriteDebugLines(ByVal objDb As CDb, ByVal colLines As Collection)
        If Not (colLines Is Nothing) Then
            Dim str As String
            For Each str In colLines
                WriteDebugLine(objDb, str)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes one log entry to two places independently: to the NORNETRO database as an mtReader
    ''' service-log record when objDb is given, and to the debug file when m_strDebugFile is set. A
    ''' database failure goes to the event log and does not stop the file write. File errors are
    ''' ignored.
    ''' </summary>
    Private Sub WriteDebugLine(ByVal objDb As CDb, ByVal str As String, Optional ByVal fWriteLine As Boolean = True)

        ' Changed the way the data is stored at db ( one line per record, time in one column and the text directly in another column )
        ' to make a cleaner data reporting and processing with third party applications
        '
        If Not objDb Is Nothing Then
            Dim strError As String = ""
            g_mDbMutex.WaitOne()

            If (objDb.WriteServiceLog(str, CDb.enServiceLogMessageType.mtReader, strError) = False) Then
                strError = "WriteServiceLog failed: " & strError
            End If
            g_mDbMutex.ReleaseMutex()
            If (strError <> "") Then
                WriteToEventLog(strError, EventLogEntryType.Error)
            End If
        End If

        If (m_strDebugFile <> "") Then
            ' Under Resume Next a failed open leaves sw as Nothing, and the Write and Close calls
            ' fail silently too. ReleaseMutex is still reached, so g_mFile is not left held.
            On Error Resume Next
            g_mFile.WaitOne()
            ' AppendText opens or creates the file on each call, and Close shuts it at once, so no
            ' file handle stays open between lines.
            Dim sw As System.IO.StreamWriter = System.IO.File.AppendText(m_strDebugFile)
            If (fWriteLine) Then
                sw.WriteLine(str)
            Else
                sw.Write(str)
            End If
            sw.Close()
            g_mFile.ReleaseMutex()
            On Error GoTo 0
        End If

    End Sub

    ''' <summary>
    ''' Works like WriteDebugLine, but records mtOcsp entries and writes to the cert-check debug
    ''' file. It takes the same g_mFile mutex, so lines to the two debug files are serialized with
    ''' each other as well.
    ''' </summary>
    Private Sub WriteOcspDebugLine(ByVal objDb As CDb, ByVal str As String, Optional ByVal fWriteLine As Boolean = True)

        ' Changed the way the data is stored at db ( one line per record, time in one column and the text directly in another column )
        ' to make a cleaner data reporting and processing with third party applications
        '
        If (objDb IsNot Nothing) Then
            Dim strError As String = ""
            g_mDbMutex.WaitOne()

            If (objDb.WriteServiceLog(str, CDb.enServiceLogMessageType.mtOcsp, strError) = False) Then
                strError = "WriteServiceLog failed: " & strError
            End If
            g_mDbMutex.ReleaseMutex()

            If (strError <> "") Then
                WriteToEventLog(strError, EventLogEntryType.Error)
            End If
        End If

        If (m_strOcspDebugFile <> "") Then
            On Error Resume Next
            g_mFile.WaitOne()
            Dim sw As System.IO.StreamWriter = System.IO.File.AppendText(m_strOcspDebugFile)
            If (fWriteLine) Then
                sw.WriteLine(str)
            Else
                sw.Write(str)
            End If
            sw.Close()
            g_mFile.ReleaseMutex()
            On Error GoTo 0
        End If

    End Sub

    ''' <summary>
    ''' Decodes the 12-byte header as three 32-bit integers at offsets 0, 4 and 8, in the machine's
    ''' byte order. The value at offset 4 becomes the message number and the one at offset 8 the
    ''' data length. The total frame length is that data length plus 16 for the header and the
    ''' 4-byte trailer; for example, a data length of 100 gives a 116-byte frame. A negative data
    ''' length is rejected.
    ''' </summary>
    Private Function GetMessageLength(ByVal bHeader() As Byte, ByRef lngDataLength As Long, ByRef lngMessageLength As Long, ByRef intMessageNumber As Integer, ByRef strError As String) As Boolean
        strError = ""

        'Validate parameters
        If (bHeader Is Nothing) Then
            strError = "bHeader is required"
            Return False
        End If

        If Not (bHeader.Length = 12) Then
            strError = "bHeader is not valid"
            Return False
        End If

        'Get data length
        Dim intDataIntegrityVal As Integer = System.BitConverter.ToInt32(bHeader, 0)
        Dim intMsgNum As Integer = System.BitConverter.ToInt32(bHeader, 4)
        Dim intDataLength As Integer = System.BitConverter.ToInt32(bHeader, 8)
        If (intDataLength < 0) Then
            strError = "invalid Datalen value: '" & CStr(intDataLength) & "'"
            Return False
        End If

        lngDataLength = CLng(intDataLength)

        lngMessageLength = lngDataLength + 16 'Total of 16

        intMessageNumber = intMsgNum

        Return True
    End Function

    ''' <summary>
    ''' The two start-up results are kept in separate slots under g_mInitInfo: True selects the
    ''' cert-check listener and False the main listener. A Nothing argument is ignored, and the slot
    ''' keeps its value.
    ''' </summary>
    Public Sub SetInitInfo(ByVal fCertCheckInit As Boolean, ByVal objInit As CInitInfo)
        If (objInit Is Nothing) Then Return

        g_mInitInfo.WaitOne()

        If (fCertCheckInit) Then
            g_objCertCheckInit = objInit
        Else
            g_objListenerInit = objInit
        End If

        g_mInitInfo.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' Returns a copy made by MakeCopy, or Nothing when the slot was never set, so the caller can
    ''' keep the result without sharing the stored object.
    ''' </summary>
    Public Sub GetInitInfo(ByVal fCertCheckInit As Boolean, ByRef objInit As CInitInfo)

        objInit = Nothing

        g_mInitInfo.WaitOne()

        If (fCertCheckInit) Then
            If Not (g_objCertCheckInit Is Nothing) Then
                objInit = g_objCertCheckInit.MakeCopy
            End If
        Else
            If Not (g_objListenerInit Is Nothing) Then
                objInit = g_objListenerInit.MakeCopy
            End If
        End If

        g_mInitInfo.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' Logs the full exception text, including the stack trace that ToString adds. The runtime
    ''' still ends the process after this handler returns.
    ''' </summary>
    Private Sub CatchUnhandledDomainException(ByVal Sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        WriteToEventLog("Unhandled Domain Exception:" & vbCrLf & e.ExceptionObject.ToString, EventLogEntryType.Error)
    End Sub

End Class
