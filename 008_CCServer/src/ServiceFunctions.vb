' Runs a service host that decides which of six optional components should run, starts the enabled
' ones, and keeps them alive until asked to stop. The flags come from either config.xml or the
' database, depending on a mode that GetServerMode reads from the database before DoXmlInit runs.
' RunService then goes DoInit (mutex, server mode, licence, flags), then for each enabled
' component loads its XML config nodes and calls Start in a fixed order, then waits in Run until
' g_fShutdown is set, then DoTerminate. The NORNETRO and DalriVex listeners raise message events,
' and the two handlers forward each message to the enroller and the client listener. Any startup
' failure is logged to the file and the event log, DoTerminate is called, and the process ends
' with exit code -1.
Option Explicit On

Module ServiceFunctions

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on the two message handlers can bind to whichever
    ''' instance RunService assigns later; these are the only components whose events this module
    ''' consumes.
    ''' </summary>
    Private WithEvents m_objListener As NORNETROListener.CListener
    Private WithEvents m_objBraveVan As BraveVan.CListener
    ''' <summary>
    ''' These four components are only created, started and shut down here; the module handles no
    ''' events from them.
    ''' </summary>
    Private m_objTouchSecureListener As TouchSecureListener.CListener
    Private m_objScheduler As CertScheduler.CScheduler
    Private m_objEnroller As AlveZa.CEnroller
    Private m_objClientListener As EnrollmentListener.CListener

    ''' <summary>
    ''' Filled by LoadXmlDoc only when settings come from config.xml; in database configuration mode
    ''' it stays Nothing.
    ''' </summary>
    Private m_docConfig As Xml.XmlDocument


    ''' <summary>
    ''' Enable flags set once by DoXmlInit and then read by RunService and the message handlers; the
    ''' False defaults keep a component off when its setting is never read.
    ''' </summary>
    Private m_fNornetroListener As Boolean = False
    Private m_fBraveVan As Boolean = False
    Private m_fTouchSecureListener As Boolean = False
    Private m_fCertScheduler As Boolean = False
    Private m_fAlveZa As Boolean = False
    Private m_fEnrollmentListener As Boolean = False

    ''' <summary>
    ''' The two forwarding blocks are independent. With alveZa and enrollmentListener both
    ''' on, the same message goes to the enroller and to the client listener, and a failure in the
    ''' first does not stop the second. strError is reset before each block so earlier error text is
    ''' not carried over.
    ''' </summary>
    Private Sub m_objListener_NORNETROMessage(strNornetroIP As String, intNornetroPort As Integer, strMsg As String) Handles m_objListener.NORNETROMessage
        Dim strError As String

        If m_fAlveZa = True Then
            strError = ""

            ' Each failure text carries IP, port and raw message, so the log alone shows which
            ' transaction this block did not hand on.
            If m_objEnroller Is Nothing Then
                strError = "ERROR, AlveZa is configured to run, but Enroller component is NULL; incoming NORNETRO Transaction data can't be processed: IP=" & strNornetroIP & ", Port=" & intNornetroPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            ElseIf m_objEnroller.IsRunning = False Then
                strError = "ERROR, AlveZa is configured to run, but Enroller component is not currently running! incoming NORNETRO Transaction data can't be processed: IP=" & strNornetroIP & ", Port=" & intNornetroPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            Else
                Dim objTrans As AlveZa.CEnroller.CNornetroTransactionData

                ' A new transaction object is built for each message from the three event
                ' arguments; nothing is kept between events.
                objTrans = New AlveZa.CEnroller.CNornetroTransactionData(strNornetroIP, intNornetroPort, strMsg)
                ' ProcessTransaction reports failure by returning False and filling strError by
                ' reference; that text is then wrapped with the sender's address and message.
                If m_objEnroller.ProcessTransaction(objTrans, strError) = False Then
                    strError = "ERROR, AlveZa.ProcessTransaction failed with error: " & strError & "; NORNETRO IP=" & strNornetroIP & ", Port=" & intNornetroPort & "Msg=" & strMsg & vbCrLf
                    MyGlobals.WriteToLog(strError, True, True)
                Else
                    MyGlobals.WriteToLog("AlveZa.ProcessTransaction called successfully for NORNETRO message from IP=" & strNornetroIP & ", Port=" & intNornetroPort, True, True)
                End If
            End If
        End If

        If m_fEnrollmentListener = True Then
            strError = ""

            If m_objClientListener Is Nothing Then
                strError = "ERROR, EnrollmentListener is configured to run, but ClientListener component is NULL; incoming NORNETRO Transaction data can't be processed: IP=" & strNornetroIP & ", Port=" & intNornetroPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            ElseIf m_objClientListener.IsRunning = False Then
                strError = "ERROR, EnrollmentListener is configured to run, but ClientListener component is not currently running! incoming NORNETRO Transaction data can't be processed: IP=" & strNornetroIP & ", Port=" & intNornetroPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            Else
                Dim objTrans As EnrollmentListener.CListener.CNornetroTransactionData

                objTrans = New EnrollmentListener.CListener.CNornetroTransactionData(strNornetroIP, intNornetroPort, strMsg)
                ' The client listener gets its own transaction type, built from the same three
                ' values, so the two blocks never share an object.
                If m_objClientListener.SendTransaction(objTrans, strError) = False Then
                    strError = "ERROR, EnrollmentListener.SendTransaction failed with error: " & strError & "; NORNETRO IP=" & strNornetroIP & ", Port=" & intNornetroPort & "Msg=" & strMsg & vbCrLf
                    MyGlobals.WriteToLog(strError, True, True)
                Else
                    MyGlobals.WriteToLog("EnrollmentListener.SendTransaction called successfully for NORNETRO message from IP=" & strNornetroIP & ", Port=" & intNornetroPort, True, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same two independent forwarding blocks as the NORNETRO handler, using the DalriVex transaction types
    ''' and methods.
    ''' </summary>
    Private Sub m_objBraveVan_DalrivexMessage(strDalrivexIP As String, intDalrivexPort As Integer, strMsg As String) Handles m_objBraveVan.DalrivexMessage
        Dim strError As String

        If m_fAlveZa = True Then
            strError = ""

            If m_objEnroller Is Nothing Then
                strError = "ERROR, AlveZa is configured to run, but Enroller component is NULL; incoming DalriVex Transaction data can't be processed: IP=" & strDalrivexIP & ", Port=" & intDalrivexPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            ElseIf m_objEnroller.IsRunning = False Then
                strError = "ERROR, AlveZa is configured to run, but Enroller component is not currently running! incoming NORNETRO Transaction data can't be processed: IP=" & strDalrivexIP & ", Port=" & intDalrivexPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            Else
                Dim objTrans As AlveZa.CEnroller.CDalrivexTransactionData

                objTrans = New AlveZa.CEnroller.CDalrivexTransactionData(strDalrivexIP, intDalrivexPort, strMsg)
                ' DalriVex traffic uses ProcessDalrivexTransaction and SendDalrivexTransaction
                ' rather than the NORNETRO methods, each with its own transaction class.
                If m_objEnroller.ProcessDalrivexTransaction(objTrans, strError) = False Then
                    strError = "ERROR, AlveZa.ProcessDalrivexTransaction failed with error: " & strError & "; DalriVex IP=" & strDalrivexIP & ", Port=" & intDalrivexPort & "Msg=" & strMsg & vbCrLf
                    MyGlobals.WriteToLog(strError, True, True)
                Else
                    MyGlobals.WriteToLog("AlveZa.ProcessDalrivexTransaction called successfully for DalriVex message from IP=" & strDalrivexIP & ", Port=" & intDalrivexPort, True, True)
                End If
            End If
        End If

        If m_fEnrollmentListener = True Then
            strError = ""

            If m_objClientListener Is Nothing Then
                strError = "ERROR, EnrollmentListener is configured to run, but ClientListener component is NULL; incoming DalriVex Transaction data can't be processed: IP=" & strDalrivexIP & ", Port=" & intDalrivexPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            ElseIf m_objClientListener.IsRunning = False Then
                strError = "ERROR, EnrollmentListener is configured to run, but ClientListener component is not currently running! incoming DalriVex Transaction data can't be processed: IP=" & strDalrivexIP & ", Port=" & intDalrivexPort & ", Msg=" & strMsg & vbCrLf
                MyGlobals.WriteToLog(strError, True, True)
            Else
                Dim objTrans As EnrollmentListener.CListener.CDalrivexTransactionData

                objTrans = New EnrollmentListener.CListener.CDalrivexTransactionData(strDalrivexIP, intDalrivexPort, strMsg)
                If m_objClientListener.SendDalrivexTransaction(objTrans, strError) = False Then
                    strError = "ERROR, EnrollmentListener.SendDalrivexTransaction failed with error: " & strError & "; DalriVex IP=" & strDalrivexIP & ", Port=" & intDalrivexPort & "Msg=" & strMsg & vbCrLf
                    MyGlobals.WriteToLog(strError, True, True)
                Else
                    MyGlobals.WriteToLog("EnrollmentListener.SendDalrivexTransaction called successfully for DalriVex message from IP=" & strDalrivexIP & ", Port=" & intDalrivexPort, True, True)
                End If
            End If
        End If
    End Sub

    Public Sub RunService()
        ' Registered before any component starts, so exceptions on any thread during startup or
        ' running are logged. The handler only logs; it does not keep the process alive.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CatchUnhandledDomainException

        Dim strError As String = ""

        ' A DoInit failure still goes through DoTerminate: the component fields are all Nothing at
        ' this point, and it closes the mutex created in DoInit.
        If DoInit(strError) = False Then
            WriteToEventLog("DoInit failed with error: " & strError, Diagnostics.EventLogEntryType.Error)
            WriteToLog("DoInit failed with error: " & strError, True, False)
            DoTerminate()
            Environment.Exit(-1)
        Else

            Dim nEnroller, nVelocity, nDb As Xml.XmlNode
            nEnroller = Nothing
            nVelocity = Nothing
            nDb = Nothing

            Dim docConfig As Xml.XmlDocument
            docConfig = Nothing

            ' Only the node for the Velocity section is needed here. The variables fill different
            ' argument slots than in the later calls for other applications, so keep each call's
            ' argument order as it is.
            CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.AlveZa, docConfig, nDb, nEnroller, Nothing, nVelocity, Nothing, "", Nothing, Nothing)

            Dim strSqlServer, strDb, strSqlAppRolePassword As String
            strSqlServer = ""
            strDb = ""
            strSqlAppRolePassword = ""

            ' Only strError is tested, not a return value: any non-empty text stops the service
            ' before a single component starts.
            Call AlveZa.CConfig.LoadVelocityDbConfig(nVelocity, strSqlServer, strDb, strSqlAppRolePassword, "", strError)
            If strError <> "" Then
                WriteToEventLog("LoadVelocityDbConfig failed with error: " & strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog("LoadVelocityDbConfig failed with error: " & strError, True, False)
                DoTerminate()
                Environment.Exit(-1)
            End If
        End If

        ' Collects one startup summary line per component; it is written to the event log and the
        ' log file only after every enabled component has started.
        Dim objMsg As New Text.StringBuilder

        ' The NORNETRO and DalriVex listeners start before the enroller and client listener. Their events
        ' can therefore arrive while m_objEnroller or m_objClientListener is still Nothing; the
        ' handlers log that case instead of throwing.
        If m_fNornetroListener = True Then
            objMsg.AppendLine("NORNETRO Listener is configured to run")

            m_objListener = New NORNETROListener.CListener

            Dim ndListenerConfig1, ndListenerConfig2, ndServerContext, ndListenerConfig3 As Xml.XmlNode
            Dim docListenerConfig As Xml.XmlDocument
            ndListenerConfig1 = Nothing
            ndListenerConfig2 = Nothing
            ndServerContext = Nothing
            ndListenerConfig3 = Nothing
            docListenerConfig = Nothing
            CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.NORNETROListener, docListenerConfig, ndListenerConfig2, ndListenerConfig1, ndListenerConfig3, ndServerContext, Nothing, "", Nothing, Nothing)

            ' The listener is started with the server mode that DoInit stored in g_eCCServerMode,
            ' plus three of the nodes read for its application.
            If m_objListener.Start(MyGlobals.g_eCCServerMode, ndListenerConfig1, ndListenerConfig3, ndServerContext, strError) = False Then
                WriteToEventLog("Error starting NORNETRO Listener: " & strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog("Error starting NORNETRO Listener: " & strError, True, False)
                DoTerminate()
                Environment.Exit(-1)
            Else
                objMsg.AppendLine("NORNETRO Listener successfully started at: " & Now.ToString)
            End If
        Else
            objMsg.AppendLine("NORNETRO Listener is NOT configured to run")
        End If

        ' BraveVan uses the same fetch-and-start pattern as the NORNETRO listener, with its own
        ' application value; a Start failure ends the process before later components are created.
        If m_fBraveVan = True Then
            objMsg.AppendLine("BraveVan is configured to run")

            m_objBraveVan = New BraveVan.CListener

            Dim ndListenerConfig1, ndListenerConfig2, ndServerContext, ndListenerConfig3 As Xml.XmlNode
            Dim docListenerConfig As Xml.XmlDocument
            ndListenerConfig1 = Nothing
            ndListenerConfig2 = Nothing
            ndServerContext = Nothing
            ndListenerConfig3 = Nothing
            docListenerConfig = Nothing
            CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.BraveVan, docListenerConfig, ndListenerConfig2, ndListenerConfig1, ndListenerConfig3, ndServerContext, Nothing, "", Nothing, Nothing)

            If m_objBraveVan.Start(MyGlobals.g_eCCServerMode, ndListenerConfig1, ndListenerConfig3, ndServerContext, strError) = False Then
                WriteToEventLog("Error starting BraveVan: " & strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog("Error starting BraveVan: " & strError, True, False)
                DoTerminate()
                Environment.Exit(-1)
            Else
                objMsg.AppendLine("BraveVan successfully started at: " & Now.ToString)
            End If
        Else
            objMsg.AppendLine("BraveVan is NOT configured to run")
        End If

        If m_fTouchSecureListener = True Then
            objMsg.AppendLine("TouchSecure Listener is configured to run")

            m_objTouchSecureListener = New TouchSecureListener.CListener

            Dim ndListenerConfig1, ndListenerConfig2, ndServerContext, ndListenerConfig3 As Xml.XmlNode
            Dim docListenerConfig As Xml.XmlDocument
            ndListenerConfig1 = Nothing
            ndListenerConfig2 = Nothing
            ndServerContext = Nothing
            ndListenerConfig3 = Nothing
            docListenerConfig = Nothing
            CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.TouchSecureListener, docListenerConfig, ndListenerConfig2, ndListenerConfig1, ndListenerConfig3, ndServerContext, Nothing, "", Nothing, Nothing)

            If m_objTouchSecureListener.Start(MyGlobals.g_eCCServerMode, ndListenerConfig1, ndListenerConfig3, ndServerContext, strError) = False Then
                WriteToEventLog("Error starting TouchSecure Listener: " & strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog("Error starting TouchSecure Listener: " & strError, True, False)
                DoTerminate()
                Environment.Exit(-1)
            Else
                objMsg.AppendLine("TouchSecure Listener successfully started at: " & Now.ToString)
            End If
        Else
            objMsg.AppendLine("TouchSecure Listener is NOT configured to run")
        End If

        If m_fCertScheduler = True Then
            objMsg.AppendLine("Cert Scheduler is configured to run")

            m_objScheduler = New CertScheduler.CScheduler
            Dim docConfig As Xml.XmlDocument = Nothing
            Dim ndCertSchedulerConfig As Xml.XmlNode = Nothing

            Dim nSchedNotifProcess, nSchedOcspProcess, nSchedCertRevokeProcess As Xml.XmlNode
            nSchedNotifProcess = Nothing
            nSchedOcspProcess = Nothing
            nSchedCertRevokeProcess = Nothing

            'get config settings from xml (keep same so we don't break anything), but then also reload from Velocity if necessary
            CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.CertScheduler, docConfig, nSchedCertRevokeProcess, ndCertSchedulerConfig, nSchedNotifProcess, nSchedOcspProcess, Nothing, "", Nothing, Nothing)
            ' In database configuration mode the scheduler node read from XML is changed in place
            ' by VelConfig. Before and after snapshots are logged, and an error there is only
            ' logged, so Start runs with whatever the node then holds.
            If g_VelocityDBConfigMode = True Then 'read in special CertSchedulerConfig settings from Velocity
                Dim strErrorLocal As String = ""
                WriteToLog("CertSchedulerConfig original settings: " & ndCertSchedulerConfig.InnerXml.ToString, True, True)
                VelConfig.CConfig.GetCertSchedulerConfig(ndCertSchedulerConfig, strErrorLocal)
                If strErrorLocal <> "" Then
                    WriteToLog("Error filling in GetCertSchedulerConfig info" & strErrorLocal, True, True)
                End If
                WriteToLog("CertSchedulerConfig  updated settings: " & ndCertSchedulerConfig.InnerXml.ToString, True, True)
            End If

            ' Start gets the scheduler node plus the notification and OCSP process nodes; the
            ' certificate-revoke node fetched above is not passed.
            If m_objScheduler.Start(g_eCCServerMode, ndCertSchedulerConfig, nSchedNotifProcess, nSchedOcspProcess, strError) = False Then
                WriteToEventLog("Error starting Cert Scheduler: " & strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog("Error starting Cert Scheduler: " & strError, True, False)
                DoTerminate()
                Environment.Exit(-1)
            Else
                objMsg.AppendLine("Cert Scheduler successfully started at: " & Now.ToString)
            End If
        Else
            objMsg.AppendLine("Cert Scheduler is NOT configured to run")
        End If

        If (m_fAlveZa = True) Then
            objMsg.AppendLine("Unattended NORNETRO Enrollment is configured to run")

            ' The enroller is created only after both listeners are running. DoXmlInit has already
            ' rejected a configuration that turns it on with neither listener on.
            m_objEnroller = New AlveZa.CEnroller

            Dim nEnrollmentConfig, nsqlConfig, nVelocityConfig, nWindowsServiceConfig, nCertCheckConfig, nEnrollmentListenerConfig, nDbConfig As Xml.XmlNode
            Dim docConfig As Xml.XmlDocument = Nothing
            nEnrollmentConfig = Nothing
            nsqlConfig = Nothing
            nVelocityConfig = Nothing
            nWindowsServiceConfig = Nothing
            nCertCheckConfig = Nothing
            nEnrollmentListenerConfig = Nothing
            nDbConfig = Nothing
            ' The AlveZa config is read a second time, now with all seven node outputs that the
            ' enroller's Start needs.
            CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.AlveZa, docConfig, nVelocityConfig, nEnrollmentConfig, nCertCheckConfig, nWindowsServiceConfig, nsqlConfig, "", nEnrollmentListenerConfig, nDbConfig)
            If m_objEnroller.Start(nEnrollmentConfig, nsqlConfig, nWindowsServiceConfig, nCertCheckConfig, nEnrollmentListenerConfig, nDbConfig, strError) = False Then
                WriteToEventLog("Error starting Unattended NORNETRO Enrollment: " & strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog("Error starting Unattended NORNETRO Enrollment: " & strError, True, False)
                DoTerminate()
                Environment.Exit(-1)
            Else
                objMsg.AppendLine("Unattended NORNETRO Enrollment successfully started at: " & Now.ToString)
            End If
        Else
            objMsg.AppendLine("Unattended NORNETRO Enrollment is NOT configured to run")
        End If

        If (m_fEnrollmentListener = True) Then
            objMsg.AppendLine("Enrollment Listener is configured to run")

            m_objClientListener = New EnrollmentListener.CListener

            Dim nEnrollmentConfig, nsqlConfig, nVelocityConfig, nWindowsServiceConfig, nCertCheckConfig, nEnrollmentListenerConfig, nDbConfig As Xml.XmlNode
            Dim docConfig As Xml.XmlDocument = Nothing
            nEnrollmentConfig = Nothing
            nsqlConfig = Nothing
            nVelocityConfig = Nothing
            nWindowsServiceConfig = Nothing
            nCertCheckConfig = Nothing
            nEnrollmentListenerConfig = Nothing
            nDbConfig = Nothing
            CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.EnrollmentListener, docConfig, nWindowsServiceConfig, nEnrollmentConfig, nCertCheckConfig, nVelocityConfig, nsqlConfig, "", nEnrollmentListenerConfig, nDbConfig)
            ' Three nodes are patched from the database in turn, each logged before and after.
            ' Errors are logged and startup goes on, so a partial patch can still reach Start.
            If g_VelocityDBConfigMode = True Then 'read in special EnrollmentListenerConfig settings from Velocity
                Dim strErrorLocal As String = ""
                WriteToLog("EnrollmentListenerConfig original settings: " & nEnrollmentConfig.InnerXml.ToString, True, True)
                VelConfig.CConfig.GetEnrollmentListenerConfig(nEnrollmentConfig, strErrorLocal)
                If strErrorLocal <> "" Then
                    WriteToLog("Error filling in GetEnrollmentListenerConfig info" & strErrorLocal, True, True)
                End If
                WriteToLog("EnrollmentListenerConfig  updated settings: " & nEnrollmentConfig.InnerXml.ToString, True, True)

                WriteToLog("CertCheckConfig original settings: " & nCertCheckConfig.InnerXml.ToString, True, True)
                VelConfig.CConfig.GetCertCheckConfig(nCertCheckConfig, strErrorLocal)
                If strErrorLocal <> "" Then
                    WriteToLog("Error filling in GetCertCheckConfig info" & strErrorLocal, True, True)
                End If
                WriteToLog("CertCheckConfig  updated settings: " & nCertCheckConfig.InnerXml.ToString, True, True)

                WriteToLog("VelocityConfig original settings: " & nVelocityConfig.InnerXml.ToString, True, True)
                VelConfig.CConfig.GetVelocityConfig(nVelocityConfig, strErrorLocal)
                If strErrorLocal <> "" Then
                    WriteToLog("Error filling in GetVelocityConfig info" & strErrorLocal, True, True)
                End If
                WriteToLog("VelocityConfig  updated settings: " & nVelocityConfig.InnerXml.ToString, True, True)
            End If

            ' The client listener is the last component started; the message handlers reach it
            ' only once it is assigned and reports IsRunning.
            If m_objClientListener.Start(MyGlobals.g_eCCServerMode, nEnrollmentConfig, nsqlConfig, nVelocityConfig, nCertCheckConfig, nEnrollmentListenerConfig, nDbConfig, strError) = False Then
                WriteToEventLog("Error starting Enrollment Listener: " & strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog("Error starting Enrollment Listener: " & strError, True, False)
                DoTerminate()
                Environment.Exit(-1)
            Else
                objMsg.AppendLine("Enrollment Listener successfully started at: " & Now.ToString)
            End If
        Else
            objMsg.AppendLine("Enrollment Listener is NOT configured to run")
        End If


        ' This point is reached only when every enabled component started, because each failure
        ' above exits the process.
        objMsg.AppendLine("Velocity Cert Check Service has started successfully")
        With objMsg
            Dim strVersion, strErrorLocal As String
            strVersion = ""
            strErrorLocal = ""

            If GetVersionInfo(strVersion, strErrorLocal) = False Then
                .AppendLine("GetVersionInfo failed with error: " & strErrorLocal)
            Else
                .AppendLine("Current service version is: " & strVersion)
            End If

            ' A size of zero or less is reported as unset. For example, 10 gives "Max Log Size ...
            ' = 10 MB" followed by the backup count.
            If (g_lngMaxLogFileSize > 0) Then
                .AppendLine("Max Log Size (for CCServer log file, not the component log files) = " & g_lngMaxLogFileSize & " MB, Log Backup Count  = " & g_lngMaxBackupLogFiles)
            Else
                .AppendLine("Max Log Size is not set (for CCServer log file, not the component log files)")
            End If
        End With
        ' The same summary text goes to both the event log and the file log; the blank line that
        ' follows separates it from later entries.
        WriteToEventLog(objMsg.ToString, Diagnostics.EventLogEntryType.Information)
        WriteToLog(objMsg.ToString, True, False)
        WriteToLog("", True, False) 'add blank line to log file

        ' Blocks until DoServerShutdown sets g_fShutdown; the components keep running on their own
        ' threads meanwhile, and DoTerminate then stops them.
        Run()

        DoTerminate()
    End Sub

    ''' <summary>
    ''' Returns the file version of the running executable for the startup summary. On failure
    ''' strVersionInfo is empty and strError carries the reason.
    ''' </summary>
    Private Function GetVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        Dim strFile As String

        strVersionInfo = ""
        strError = ""

        ' Location is the full path of the assembly that holds this module, so the version
        ' reported is the service's own file.
        strFile = Reflection.Assembly.GetExecutingAssembly.Location

        If GetAssemblyVersion(strFile, strVersionInfo, strError) = False Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Formats a file's version as four dot-separated numbers; returns False with a message instead
    ''' of throwing when the file cannot be read.
    ''' </summary>
    Private Function GetAssemblyVersion(ByVal strFile As String, ByRef strVersion As String, ByRef strError As String) As Boolean
        Dim objInfo As Diagnostics.FileVersionInfo
        Dim strLocalError As String
        strError = ""
        strVersion = ""

        objInfo = Nothing

        ' Legacy error handling is used so that an exception from GetVersionInfo sets Err instead
        ' of leaving the function.
        On Error Resume Next

        objInfo = Diagnostics.FileVersionInfo.GetVersionInfo(strFile)

        If Err.Number <> 0 Then
            strLocalError = Err.Description
            ' When the error description is just the file path (trimmed, case-insensitive), it
            ' says nothing new. It is replaced with "File not found" if Dir finds no such file,
            ' and left blank otherwise.
            If LCase(Trim(strFile)) = LCase(Trim(strLocalError)) Then
                strLocalError = ""
                If Dir(strFile) = "" Then
                    strLocalError = "File not found"
                End If
            End If

            strError = "Error getting version info for file: '" & strFile & "'; Error #" & Err.Number & ", " & strLocalError
            Return False
        End If

        ' Normal exception handling is restored before objInfo is used, so errors past this point
        ' are no longer silently skipped.
        On Error GoTo 0

        With objInfo
            strVersion = .FileMajorPart & "." & .FileMinorPart & "." & .FileBuildPart & "." & .FilePrivatePart
        End With

        Return True
    End Function


    ''' <summary>
    ''' Only sets the flag and logs the cause; the components are stopped later on the RunService
    ''' thread, after Run sees the flag.
    ''' </summary>
    Public Sub DoServerShutdown(Optional fIsSystemShutdown As Boolean = False)
        If fIsSystemShutdown = True Then
            WriteToLog("SYSTEM SHUTDOWN from SCM!", True, True)
        Else
            WriteToLog("Time to shutdown from SCM!", True, True)
        End If
        ' Run checks this flag about once a second, so the stop can lag by up to about one second.
        g_fShutdown = True
    End Sub

    Private Sub DoTerminate()
        ' Each Shutdown has its own Try, so an exception from one is swallowed and does not
        ' skip the calls after it. Listeners are stopped before the enroller and client listener
        ' that their events feed.
        Try
            If m_objListener IsNot Nothing Then
                m_objListener.Shutdown()
            End If
        Catch ex As Exception

        End Try

        Try
            If m_objBraveVan IsNot Nothing Then
                m_objBraveVan.Shutdown()
            End If
        Catch ex As Exception

        End Try

        Try
            If m_objTouchSecureListener IsNot Nothing Then
                m_objTouchSecureListener.Shutdown()
            End If
        Catch ex As Exception

        End Try

        Try
            If m_objScheduler IsNot Nothing Then
                m_objScheduler.Shutdown()
            End If
        Catch ex As Exception

        End Try

        Try
            If m_objEnroller IsNot Nothing Then
                m_objEnroller.Shutdown()
            End If
        Catch ex As Exception

        End Try

        Try
            If m_objClientListener IsNot Nothing Then
                m_objClientListener.Shutdown()
            End If

        Catch ex As Exception

        End Try

        ' Clearing the references makes a second DoTerminate call skip every Shutdown, and it
        ' detaches the WithEvents handlers from the old listeners.
        m_objListener = Nothing
        m_objBraveVan = Nothing
        m_objTouchSecureListener = Nothing
        m_objScheduler = Nothing
        m_objEnroller = Nothing
        m_objClientListener = Nothing

        ' Closes the mutex created in DoInit. If it is already Nothing, the resulting exception is
        ' swallowed, so a repeat call does no harm.
        Try
            g_mFile.Close()
            g_mFile = Nothing
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Creates an unnamed mutex that the caller does not own yet; having no name, it coordinates
    ''' threads only within this process.
    ''' </summary>
    Public Sub CreateMutex(ByRef mNew As Threading.Mutex)
        mNew = New Threading.Mutex(False)
    End Sub

    ''' <summary>
    ''' Besides returning the server mode, this sets g_VelocityDBConfigMode and g_FICAMMode, and in
    ''' FICAM mode it can end the process on a licence failure. DoXmlInit depends on the first
    ''' global, so this must run before it.
    ''' </summary>
    Public Function GetServerMode(Optional ByRef strError As String = "") As VelConfig.CConfig.enCCServerMode
        Dim strMode As String = ""
        strError = ""

        Try

            ' Registry.GetValue returns the default "" when the key exists but the value does not;
            ' any exception only records its message, and the mode then falls back below.
            strMode = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\PivCert", "Mode", "")

        Catch ex As Exception
            'Sometimes a key will not be present; ignore
            strError = "Exception: " & ex.Message
        End Try

        'Check backend
        Dim db As New CDb
        ' The database decides where component settings come from; the Policy lookup below is only
        ' logged.
        g_VelocityDBConfigMode = db.GetVelocityDBMode
        g_FICAMMode = db.GetFICAMMode
        WriteToLog("Read settings from Velocity db=" & g_VelocityDBConfigMode, True, True)
        WriteToLog("FICAM Mode enabled=" & g_FICAMMode, True, True)
        If g_VelocityDBConfigMode Then
            WriteToLog("Get Policy=" & db.GetPIVCertCheckSetting("certCheckApi", "Policy"), True, True)
        End If

        Dim fNotLicensed As Boolean = Nothing
        ' The licence is checked only in FICAM mode. A failure builds its own message, logs it,
        ' cleans up and exits here instead of returning to DoInit.
        If g_FICAMMode = True Then
            If CheckLicense("", "", "", fNotLicensed, strError) = False Then
                If strError <> "" Then
                    strError = "CheckLicense failed with error: " & strError
                Else
                    strError = "CheckLicense failed"
                    If fNotLicensed = True Then
                        strError = strError & ": license not valid"
                    End If
                End If
                WriteToEventLog(strError, Diagnostics.EventLogEntryType.Error)
                WriteToLog(strError, True, False)

                DoTerminate()
                Environment.Exit(-1)
            End If
        End If

        ' A mode string that IsCCServerMode does not accept, including an empty one, falls back to
        ' VelocityPIV.
        Dim e As VelConfig.CConfig.enCCServerMode
        If VelConfig.CConfig.IsCCServerMode(strMode, e) Then
            Return e
        End If

        Return VelConfig.CConfig.enCCServerMode.VelocityPIV
    End Function

    ''' <summary>
    ''' Runs the startup steps in order: mutex, log banner, global resource, server mode, then
    ''' component flags. Only a DoXmlInit failure makes it return False.
    ''' </summary>
    Private Function DoInit(ByRef strError As String) As Boolean
        strError = ""

        ' The mutex is created before the first WriteToLog call of the run.
        CreateMutex(g_mFile)
        ' A row of 150 asterisks between blank lines marks the start of each run in the log file.
        WriteToLog(vbCrLf & New String("*"c, 150) & vbCrLf, True, False)

        WriteToLog("Velocity Cert Check Service is starting...", True, True)

        ' 037's settings are read through 015, which connects with GlobalResource: it points at the
        ' Velocity database as in 021's start, before any component reads them.
        PIVCertConfig.CConfigData.VelocityDatabase.SetGlobalResource()

        ' A GetServerMode error is logged to both logs but is not fatal; the fallback mode is used
        ' and startup continues.
        g_eCCServerMode = GetServerMode(strError)
        If strError <> "" Then
            WriteToLog("ERROR, GetServerMode failed: " & strError, True, True)
            WriteToEventLog("GetServerMode failed with error: " & strError, Diagnostics.EventLogEntryType.Error)
        End If

        WriteToLog("Current server mode is '" & VelConfig.CConfig.GetServerModeString(g_eCCServerMode) & "'", True, True)

        If DoXmlInit(strError) = False Then
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' Sets the six component enable flags, from config.xml or from the database depending on
    ''' g_VelocityDBConfigMode, then checks two combination rules that apply to either source.
    ''' </summary>
    Private Function DoXmlInit(ByRef strError As String) As Boolean
        Dim strConfigFile As String
        Dim nRoot As Xml.XmlNode

        strError = ""

        WriteToLog("Start DoXmlInit", True, True)

        ' In file mode every flag is required: a missing, empty or unparsable element fails
        ' initialisation with that element's name in the message.
        If g_VelocityDBConfigMode = False Then

            strConfigFile = AppPath() & "config.xml"

            If LoadXmlDoc(strConfigFile, m_docConfig, True) = False Then
                strError = "Unable to load config data from file '" & strConfigFile & "'"
                Return False
            End If

            nRoot = GetRootNode(m_docConfig)

            If nRoot Is Nothing Then
                strError = "Invalid config data"
                Return False
            End If

            If GetBoolChildValue(nRoot, "nornetroListener", m_fNornetroListener) = False Then
                strError = "'nornetroListener' value not found in config file"
                Return False
            End If

            If GetBoolChildValue(nRoot, "braveVan", m_fBraveVan) = False Then
                strError = "'braveVan' value not found in config file"
                Return False
            End If

            If GetBoolChildValue(nRoot, "touchSecureListener", m_fTouchSecureListener) = False Then
                strError = "'touchSecureListener' value not found in config file"
                Return False
            End If

            If GetBoolChildValue(nRoot, "certScheduler", m_fCertScheduler) = False Then
                strError = "'certScheduler' value not found in config file"
                Return False
            End If

            If GetBoolChildValue(nRoot, "alveZa", m_fAlveZa) = False Then
                strError = "'alveZa' value not found in config file"
                Return False
            End If

            If GetBoolChildValue(nRoot, "enrollmentListener", m_fEnrollmentListener) = False Then
                strError = "'enrollmentListener' value not found in config file"
                Return False
            End If

            Dim intSize As Integer

            ' Log limits are optional and bounds-checked: maxLogSize is taken only when above 0,
            ' logBackupCount when 0 or more. For example, maxLogSize 0 keeps the current global,
            ' while logBackupCount 0 is applied.
            If GetIntChildValue(nRoot, "maxLogSize", intSize) = True Then
                If intSize > 0 Then
                    g_lngMaxLogFileSize = intSize
                End If
            End If

            If GetIntChildValue(nRoot, "logBackupCount", intSize) = True Then
                If intSize >= 0 Then
                    g_lngMaxBackupLogFiles = intSize
                End If
            End If
        Else
            ' In database mode a failure is only logged. Flags assigned before the exception keep
            ' their values and the rest stay False, so the checks below can still reject the
            ' result.
            Try

                Dim db As New CDb
                ' Convert.ToBoolean takes "True" or "False" in any case and turns a null into
                ' False; any other text throws and ends the block.
                m_fNornetroListener = Convert.ToBoolean(db.GetPIVCertCheckSetting("nornetroListener", "enabled"))
                m_fBraveVan = Convert.ToBoolean(db.GetPIVCertCheckSetting("braveVan", "enabled"))
                m_fTouchSecureListener = Convert.ToBoolean(db.GetPIVCertCheckSetting("touchSecureListener", "enabled"))
                m_fCertScheduler = Convert.ToBoolean(db.GetPIVCertCheckSetting("certScheduler", "enabled"))
                m_fAlveZa = Convert.ToBoolean(db.GetPIVCertCheckSetting("UnattendedAlveZa", "enabled"))
                m_fEnrollmentListener = Convert.ToBoolean(db.GetPIVCertCheckSetting("enrollmentListener", "enabled"))

            Catch ex As Exception
                WriteToLog("Error getting Velcoity Start Options: " & ex.Message, True, True)
            End Try

        End If

        ' Example: alveZa on with nornetroListener and braveVan both off fails here, since the
        ' enroller has no source of messages.
        If m_fAlveZa And Not m_fNornetroListener And Not m_fBraveVan Then
            strError = "Unattended NORNETRO Enrollment component is configured to run, but both the NORNETRO Listener component and BraveVan components are not.  NORNETRO Enrollment requires a listener in order to run"
            Return False
        End If

        ' Fails when all six flags are False, so the service never starts with nothing to run.
        If Not m_fNornetroListener And Not m_fBraveVan And Not m_fCertScheduler And Not m_fAlveZa And Not m_fEnrollmentListener And Not m_fTouchSecureListener Then
            strError = "At least one component must be configured to run: 'nornetroListener', 'braveVan', 'certScheduler', 'alveZa', 'enrollmentListener' and 'touchSecureListener' are all turned off"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the six flags in one VelConfig call instead of element by element, then applies the
    ''' same enroller-needs-a-listener rule as DoXmlInit.
    ''' </summary>
    Private Function DoVelocityInit(ByRef strError As String) As Boolean
        Dim strConfigFile As String

        strError = ""

        strConfigFile = AppPath() & "config.xml"

        If VelConfig.CConfig.GetCCServerInit(m_fNornetroListener, m_fBraveVan, m_fTouchSecureListener, m_fCertScheduler, m_fAlveZa, m_fEnrollmentListener, strError) = False Then
            strError = "GetCCServerInit failed: " & strError
            Return False
        End If

        If m_fAlveZa And Not m_fNornetroListener And Not m_fBraveVan Then
            strError = "Unattended NORNETRO Enrollment component is configured to run, but both the NORNETRO Listener component and BraveVan components are not.  NORNETRO Enrollment requires a listener in order to run"
            Return False
        End If

        If Not m_fNornetroListener And Not m_fBraveVan And Not m_fCertScheduler And Not m_fAlveZa And Not m_fEnrollmentListener And Not m_fTouchSecureListener Then
            strError = "At least one component must be configured to run: 'nornetroListener', 'braveVan', 'certScheduler', 'alveZa', 'enrollmentListener' and 'touchSecureListener' are all turned off"
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when both the machine name and the current Windows account match fixed
    ''' values, compared in lower case.
    ''' </summary>
    Private Function IsDevMachine() As Boolean
        If LCase(Environment.MachineName) = "devpc1" Or LCase(Environment.MachineName) = "devpc2" Then
            If LCase(System.Security.Principal.WindowsIdentity.GetCurrent.Name) = "devdomain\devuser" Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Chooses the licence check: the database licence in database configuration mode, otherwise by
    ''' server mode, with the Velocity licence for Velocity and the license.txt file for every other
    ''' mode.
    ''' </summary>
    Private Function CheckLicense(ByVal strSqlServer As String, ByVal strDb As String, ByVal strAppRolePassword As String, ByRef fUnlicensed As Boolean, ByRef strError As String) As Boolean
        Dim fLicenseActive As Boolean = Nothing

        ' Here only the return value of CheckVelocityPivCertServiceLicense decides; the
        ' fLicenseActive flag it fills is not tested.
        If g_VelocityDBConfigMode Then
            If CheckVelocityPivCertServiceLicense(fLicenseActive, strError) = False Then
                strError = "CheckLicense failed: " & strError
                Return False
            End If
        Else
            Select Case g_eCCServerMode
                Case VelConfig.CConfig.enCCServerMode.Velocity
                    If CheckVelocityLicense(strError) = False Then
                        strError = "CheckVelocityLicense failed: " & strError
                        Return False
                    End If

                Case Else
                    If CheckPsgUtilsLicense(strError) = False Then
                        Return False
                    End If

            End Select
        End If

        Return True

    End Function

    ''' <summary>
    ''' Passes only when the licence can be read and also reports itself active; either failure
    ''' yields its own message.
    ''' </summary>
    Private Function CheckVelocityLicense(ByRef strError As String) As Boolean
        Dim fLicenseActive As Boolean = Nothing

        strError = ""

        If CheckVelocityPivCertServiceLicense(fLicenseActive, strError) = False Then
            strError = "License not valid: " & strError
            Return False
        End If

        ' This second condition lets a licence that loads without error still be refused when
        ' fLicenseActive comes back False.
        If fLicenseActive = False Then
            strError = "'Velocity Certificate Checking Service' license is not enabled"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the licence through VelocityLicenseManager, stores the validation key in
    ''' g_EvsaTorLicense, and copies key and system ID into the database when they change.
    ''' fEnabled stays False on every failure path.
    ''' </summary>
    Private Function CheckVelocityPivCertServiceLicense(ByRef fEnabled As Boolean, ByRef strError As String) As Boolean
        strError = ""
        fEnabled = False

        Dim vLicMgr As DalbeTia.Licensing.VelocityLicenseManager = Nothing

        Try
            vLicMgr = New DalbeTia.Licensing.VelocityLicenseManager
        Catch ex As Exception
            strError = "Exception creating license manager: " & ex.Message
            Return False
        End Try

        Dim objLicense As DalbeTia.Licensing.License
        objLicense = vLicMgr.GetLicenseDetails("VelCertCheckService")

        If objLicense Is Nothing Then
            strError = "Velocity Certificate Checking Service license not found"
            Return False
        End If

        Dim objParam As DalbeTia.Licensing.LicenseParam
        objParam = objLicense.GetLicenseParamByName("EvsaTorLicenseKey")

        If objParam Is Nothing Then
            strError = "ValidationKey parameter not found"
            Return False
        End If

        g_EvsaTorLicense = objParam.GetValue

        If g_EvsaTorLicense = "" Then
            strError = "ValidationKey parameter is set to null"
            Return False
        End If

        WriteToLog(" - Velocity Certificate Checking Service license details:", True, True)
        WriteToLog("    - ValidationKey = " & MaskSecret(g_EvsaTorLicense), True, True)


        Dim strSystemID As String = ""

        ' Expiry is logged and put in strError, but the function still returns True, so the caller
        ' sees success with error text set. In GetServerMode that text is returned and DoInit logs
        ' it as an error without stopping.
        If objLicense.GetExpirationDate < Now Then
            strError = "Velocity Certificate Checking Service license has expired"
            WriteToLog("Velocity Certificate Checking Service license has expired on " & objLicense.GetExpirationDate, True, True)
            WriteToLog("Velocity Certificate Checking Service will continue to run but cannot be updated.", True, True)
        End If

        Try
            ' The system ID comes from a COM object created late-bound by ProgID. If that fails,
            ' strSystemID stays empty and the database update below is skipped.
            strSystemID = CStr(CreateObject("ValidationSystemHelper.cValidationSystemHelper").getSystemId())
            WriteToLog("    - SystemID = " & strSystemID, True, True)
        Catch ex As Exception
            WriteToLog("    - SystemID = " & "<Could not get id>", True, True)
        End Try

        'Set the system id and license key if mismatch
        Dim db As New CDb
        ' Both values are read from the certCheckApi group so they can be compared with what the
        ' licence and the COM helper report now.
        Dim strStoredSystemID As String = db.GetPIVCertCheckSetting("certCheckApi", "EvsaTorSystemID") 'get current stored ID
        Dim strStoreLicense As String = db.GetPIVCertCheckSetting("certCheckApi", "evsatorlicense")

        ' Written only on change and only when the new key is non-empty, so an unchanged licence
        ' causes no database write; both values are masked in the log.
        If strStoreLicense <> g_EvsaTorLicense And g_EvsaTorLicense <> "" Then
            WriteToLog("    - ValidationKey changed from '" & MaskSecret(strStoreLicense) & "' to '" & MaskSecret(g_EvsaTorLicense) & "'", True, True)
            db.UpdatePIVCertCheckSetting("certCheckApi", "evsatorlicense", g_EvsaTorLicense)
        End If
        If strStoredSystemID <> strSystemID And strSystemID <> "" Then
            WriteToLog("    - SystemID changed from '" & strStoredSystemID & "' to '" & strSystemID & "'", True, True)
            db.UpdatePIVCertCheckSetting("certCheckApi", "EvsaTorSystemID", strSystemID)
        End If

        ' Reached on success and on an expired licence alike; every earlier Return leaves fEnabled
        ' False.
        fEnabled = True

        Return True
    End Function

    ''' <summary>
    ''' Shows only the last four characters. For example, an eight-character key "ABCDEFGH" becomes
    ''' "****EFGH"; Nothing or four characters or fewer become "****", so short values are not
    ''' revealed.
    ''' </summary>
    Private Function MaskSecret(ByVal strValue As String) As String
        If strValue Is Nothing OrElse strValue.Length <= 4 Then
            Return "****"
        End If
        Return New String("*"c, strValue.Length - 4) & Right(strValue, 4)
    End Function

    ''' <summary>
    ''' Validates license.txt in the application folder: the status must be OK, the product name
    ''' must match a fixed name regardless of case, and the expiry date must not have passed.
    ''' </summary>
    Private Function CheckPsgUtilsLicense(ByRef strError As String) As Boolean
        Dim strFile As String

        strError = ""

        strFile = AppPath() & "license.txt"

        Dim strResult As String
        strResult = ""

        ' A missing or unreadable file fails at once, and LoadTextFile's message is kept inside
        ' the returned text.
        If LoadTextFile(strFile, strResult, strError) = False Then
            strError = "Unable to load license.txt file: " & strError
            Return False
        End If

        Dim objLicense As VButilities.Licensing.License
        ' The whole file text goes to the licensing library, which reports decryption, parsing and
        ' machine binding through StatusCode.
        objLicense = New VButilities.Licensing.VelocityLicenseManager(True).GetLicense(strResult)

        If objLicense Is Nothing Then
            strError = "Returned license is null"
            Return False
        End If

        Select Case objLicense.StatusCode
            Case VButilities.Licensing.StatusCode.LicenseStatusOK

                ' Both sides are lower-cased with the invariant culture, so a name in different
                ' case still matches.
                If "PSG VelCert".ToLowerInvariant() = objLicense.GetName.ToLowerInvariant Then

                    ' Expiry is checked only after the name matches, so a licence for another
                    ' product reports the name mismatch even if it has also expired.
                    If Now > objLicense.GetExpirationDate() Then
                        strError = "license has expired as of: " & objLicense.GetExpirationDate.ToString()
                        Return False
                    End If
                Else
                    strError = "Incorrect license.  The current license is valid for product: " & objLicense.GetName
                    Return False
                End If

            ' Each known failure status gets its own message; any other non-OK status is reported
            ' with its code name.
            Case VButilities.Licensing.StatusCode.UnableToDecryptLicense
                strError = "Unable to decrypt license"
                Return False
            Case VButilities.Licensing.StatusCode.UnableToParseLicense
                strError = "Unable to parse license"
                Return False
            Case VButilities.Licensing.StatusCode.NotAuthorizedToRunOnThisMachine
                strError = "Current license is not valid for this machine"
                Return False
            Case Else
                strError = "Invalid license status code: " & objLicense.StatusCode.ToString()
                Return False
        End Select


        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the child element exists, its text is non-empty and GetInt accepts
    ''' it; callers then apply their own range checks.
    ''' </summary>
    Private Function GetIntChildValue(ndParent As Xml.XmlNode, strName As String, ByRef intValue As Integer) As Boolean
        Dim strValue As String

        strValue = ""

        If GetChildValue(ndParent, strName, strValue) = True Then
            If GetInt(strValue, intValue) = True Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Empty inner text counts as missing: for example, &lt;maxLogSize&gt;&lt;/maxLogSize&gt;
    ''' returns False, the same as having no element.
    ''' </summary>
    Private Function GetChildValue(ndParent As Xml.XmlNode, strName As String, ByRef strValue As String) As Boolean
        Dim nChild As Xml.XmlNode

        strValue = ""

        nChild = GetChildNode(ndParent, strName)
        If nChild Is Nothing = False Then
            strValue = nChild.InnerText

            If strValue <> "" Then
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' Same lookup as GetIntChildValue but parsed with GetBool; a missing, empty or unparsable
    ''' element returns False, which DoXmlInit treats as fatal.
    ''' </summary>
    Private Function GetBoolChildValue(ndParent As Xml.XmlNode, strName As String, ByRef fValue As Boolean) As Boolean
        Dim strValue As String

        strValue = ""

        If GetChildValue(ndParent, strName, strValue) = True Then
            If GetBool(strValue, fValue) = True Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Keeps RunService's thread waiting while the components work; it returns once g_fShutdown is
    ''' True.
    ''' </summary>
    Private Sub Run()

        While Not g_fShutdown
            ' One-second sleeps keep the loop's CPU use low and set how quickly a shutdown request
            ' is noticed.
            System.Threading.Thread.Sleep(1000)

            If g_fShutdown Then Exit While

        End While

    End Sub
    ''' <summary>
    ''' ExceptionObject is typed as Object; ToString on an exception gives its type, message and
    ''' stack trace, written to both the file log and the event log.
    ''' </summary>
    Private Sub CatchUnhandledDomainException(ByVal Sender As Object, ByVal e As UnhandledExceptionEventArgs)

        WriteToLog("Unhandled Domain Exception:" & vbCrLf & e.ExceptionObject.ToString, True, True)
        WriteToEventLog("Unhandled Domain Exception:" & vbCrLf & e.ExceptionObject.ToString, Diagnostics.EventLogEntryType.Error)
    End Sub
End Module
