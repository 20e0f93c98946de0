Imports System
Imports System.Threading
Imports System.Collections
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports VelConfig
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports AlveZa
Imports CertSdk
Imports TorriBex
Imports TorriBex.Messaging
Imports TorriBex.Messaging.RalleTix2
Imports TorriBex.Data.Certificates

Friend Class ServiceFunctions
    Public Event DalrivexTransactionMessage(ByVal strDalrivexIP As String, ByVal intDalrivexPort As Integer, ByVal strMsg As String)
    Dim WithEvents m_objCertServer As New RalleTix2TcpSingleServer
    Private m_docConfig As XmlDocument
    Private m_strDebugFile As String = ""
    Private m_strCertCheckDebugFile As String = ""
    Private m_strVelocityDb As String = ""
    Private m_strVelocitySqlServer As String = ""
    Private m_strVelocityAppRole As String = ""
    Private m_strVelocityAppRolePassword As String = ""
    Private m_strIPAddressString As String = ""
    Private m_arrOtherListenerThreads() As Thread = Nothing
    Public Sub RunService()

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CatchUnhandledDomainException

        Dim strError As String
        m_strDebugFile = "" ' Holds path of debug log file
        m_strCertCheckDebugFile = ""
        m_strVelocityDb = ""
        m_strVelocitySqlServer = ""
        m_strVelocityAppRole = ""
        m_strVelocityAppRolePassword = ""
        m_strIPAddressString = ""
        m_arrOtherListenerThreads = Nothing
        strError = ""
        ' Determine servers to connect to and socket ports
        If (Not DoInit(strError)) Then
            WriteToEventLog("DoInit failed with error: " & strError, EventLogEntryType.Error)
            DoTerminate()
            Dim objError As CInitInfo = New CInitInfo(False, "DoInit failed with error: " & strError)
            SetInitInfo(objError)
            Exit Sub
        Else
            StartServer()
            WaitForThreads()
            ' All threads have terminated so get out
            DoTerminate()
        End If

    End Sub

    Public Sub DoServerShutdown()


        ' Indicate to all threads that server is being shut down
        g_fShutdown = True
        Dim objClient As COtherListenerData
        ' Bring down main listener, this should unblock listening queue of platform listener
        ' The abort and terminate functions below should also trigger this but we just want to make
        ' sure everything is stopped 
        On Error Resume Next
        g_sckServer.Stop()
        m_objCertServer.Stop()
        g_mOtherIPs.WaitOne()
        If g_arrOtherListeners IsNot Nothing Then
            For Each objClient In g_arrOtherListeners
                If objClient.m_fListening Then
                    objClient.m_sckListener.Stop()
                    objClient.m_objCertListener.Stop()
                End If
            Next
        End If
        g_mOtherIPs.ReleaseMutex()
        On Error GoTo 0

    End Sub
    Private Sub DoTerminate()

        On Error Resume Next
        m_objCertServer.Stop()
        g_mThreadCount.Close()
        g_mThreadCount = Nothing
        g_mFile.Close()
        g_mFile = Nothing
        g_mCertCheckFile.Close()
        g_mCertCheckFile = Nothing
        g_mCertStatus.Close()
        g_mCertStatus = Nothing
        g_mOtherIPs.Close()
        g_mOtherIPs = Nothing

    End Sub
    Public Sub WaitForThreads()

        Dim lngThreadCount As Long
        ' Sleep until all threads are done
        Do
            lngThreadCount = g_lngThreadCount
            If (lngThreadCount <= 0) Then
                ' No client threads are still active, get outta here
                Exit Do
            Else
                Thread.Sleep(100) ' Sleep briefly then check again
            End If
        Loop

    End Sub
    Public Shared Sub CreateMutex(ByRef mNew As Threading.Mutex)

        mNew = New Threading.Mutex(False)

    End Sub

    ' Performs all the service initialization functions
    ' Returns TRUE if all init tasks completed successfully, FALSE otherwise
    Private Function DoInit(ByRef strError As String) As Boolean

        strError = ""

        ' Create all global mutexes
        CreateMutex(g_mThreadCount)
        CreateMutex(g_mFile)
        CreateMutex(g_mCertCheckFile)
        CreateMutex(g_mCertStatus)
        CreateMutex(g_mOtherIPs)

        ' ********************************************************************************************************************
        ' Create base config document, we do this so that we can research the root node to see if our config data is good
        ' Note that this will result in a complet copy of our config data for now but that is what we want as the config
        ' may change from the interval we want to check it to the time we actually do check it.  By getting a complete snap
        ' shot of it then we can look at it without worrying about it being changed (well we have to worry about it being
        ' saved but hey, those programmers gotta live dangerously)
        m_docConfig = New XmlDocument
        Dim ndRoot, nd As XmlNode
        ndRoot = m_docConfig.CreateElement("config") ' Create temp app's config root node
        m_docConfig.AppendChild(ndRoot) ' Put new root node into our new config doc

        ' Get this app's config data
        ' Are we gonna run off of xml config files or database config tables?
        If (g_eCCServerMode = VelConfig.CConfig.enCCServerMode.smVelocity) Then
            ' *************************************************************************************************************
            ' Running from VELOCITY database

            ' Fetch latest BraveVan app config values
            If (Not VelConfig.CConfig.GetBraveVanConfig(g_ndConfigRoot, strError)) Then
                strError = "GetBraveVanConfig failed: " & strError
                Return False
            End If
            ' Copy latest config data into temp config root node
            For Each nd In g_ndConfigRoot.ChildNodes
                ndRoot.AppendChild(m_docConfig.ImportNode(nd, True))
            Next

            ' Fetch latest Velocity app config values
            If (Not VelConfig.CConfig.GetVelocityConfig(g_ndVelocityConfigRoot, strError)) Then
                strError = "GetVelocityConfig failed: " & strError
                Return False
            End If
            ' Copy latest Velocity config data into temp config root node
            Dim ndVelocityRoot As XmlNode = m_docConfig.CreateElement("velocityConfig") ' Create temp app's Velocity config root node
            ndRoot.AppendChild(ndVelocityRoot) ' Put new root node into our new config doc
            For Each nd In g_ndVelocityConfigRoot.ChildNodes
                ndVelocityRoot.AppendChild(m_docConfig.ImportNode(nd, True))
            Next


            ' Fetch latest CertCheck app config values
            If (Not VelConfig.CConfig.GetCertCheckConfig(g_ndCertCheckConfigRoot, strError)) Then
                strError = "GetCertCheckConfig failed: " & strError
                Return False
            End If
            ' Copy latest config data into temp config root node
            For Each nd In g_ndCertCheckConfigRoot.ChildNodes
                ndRoot.AppendChild(m_docConfig.ImportNode(nd, True))
            Next

        Else
            ' ************************************************************************************************************
            ' Running from XML config files

            ' Note that when running from XML config files, the XML config files are read and their data placed into
            ' g_ndConfigRoot, g_ndVelocityConfigRoot and g_ndCertCheckConfigRoot in ListenerService.vb RunService sub

            ' Get app config values for this instance
            If (g_ndConfigRoot Is Nothing) Then
                strError = "app config root data not set"
                Return False
            End If
            ' Copy latest config data into temp config root node
            For Each nd In g_ndConfigRoot.ChildNodes
                ndRoot.AppendChild(m_docConfig.ImportNode(nd, True))
            Next

            ' Get Velocity config values for this instance
            If (g_ndVelocityConfigRoot Is Nothing) Then
                strError = "Velocity config root data not set"
                Return False
            End If
            ' Copy latest Velocity config data into temp config root node
            Dim ndVelocityRoot As XmlNode = m_docConfig.CreateElement("velocityConfig") ' Create temp app's Velocity config root node
            ndRoot.AppendChild(ndVelocityRoot) ' Put new root node into our new config doc
            For Each nd In g_ndVelocityConfigRoot.ChildNodes
                ndVelocityRoot.AppendChild(m_docConfig.ImportNode(nd, True))
            Next

            ' Get CertCheck config values for this instance
            If (g_ndCertCheckConfigRoot Is Nothing) Then
                strError = "CertCheck config root data not set"
                Return False
            End If
            ' Copy latest config data into temp config root node
            For Each nd In g_ndCertCheckConfigRoot.ChildNodes
                ndRoot.AppendChild(m_docConfig.ImportNode(nd, True))
            Next

        End If

        nd = ndRoot.SelectSingleNode("debugFilePath")
        If IsNothing(nd) = False Then
            ' Get the valid path specified in nd
            Dim strDebugPath As String

            strDebugPath = GetValidPathString(nd.InnerText)
            If (strDebugPath <> "") Then
                ' Log files are there, set full path file name
                m_strDebugFile = strDebugPath & "BraveVanLog.txt"
                m_strCertCheckDebugFile = strDebugPath & "DalrivexCertCheckLog.txt"

            End If

        End If
        ' Set a default log file name to app path if no path given in config file
        If (m_strDebugFile = "") Then
            m_strDebugFile = AppPath() & "BraveVanLog.txt"
            m_strCertCheckDebugFile = AppPath() & "DalrivexCertCheckLog.txt"

        End If

        Dim strErr As String = ""

        ' ************************************************************************************************************************
        ' Determine if we have a valid debug log file
        ' Create a temp log file handle just to make sure everything is copasetic with the passed in txt file
        Dim sw As StreamWriter
        On Error Resume Next
        sw = New StreamWriter(m_strDebugFile, True)
        sw.Close()
        If (Err.Number <> 0) Then
            strErr = "Error creating log file '" & m_strDebugFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0
        If (strErr <> "") Then
            ' Error encountered so file path info cannot be trusted
            m_strDebugFile = ""
            ' Write a warning to the event log
            WriteToEventLog(strErr, EventLogEntryType.Error)
        End If

        strErr = ""
        ' Create a temp log file handle just to make sure everything is copasetic with the passed in txt file
        On Error Resume Next
        sw = New StreamWriter(m_strCertCheckDebugFile, True)
        sw.Close()
        If (Err.Number <> 0) Then
            strErr = "Error creating CertCheck log file '" & m_strCertCheckDebugFile & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0
        If (strErr <> "") Then
            ' Error encountered so file path info cannot be trusted
            m_strCertCheckDebugFile = ""
            ' Write a warning to the event log
            WriteToEventLog(strErr, EventLogEntryType.Error)
        End If

        ' Load config settings 
        If (Not LoadRequiredConfig(m_docConfig, strError)) Then
            strError = "LoadRequiredConfig failed with error: " & strError
            Return False
        End If


        Return True ' All done
    End Function
    Private Function LoadRequiredConfig(ByVal doc As XmlDocument, ByRef strError As String) As Boolean

        strError = ""
        Dim objVelocityDb As CDb = New CDb
        Dim fVelocityMode As Boolean = objVelocityDb.GetVelocityDBMode()

        Dim ndRoot As XmlNode = GetRootNode(doc)
        ' Listener IP
        Dim ndTemp As XmlNode
        Dim strTemp As String
        Dim f As Boolean

        g_fListenAllIPs = False
        If (fVelocityMode) Then
            ' Get value from database
            g_fListenAllIPs = CBool(objVelocityDb.GetPIVCertCheckSetting("braveVan", "listenAllIps"))
        Else
            ndTemp = ndRoot.SelectSingleNode("listenAllIps")
            If (Not ndTemp Is Nothing) Then
                If (GetBool(ndTemp.InnerText, f)) Then
                    g_fListenAllIPs = f
                End If
            End If
        End If

        If (fVelocityMode) Then
            ' Get listen ip setting from database
            g_strIP = objVelocityDb.GetPIVCertCheckSetting("braveVan", "ip")
        Else
            ndTemp = ndRoot.SelectSingleNode("ip")
            If (Not ndTemp Is Nothing) Then
                g_strIP = ndTemp.InnerText
            End If
        End If
        If (g_strIP = "") Then
            strError = "'ip' value not loaded from " & IIf(fVelocityMode = True, "database", "config file")
            If (g_fListenAllIPs = False) Then
                Return False
            Else
                ' Get list of all local IPs and then set g_strIP to the first one and g_arrOtherIPs to all others
                ' First, get all IP addresses
                Dim arrOtherIPs() As IPAddress = Nothing
                Dim strMyError As String = ""
                If (Not GetOtherLocalIPs("", arrOtherIPs, strMyError)) Then
                    strError = strError & "; GetOtherLocalIPs failed with error: " & strMyError
                    Return False
                End If
                If (arrOtherIPs Is Nothing) Then
                    strError = strError & "; no other IPs found"
                    Return False
                Else
                    g_strIP = arrOtherIPs(0).ToString()
                    If arrOtherIPs.Length = 1 Then
                        arrOtherIPs = Nothing
                    Else
                        Dim iIndex As Integer
                        Dim arrOthers(UBound(arrOtherIPs) - 1) As IPAddress
                        For iIndex = 1 To arrOtherIPs.Length - 1
                            arrOthers(iIndex - 1) = arrOtherIPs(iIndex)
                        Next
                        arrOtherIPs = arrOthers
                        arrOthers = Nothing
                    End If
                    g_arrOtherIPs = arrOtherIPs

                End If
            End If
        Else
            If (g_fListenAllIPs = True) Then
                Dim arrOtherIPs() As IPAddress
                Dim strMyError As String
                arrOtherIPs = Nothing
                strMyError = ""
                If (Not GetOtherLocalIPs(g_strIP, arrOtherIPs, strMyError)) Then
                    strError = strError & "; GetOtherLocalIPs failed with error: " & strMyError
                    Return False
                Else
                    ' If not other ips available then don't worry just set g_arrOtherIPs to Nothing
                    If (arrOtherIPs Is Nothing) Then
                        g_arrOtherIPs = Nothing
                    Else
                        g_arrOtherIPs = arrOtherIPs
                    End If
                End If

            End If
        End If

        ' Listener Port
        Dim fFound As Boolean = False
        If (fVelocityMode) Then
            ' Get value from database
            g_intPort = CInt(objVelocityDb.GetPIVCertCheckSetting("braveVan", "port"))
            fFound = If(g_intPort > 0, True, False)
        Else
            ndTemp = ndRoot.SelectSingleNode("port")
            If (Not ndTemp Is Nothing) Then
                If (GetInt(ndTemp.InnerText, g_intPort)) Then
                    fFound = True
                End If
            End If
        End If
        If (Not fFound) Then
            strError = "'port' value not loaded from " & IIf(fVelocityMode = True, "database", "config file")
            Return False
        End If

        ' Listener Cert Check Port
        fFound = False
        If (fVelocityMode) Then
            ' Get value from database
            g_intCertCheckPort = CInt(objVelocityDb.GetPIVCertCheckSetting("braveVan", "certCheckPort"))
            fFound = If(g_intCertCheckPort > 0, True, False)
        Else
            ndTemp = ndRoot.SelectSingleNode("certCheckPort")
            If (Not ndTemp Is Nothing) Then
                If (GetInt(ndTemp.InnerText, g_intCertCheckPort)) Then
                    fFound = True
                End If
            End If
        End If
        If (Not fFound) Then
            strError = "'certCheckPort' value not loaded from " & IIf(fVelocityMode = True, "database", "config file")
            Return False
        End If
        If (g_intCertCheckPort = g_intPort) Then
            strError = "'port' value and 'certCheckPort' values cannot be the same"
            Return False
        End If

        ' velocityConfig
        If (Not fVelocityMode) Then
            Dim ndVel As XmlNode
            ndVel = ndRoot.SelectSingleNode("velocityConfig")
            If (ndVel Is Nothing) Then
                strError = "'velocityConfig' data not found in config file"
                Return False
            End If
            AlveZa.CConfig.LoadVelocityDbConfig(ndVel, _
                                 m_strVelocityDb, _
                                 m_strVelocitySqlServer, _
                                 m_strVelocityAppRole, _
                                 m_strVelocityAppRolePassword, _
                                 strError)
            If (strError <> "") Then
                strError = "LoadVelocityDbConfig failed with error: " & strError
                Return False
            End If
            If (m_strVelocityDb = "") Then
                m_strVelocityDb = "Velocity" ' Set default value
            End If
            If (m_strVelocitySqlServer = "") Then
                ' This is a required field and thus must have a value in the config file
                strError = "Velocity 'sqlServer' value not found"
                Return False
            End If
        End If

        ' certValidatorPath
        ' Default
        g_strCertValidatorAssemblyPath = ""
        If (Not fVelocityMode) Then
            ' Override with config file if it is present
            ndTemp = ndRoot.SelectSingleNode("certValidatorPath")
            If (Not ndTemp Is Nothing) Then
                strTemp = ndTemp.InnerText
                strTemp = GetValidPathString(strTemp)
                If (strTemp <> "") Then
                    g_strCertValidatorAssemblyPath = strTemp
                End If
            End If
        End If
        ' See if default value shall be used
        If (g_strCertValidatorAssemblyPath = "") Then
            g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"
        End If

        ' Are we using corestreet or evsator to validate certs?
        ' certCheckApi
        If Not fVelocityMode Then
            ndTemp = ndRoot.SelectSingleNode("certCheckApi")
            If (ndTemp Is Nothing) Then
                strError = "'certCheckApi' value not found; must be one of either 'corestreet' or 'evsator'"
                Return False
            Else
                Select Case LCase(ndTemp.InnerText)
                    Case "corestreet"
                        g_eCheckCertApi = enCheckCertApi.cmCorestreet
                    Case "evsator"
                        g_eCheckCertApi = enCheckCertApi.cmEvsator
                    Case Else
                        strError = "Unrecognized value found for 'certCheckApi'; must be one of either 'corestreet' or 'evsator'"
                        Return False
                End Select

            End If

        Else
            ' Database values are zero based, enum values are one based
            Dim eType As enCheckCertApi = CType(CInt(objVelocityDb.GetPIVCertCheckSetting("certCheckApi", "certCheckApi")) + 1, enCheckCertApi)
            g_eCheckCertApi = eType
        End If

        ' If using evsator determine if it is scvp or ocsp type
        ' Then get license numbers (if needed)
        If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
            ' certCheckType
            If Not fVelocityMode Then
                ndTemp = ndRoot.SelectSingleNode("certCheckType")
                If (ndTemp Is Nothing) Then
                    strError = "'certCheckType' value not found; must be one of either 'ocsp' or 'scvp'"
                    Return False
                Else
                    Select Case LCase(ndTemp.InnerText)
                        Case "ocsp"
                            g_eCheckCertType = enCheckCertType.ctOcsp
                        Case "scvp"
                            g_eCheckCertType = enCheckCertType.ctScvp
                        Case Else
                            strError = "Unrecognized value found for 'certCheckType'; must be one of either 'ocsp' or 'scvp'"
                            Return False
                    End Select

                End If
            Else
                Dim eType As enCheckCertType = CType(CInt(objVelocityDb.GetPIVCertCheckSetting("certCheckApi", "certCheckType")) + 1, enCheckCertType)
                g_eCheckCertType = eType
            End If

            ' certCheckTimeout
            Dim intTimeout As Integer
            If Not fVelocityMode Then
                ndTemp = ndRoot.SelectSingleNode("certCheckTimeout")
                If (Not ndTemp Is Nothing) Then
                    If (GetInt(ndTemp.InnerText, intTimeout)) Then
                        If (intTimeout > 0) Then
                            g_intEvsatorTimeout = intTimeout
                        End If
                    End If
                End If
            Else
                g_intEvsatorTimeout = CInt(objVelocityDb.GetPIVCertCheckSetting("certCheckApi", "certCheckTimeout"))
            End If

            ' If we are using the evsator api then we need to grab the SystemId number prior to checking the license key
            If (Not CEvsaTor.GetEvsatorSystemId(GetCertValidatorFile(), g_strEvsatorSystemId, strError)) Then
                strError = "GetEvsatorSystemId failed: " & strError
                Return False
            End If

            ' evsatorLicense
            If (Not fVelocityMode) Then
                ndTemp = ndRoot.SelectSingleNode("evsatorLicense")
                If (ndTemp Is Nothing) Then
                    ' Return Error as license value was not found
                    strError = "'evsatorLicense' value not found; current API system id is: " & g_strEvsatorSystemId
                    Return False
                Else
                    g_strEvsatorLicense = ndTemp.InnerText
                    If g_strEvsatorLicense = "" Then
                        ' Return Error as license number found but it is invalid
                        strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                        Return False
                    End If
                End If
            Else
                g_strEvsatorLicense = objVelocityDb.GetPIVCertCheckSetting("certCheckApi", "evsatorLicense")
                If g_strEvsatorLicense = "" Or g_strEvsatorSystemId = "" Then
                    ' Return Error as license number found but it is invalid
                    strError = "invalid value: 'evsatorLicense' is: " & g_strEvsatorLicense & "; current API system id is: " & g_strEvsatorSystemId
                    Return False
                End If
            End If

            ' Get all evsator server url values, need to check as we get them to see if they qualify as valid http(s) url values
            Dim strScvpUrl, strOcspUrls As String
            strScvpUrl = ""
            strOcspUrls = ""

            ' evsatorScvpUrl
            If Not fVelocityMode Then
                ndTemp = ndRoot.SelectSingleNode("evsatorScvpUrl")
                If (Not ndTemp Is Nothing) Then
                    strScvpUrl = ndTemp.InnerText
                End If
                ndTemp = ndRoot.SelectSingleNode("evsatorOcspUrls")
                If (Not ndTemp Is Nothing) Then
                    strOcspUrls = ndTemp.InnerText
                End If
            Else
                strScvpUrl = objVelocityDb.GetPIVCertCheckSetting("certCheckApi", "evsatorScvpUrl")
                strOcspUrls = objVelocityDb.GetPIVCertCheckSetting("certCheckApi", "evsatorOcspUrls")
            End If

            ' Validate evsator api url info for currently set cert check api type
            If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
                If (g_eCheckCertType = enCheckCertType.ctScvp) Then
                    If (IsHttpUrl(strScvpUrl)) Then
                        g_strEvsatorScvpUrl = strScvpUrl
                    End If
                    If (g_strEvsatorScvpUrl = "") Then
                        strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"
                        If (strScvpUrl <> "") Then
                            strError = strError & "; (value '" & strScvpUrl & "' is not in a recognized http/https format)"
                        End If
                        Return False
                    End If
                ElseIf (g_eCheckCertType = enCheckCertType.ctOcsp) Then
                    If (strOcspUrls <> "") Then
                        ' We expect a "|" delimited list of url strings, only save ones that are valid http(s) strings
                        Dim arrOcspUrls() As String
                        arrOcspUrls = Split(strOcspUrls, "|")
                        Dim iIndex As Integer
                        Dim coll As Collection
                        coll = New Collection
                        For iIndex = 0 To UBound(arrOcspUrls)
                            If (IsHttpUrl(arrOcspUrls(iIndex))) Then
                                coll.Add(arrOcspUrls(iIndex))
                            End If
                        Next
                        If coll.Count > 0 Then
                            ReDim g_arrEvsatorOcspUrls(coll.Count - 1)
                            For iIndex = 1 To coll.Count
                                g_arrEvsatorOcspUrls(iIndex - 1) = CStr(coll.Item(iIndex))
                            Next
                        End If
                    End If
                    If (g_arrEvsatorOcspUrls Is Nothing) Then
                        strError = "'evsatorOcspUrls' value not loaded for Evsator ocsp mode; | delimited url string expected"
                        Return False
                    End If
                End If
            End If

        End If

        ' Clean up
        ndTemp = Nothing
        ndRoot = Nothing

        ' All done
        Return True

    End Function

    Private Function GetOtherLocalIPs(ByVal strCurrentIP As String, _
                                      ByRef arrOtherIPs() As IPAddress, _
                                      ByRef strError As String) As Boolean

        strError = ""
        arrOtherIPs = Nothing
        If (strCurrentIP <> "") Then
            If (Not IsIPAddress(strCurrentIP)) Then
                strError = "Current IP '" & strCurrentIP & "' must be an integer ip address"
                Return False
            End If
        End If
        Dim arrIPs() As IPAddress
        arrIPs = Nothing

        ' Get ipv4 addresses
        Dim fNoValidAddressFound As Boolean
        If (Not GetLocalIPs(Sockets.AddressFamily.InterNetwork, _
                           arrIPs, _
                           fNoValidAddressFound, _
                           strError)) Then
            If (fNoValidAddressFound) Then
                ' There just were not any... no biggy
                Return True
            Else
                strError = "GetLocalIPs failed: " & strError
                Return False
            End If
        End If

        Dim coll As New Collection
        If (Not arrIPs Is Nothing) Then
            ' Save IPs that are not our current one
            For Each ip As IPAddress In arrIPs
                If (LCase(ip.ToString()) <> LCase(strCurrentIP)) Then
                    coll.Add(ip)
                End If
            Next
        End If

        ' Convert collection to array and return
        If (coll.Count > 0) Then
            ReDim arrOtherIPs(coll.Count - 1)
            For iIndex As Integer = 1 To coll.Count
                arrOtherIPs(iIndex - 1) = CType(coll.Item(iIndex), IPAddress)
            Next
        End If

        ' Done
        Return True

    End Function
    Private Function IsHttpUrl(ByVal strUrl As String) As Boolean

        If (InStr(strUrl, "http://", CompareMethod.Text) = 1) Then
            Return True
        ElseIf (InStr(strUrl, "https://", CompareMethod.Text) = 1) Then
            Return True
        Else
            Return False
        End If

    End Function
    Public Sub GetInitInfo(ByRef objInit As CInitInfo)

        objInit = Nothing
        g_mInitInfo.WaitOne()
        If (Not g_objListenerInit Is Nothing) Then
            objInit = g_objListenerInit.MakeCopy()
        End If
        g_mInitInfo.ReleaseMutex()

    End Sub

    Public Sub SetInitInfo(ByVal objInit As CInitInfo)
        If (Not objInit Is Nothing) Then

            g_mInitInfo.WaitOne()
            g_objListenerInit = objInit
            g_mInitInfo.ReleaseMutex()
        End If
    End Sub
    Private Sub StartServer()

        Dim ip As IPAddress = GetIP(g_strIP)

        ' ********************************************************************************************
        ' Setup listener for main IP
        g_sckServer = New TcpListener(ip, g_intPort)
        Dim strMsg As String = ""

        ' *********************************************************************************************
        ' Set up cert check server
        Try
            With m_objCertServer
                .LocalAddress = ip
                .Port = g_intCertCheckPort
                .MessageReceived = New System.Func(Of ProtocolMessage, String, TorriBex.Messaging.ProtocolType, System.Action, ProtocolMessage)(AddressOf HandleDalrivexCertCheckMsg)
                .Start()
            End With
        Catch ex As Exception
            strMsg = "Unable to start CertCheck server; Returned error is: '" & ex.Message & "'"
            WriteToEventLog(strMsg, EventLogEntryType.Error)
            WriteDebugLine(Now.ToString & vbTab & strMsg, True)
            g_fShutdown = True
            ' Signal initialization failure
            Dim objInit As CInitInfo = New CInitInfo(False, strMsg)
            SetInitInfo(objInit)
            Exit Sub
        End Try

        Try
            g_sckServer.Start()
        Catch ex As System.Exception
            strMsg = "Unable to start listening on port: " & g_intPort & "; Returned error is: '" & ex.Message & "'"
        End Try

        If strMsg <> "" Then
            WriteToEventLog("StartServer error: " & strMsg, EventLogEntryType.Error)
            WriteDebugLine(Now.ToString & vbTab & "StartServer error: " & strMsg, True)

            ' Signal initialization failure
            g_fShutdown = True
            Dim objInit As CInitInfo = New CInitInfo(False, "StartServer error: " & strMsg)
            SetInitInfo(objInit)
            Exit Sub

        End If
        ' If we are listening for other ip addresses then spin out new listener threads for each
        If (g_fListenAllIPs = True) Then
            If g_arrOtherIPs IsNot Nothing Then
                For Each _ipOther As IPAddress In g_arrOtherIPs
                    Dim objThread As Thread = New Thread(AddressOf StartOtherListener)
                    objThread.Start(_ipOther)
                Next
                ' Now wait for all threads to have done their thing
                Dim lngCount As Integer
                Do
                    lngCount = GetOtherListenerCount()
                    If (lngCount >= g_arrOtherIPs.Length) Then
                        ' Found all other listeners
                        Exit Do
                    Else
                        Thread.Sleep(1000)
                    End If
                Loop
            End If
        End If

        ' Signal that server has been started
        ' Note that server is NOT necessarily listening for clients at this point though, it could be that
        ' all other ips had problems and had to bow out.... Regardless of this the "server" is up...
        Dim objInitInfo As CInitInfo = New CInitInfo(True, "")
        SetInitInfo(objInitInfo)

        ' *******************************************************************************************
        ' Log settings
        m_strIPAddressString = ip.ToString()
        Dim msgSetting As New System.Text.StringBuilder
        With msgSetting
            .AppendLine("BraveVan component is listening on port: '" & g_intPort & "' at IP: '" & m_strIPAddressString & "'")
            .AppendLine("CertCheck port is: '" & g_intCertCheckPort & "'")
            .AppendLine("ListenAllIPs is: '" & g_fListenAllIPs.ToString() & "'")
            If (g_fListenAllIPs) Then
                ' List out other ips if any
                .AppendLine("Other IPs detected are: " & GetOtherIPsInfo())
            End If
            Dim strCheckCertApi As String = ""
            ' Is System set for Corestreet or Evsator?
            If (g_eCheckCertApi = enCheckCertApi.cmCorestreet) Then
                strCheckCertApi = "CORESTREET"
            ElseIf (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
                strCheckCertApi = "EVSATOR"
            End If
            .AppendLine("CheckCert API is: '" & strCheckCertApi & "'")

            ' are we using Evsator? if so then determine call type, id and urls
            If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
                .AppendLine("Evsator SystemId is: '" & g_strEvsatorSystemId & "'")
                .AppendLine("Evsator CertCheck timeout is: '" & g_intEvsatorTimeout & "'")
                If (g_eCheckCertType = enCheckCertType.ctScvp) Then
                    .AppendLine("Evsator CheckCert type is: 'SCVP'")
                    .AppendLine("Evsator SCVP Url is: '" & g_strEvsatorScvpUrl & "'")
                ElseIf (g_eCheckCertType = enCheckCertType.ctOcsp) Then
                    .AppendLine("Evsator CheckCert type is: 'OCSP'")
                    .AppendLine("Evsator OCSP Urls are: " & GetEvsatorOcspUrlString())
                End If
            End If
            .AppendLine("CheckCert assembly file path is: '" & g_strCertValidatorAssemblyPath & "CertValidator.dll" & "'")
            ' Get Evsator version info if available
            Dim strVerReported As String = ""
            Dim strVerError As String = ""
            If (GetEvsatorVersionInfo(strVerReported, strVerError) = False) Then
                .AppendLine("GetEvsatorVersionInfo failed with error: " & strVerError)
            Else
                .AppendLine("Evsator API version is: " & strVerReported)
            End If
        End With

        ' Write settings to log
        WriteDebugLine(Now.ToString & vbTab & "BraveVan Component started successfully.  " & msgSetting.ToString(), True)
        ' Write message to Windows event log
        WriteToEventLog("BraveVan Component started successfully.  " & msgSetting.ToString(), EventLogEntryType.Information)

        ' ******************************************************************************************
        ' Now begin listener loop
        While (Not g_fShutdown) ' Keep looping until the g_fShutdown global is set to TRUE (set as a CLS compliant variable)

            Dim sck As TcpClient = Nothing  ' Socket to dynamically allocated client
            Dim fError As Boolean = False
            ' Wait for and accept incoming connection if there is one 
            ' If no one is there then we will block on this call (IOW other service operations will not happen while we wait)
            Try
                sck = g_sckServer.AcceptTcpClient
            Catch ex As Exception
                fError = True
            End Try

            If (fError = False) And (sck IsNot Nothing) Then

                ' Spin a new thread to handle the new client
                Dim thread As Thread = New Thread(New ParameterizedThreadStart(AddressOf ProcessClient))
                Dim col As Collection = New Collection
                col.Add(sck, Nothing, Nothing, Nothing)
                col.Add(thread, Nothing, Nothing, Nothing)
                IncrementThreadCount()
                thread.Start(col)
                col = Nothing
                sck = Nothing
                thread = Nothing

            End If

            If (g_fShutdown) Then Exit While

        End While

        Dim dte As DateTime = Now
        WriteDebugLine(dte.ToString() & vbTab & "Service is shutting down...", True)


    End Sub
    Private Function GetOtherIPsInfo() As String

        If g_arrOtherIPs Is Nothing Then
            Return "(none found)"
        End If
        Dim iIndex As Integer
        Dim sbuilder As New System.Text.StringBuilder
        For iIndex = 0 To g_arrOtherIPs.Length - 1
            If (iIndex > 0) Then
                sbuilder.Append(",")
            End If
            sbuilder.Append(g_arrOtherIPs(iIndex).ToString())
        Next


        Return sbuilder.ToString()
    End Function
    Private Sub StartOtherListener(ByVal objIP As Object)
        Dim _ip As IPAddress = CType(objIP, IPAddress)
        Dim tl As TcpListener = New TcpListener(_ip, g_intPort)
        Dim objCertCheck As New RalleTix2TcpSingleServer

        ' Start cert check and then listening
        ' Try to start it up
        Dim strError As String = ""
        Try
            With objCertCheck
                .LocalAddress = _ip
                .Port = g_intCertCheckPort
                .MessageReceived = New System.Func(Of ProtocolMessage, String, TorriBex.Messaging.ProtocolType, System.Action, ProtocolMessage)(AddressOf HandleDalrivexCertCheckMsg)
                .Start()
            End With
        Catch ex As Exception
            strError = "Unable to start cert check listener on 'other' ip: '" & _ip.ToString() & "' and cert check port: '" & g_intCertCheckPort & "'; Returned error is: " & ex.Message
        End Try

        If (strError = "") Then
            ' Listener to client application
            Try
                tl.Start()
            Catch ex As Exception
                strError = "Unable to start listening on 'other' ip: '" & _ip.ToString() & "' and port: '" & g_intPort & "'; Returned error is: " & ex.Message
            End Try
            If (strError <> "") Then
                Try
                    ' Kill off cert check listener 
                    objCertCheck.Stop()
                Catch ex As Exception
                End Try
            End If
        End If

        If (strError <> "") Then
            ' Failure for current Other ip
            WriteToEventLog("StartOtherListener error: " & strError, EventLogEntryType.Warning)
            WriteDebugLine(Now.ToString() & vbTab & "StartOtherListener error: " & strError, True)
            AddOtherListener(New COtherListenerData(_ip, tl, objCertCheck, False, strError))
            Exit Sub
        Else
            ' listener ok
            AddOtherListener(New COtherListenerData(_ip, tl, objCertCheck, True, ""))
            Dim strInfo As String
            ' Signal successfull listener operation for this other ip address
            strInfo = "Multiple IPs found, successfully listening on ip: '" & _ip.ToString() & "', " & _
                                                                        " port: '" & g_intPort & "', and cert check port: '" & g_intCertCheckPort & "'"
            WriteDebugLine(Now.ToString() & vbTab & strInfo, True)
            WriteToEventLog(strInfo, EventLogEntryType.Information)

        End If

        ' Start listener thread
        While (Not g_fShutdown) ' Keep looping until the g_fShutdown global is set to TRUE (set as a CLS compliant variable)

            Dim sck As TcpClient = Nothing  ' Socket to dynamically allocated client
            Dim fError As Boolean = False
            ' Wait for and accept incoming connection if there is one 
            ' If no one is there then we will block on this call (IOW other service operations will not happen while we wait)
            Try
                sck = tl.AcceptTcpClient
            Catch ex As Exception
                fError = True
            End Try

            If (fError = False) And (sck IsNot Nothing) Then

                ' Spin a new thread to handle the new client
                Dim thread As Thread = New Thread(New ParameterizedThreadStart(AddressOf ProcessClient))
                Dim col As Collection = New Collection
                col.Add(sck, Nothing, Nothing, Nothing)
                col.Add(thread, Nothing, Nothing, Nothing)
                IncrementThreadCount()
                thread.Start(col)
                col = Nothing
                sck = Nothing
                thread = Nothing
            End If

            If (g_fShutdown) Then Exit While

        End While
    End Sub
    Private Function GetEvsatorOcspUrlString() As String
        If Not g_arrEvsatorOcspUrls Is Nothing Then
            Dim sbuilder As New System.Text.StringBuilder
            Dim iIndex As Integer
            For iIndex = 0 To g_arrEvsatorOcspUrls.Length - 1
                If (iIndex > 0) Then
                    sbuilder.Append("; ")
                End If
                sbuilder.Append("'" & g_arrEvsatorOcspUrls(iIndex) & "'")
            Next
            Return sbuilder.ToString
        Else
            Return ""
        End If
    End Function

#Region " Utility functions "
    Private Sub WriteDebugLine(ByVal str As String, Optional ByVal fWriteLine As Boolean = True)

        If (m_strDebugFile = "") Then
            ' Nothing to write to
            Exit Sub
        End If

        On Error Resume Next
        g_mFile.WaitOne()
        Dim sw As StreamWriter
        sw = File.AppendText(m_strDebugFile)
        If (fWriteLine = True) Then
            sw.WriteLine(str)
        Else
            sw.Write(str)
        End If
        sw.Close()
        g_mFile.ReleaseMutex()
        On Error GoTo 0

    End Sub
    Private Sub WriteCertCheckLog(ByVal str As String, Optional ByVal fWriteLine As Boolean = True)

        If (m_strCertCheckDebugFile = "") Then
            ' Nothing to write to
            Exit Sub
        End If

        On Error Resume Next
        g_mFile.WaitOne()
        Dim sw As StreamWriter
        sw = File.AppendText(m_strCertCheckDebugFile)
        If (fWriteLine = True) Then
            sw.WriteLine(str)
        Else
            sw.Write(str)
        End If
        sw.Close()
        g_mFile.ReleaseMutex()
        On Error GoTo 0

    End Sub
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
    Public Sub AddOtherListener(ByVal objData As COtherListenerData)

        g_mOtherIPs.WaitOne()
        Dim intIndex As Integer = 0
        If (g_arrOtherListeners IsNot Nothing) Then
            intIndex = g_arrOtherListeners.Length
        End If
        ReDim Preserve g_arrOtherListeners(intIndex)
        g_arrOtherListeners(intIndex) = objData
        g_mOtherIPs.ReleaseMutex()

    End Sub
    Public Function GetOtherListenerCount() As Integer

        g_mOtherIPs.WaitOne()
        Dim intCount As Integer = 0
        If (g_arrOtherListeners IsNot Nothing) Then
            intCount = g_arrOtherListeners.Length
        End If
        g_mOtherIPs.ReleaseMutex()
        Return intCount

    End Function
#End Region
#Region " Client processing functions "
    Private Sub ProcessClient(ByVal objCollection As Object)

        ' Thread count is incremented by the listener before this thread starts

        ' We can't pass in multiple params into a thread proc so we cram everything into a collection, what a pain.
        Dim col As Collection = CType(objCollection, Collection)
        Dim sck As TcpClient = CType(col.Item(1), TcpClient)
        Dim thread As Thread = CType(col.Item(2), Thread)
        col = Nothing
        objCollection = Nothing
        WriteDebugLine(vbNewLine & "Accepted connection from new client at: " + Now.ToString())

        Dim strClientIP As String = ""
        Dim intClientPort As Integer
        Dim strClientInfo As String = ""
        Dim ipEndPointClient As IPEndPoint = CType(sck.Client.RemoteEndPoint, IPEndPoint)
        If Not ipEndPointClient Is Nothing Then
            strClientIP = ipEndPointClient.Address.ToString
            intClientPort = ipEndPointClient.Port
            strClientInfo = "(client IP=" & strClientIP & ", port=" & intClientPort & ")"
        End If

        WriteDebugLine("Client connection info is: " & strClientInfo)

        Dim nsData As NetworkStream

        Dim strError As String = ""
        ' Get network stream so we can start reading from it
        nsData = sck.GetStream()
        If (Not nsData.CanRead) Then
            strError = "Unable to read from socket"
            WriteToEventLog("Unable to read client socket " & strClientInfo, EventLogEntryType.Error)
            WriteDebugLine("Unable to read client socket " & strClientInfo, True)
            ' Tell client there was an error and hang up
            nsData.Close()
            sck.Close()
            DecrementThreadCount()
            Exit Sub
        End If

        Dim fData As Boolean
        Dim lngPacketSize As Long
        ' Set up buffer size for storing incoming data here
        lngPacketSize = 2048
        Dim arrBuffer(lngPacketSize) As Byte

        ' Initialize flags
        fData = False

        ' Set up vars to implement timeout
        Dim dtmLastReadTime As DateTime = Now
        Dim lngTimeoutSeconds As Long = 30 ' Total number of seconds before we disconnect due to inactivity

        ' Create string stream builder
        Dim strmMsg As New System.Text.StringBuilder
        Dim strMsg As String = ""
        ' Begin reading
        While (Not fData)

            On Error Resume Next
            Dim fDataAvailable As Boolean
            ' try to read some data,
            fDataAvailable = nsData.DataAvailable ' See if there is any data available yet

            ' Note that when remote client's socket is closed within debugger and he/she tries to read from abandoned socket,
            ' the IO.Networkstream.DataAvailable call blows chunks 
            If (Err.Number <> 0) Then
                ' Tell client there was an error and hang up
                Dim strError1 As String = "ERROR for client " & strClientInfo & "; NetworkStream.DataAvailable call failed: #" & Err.Number & ", " & Err.Description
                WriteToEventLog(strError1, EventLogEntryType.Error)
                WriteDebugLine(strError1, True)
                nsData.Close()
                sck.Close()
                DecrementThreadCount()
                Exit Sub
            End If
            On Error GoTo 0

            If (fDataAvailable) Then
                ' We have a live one, read the data
                Dim lngReadCount1 As Long
                On Error Resume Next
                lngReadCount1 = nsData.Read(arrBuffer, 0, arrBuffer.Length)
                If (Err.Number <> 0) Then
                    strError = "Error reading from stream: #" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0
                If (strError <> "") Then
                    ' Tell client there was an error and hang up
                    WriteToEventLog("ERROR for client " & strClientInfo & "; " & strError, EventLogEntryType.Error)
                    WriteDebugLine("ERROR for client " & strClientInfo & "; " & strError, True)
                    nsData.Close()
                    sck.Close()
                    DecrementThreadCount()
                    Exit Sub
                End If

                If (lngReadCount1 > 0) Then
                    ' We have data, add it to the stream builder string
                    strmMsg.Append(System.Text.Encoding.ASCII.GetString(arrBuffer, 0, CInt(lngReadCount1)))
                    ' We have a complete message once we get a chr(1) passed in at the end of the data
                    Dim lngEndIndex1 As Long
                    If (CheckEndOfRequest(strmMsg.ToString, lngEndIndex1)) Then
                        strMsg = strmMsg.ToString.Substring(0, CInt(lngEndIndex1)) ' strip off the last chr(1)
                        fData = True
                    End If
                    dtmLastReadTime = Now
                End If
            Else
                ' Put a pause in here so that we don't overload the server while we wait for incoming data
                Thread.Sleep(100)
                ' Check our overall timeout
                If (DateDiff(DateInterval.Second, dtmLastReadTime, Now) > lngTimeoutSeconds) Then
                    ' Tell client there was an error and hang up
                    Dim strError1 As String
                    strError1 = "ERROR for client " & strClientInfo & "; Message timeout.  More than " & lngTimeoutSeconds & " seconds have elapsed since data was received"
                    WriteToEventLog(strError1, EventLogEntryType.Error)
                    WriteDebugLine(strError1, True)
                    nsData.Close()
                    sck.Close()
                    DecrementThreadCount()
                    Exit Sub
                End If
            End If

        End While

        If (Not fData) Then
            ' Tell client there was an error and hang up
            strError = "Unexpected error: unable to receive all data"
            WriteToEventLog("ERROR for client " & strClientInfo & "; " & strError, EventLogEntryType.Error)
            WriteDebugLine("ERROR for client " & strClientInfo & "; " & strError, True)
            DecrementThreadCount()
            On Error Resume Next
            nsData.Close()
            sck.Close()
            On Error GoTo 0
            Exit Sub
        End If
        ' *************************************************************************************************************************************
        ' We have everything, let's process it
        ' Test of incoming data to determine what to do with it
        strError = ""

        Dim docIn As XmlDocument = Nothing
        Dim ndRoot As XmlNode = Nothing
        If (Not LoadXmlDoc(strMsg, docIn, False)) Then
            strError = "Unable to load incoming message as xml; msg is: " & vbNewLine & strMsg & vbNewLine
        End If

        If (strError = "") Then
            ' Find the root node
            ndRoot = GetRootNode(docIn)
            If (ndRoot Is Nothing) Then
                strError = "Unable to get root node of xml data"
            Else
                If (LCase(ndRoot.Name) <> "dalrivex") Then
                    strError = "Unrecognized xml root node name '" & ndRoot.Name & "'; 'dalrivex' expected"
                End If
            End If
        End If

        If (strError <> "") Then
            ' Tell client there was an error and hang up
            WriteToEventLog("ERROR for client " & strClientInfo & "; " & strError, EventLogEntryType.Error)
            WriteDebugLine("ERROR for client " & strClientInfo & "; " & strError, True)
            DecrementThreadCount()
            On Error Resume Next
            nsData.Close()
            sck.Close()
            On Error GoTo 0
            Exit Sub
        End If

        ' Add current server date
        Dim ndDte As XmlNode = docIn.CreateElement("braveVanDateTime")
        ndDte.InnerText = Now.ToString()
        Dim ndTemp As XmlNode
        ' Get the first node of the root, this is what we will use to insert our dtestamp before of
        ndTemp = GetFirstChild(ndRoot)
        If (ndTemp Is Nothing) Then
            ' No subnodes, blind append
            ndRoot.AppendChild(ndDte)
        Else
            ' Insert new node before the current 1st child node
            ndRoot.InsertBefore(ndDte, ndTemp)
        End If
        ndDte = Nothing


        Dim ndConfig As XmlNode = GetRootNode(m_docConfig)
        ndTemp = ndConfig.SelectSingleNode("xmlDataFilePath")
        Dim strDataPath As String
        If (ndTemp IsNot Nothing) Then
            ' Get the valid path specified in ndTemp
            strDataPath = GetValidPathString(ndTemp.InnerText)
            If (strDataPath <> "") Then
                strDataPath = strDataPath & "DalrivexXmlData.xml"
                ' Save incoming data
                On Error Resume Next
                docIn.Save(strDataPath)
                On Error GoTo 0
            End If
        End If

        On Error Resume Next
        nsData.Close()
        sck.Close()
        On Error GoTo 0

        ' Send the DALRIVEX data over to whomever needs to process it
        RaiseEvent DalrivexTransactionMessage(strClientIP, intClientPort, docIn.OuterXml)

        ' ******************************************************************************************************************
        ' Done with processing of incoming data
        DecrementThreadCount()

    End Sub
    Private Function CheckEndOfRequest(ByVal strMsg As String, ByRef lngEndIndex As Long) As Boolean

        ' Look for chr(1)
        lngEndIndex = InStr(strMsg, Chr(1))

        If (lngEndIndex > 0) Then
            lngEndIndex = lngEndIndex - 1 ' Convert to the zero based length of the data before chr(1)

            ' We have the end of the message
            Return True
        Else
            Return False
        End If

    End Function
#End Region

#Region " Platform server messaging "
    Public Function HandleDalrivexCertCheckMsg(msg As ProtocolMessage, strIP As String, pt As TorriBex.Messaging.ProtocolType, act As Action) As ProtocolMessage
        WriteCertCheckLog(vbNewLine & "Accepted CertCheck connection with ip value '" & strIP & "' from new client at: " & Now.ToString())
        If msg Is Nothing Then
            WriteCertCheckLog("ERROR, ProtocolMessage data is NULL")
            Return Nothing

        End If
        If msg.SenderId.ToString() = "" Then
            WriteCertCheckLog("ERROR, ProtocolMessage SenderId is BLANK")
            Return Nothing

        End If
        Dim strKey As String = msg.SenderId.ToString()
        Dim strPlatformInfo As String = ""
        If Not msg Is Nothing Then
            strPlatformInfo = "[MAC id=" & msg.SenderId.ToString() & "]"
        End If

        WriteCertCheckLog("CertCheck Client connection info is: " & strPlatformInfo)
        Dim strError As String = ""
        'BeginCertificateValidation            1600
        'GetCertificateValidationResult        1601
        'EndCertificateValidation              1603

        Select Case CType(msg.MessageId, ReservedMessageIdEnum)
            Case ReservedMessageIdEnum.BeginCertificateValidation
                ' This message takes an AuthCert, stores certificate validation data, use the reader's ID as the dictionary key
                WriteCertCheckLog(strPlatformInfo & " BeginCertificateValidation message received!")

                ' **************************************************************************************************
                ' Read a BeginCertificateValidation payload
                Dim certCheckType As Byte = 0 ' We do not use this parameter
                Dim arrAuthCertData() As Byte = Nothing
                Dim intAuthCertDataSize As Integer
                Dim strCertCheckDataStringFromPlatform As String = ""
                Try
                    MessageBuilder.ParseBeginCertificateValidation(msg, certCheckType, arrAuthCertData, intAuthCertDataSize, strCertCheckDataStringFromPlatform)
                Catch ex As Exception
                    strError = "Exception parsing BeginCertificateValidation request: " & ex.Message
                    WriteCertCheckLog(strPlatformInfo & " ERROR, " & strError)
                    Return MessageBuilder.SendCertificateValidationResult(CertificateValidationResult.None, Nothing, Nothing)
                End Try
                If (arrAuthCertData Is Nothing) Then
                    strError = "ERROR, AuthCert data is NULL"
                    WriteCertCheckLog(strPlatformInfo & " " & strError)
                    Return MessageBuilder.SendCertificateValidationResult(CertificateValidationResult.None, Nothing, Nothing)
                End If
                ' Optional string representation
                Dim strRawCert As String = ""
                Try
                    strRawCert = Convert.ToBase64String(arrAuthCertData)
                Catch ex As Exception
                    WriteCertCheckLog(strPlatformInfo & " WARNING, exception occurred trying to convert received cert data to Base64 string: " & ex.Message)
                End Try
                WriteCertCheckLog(strPlatformInfo & " Received the following cert data: " & strRawCert)
                ' *******************************************************************************************************************************

                ' Are we set up to validate using corestreet or evsator?
                If (g_eCheckCertApi = enCheckCertApi.cmCorestreet) Then
                    SetCheckCertData(strKey, arrAuthCertData)
                    Dim colVelDb As Collection
                    colVelDb = New Collection
                    colVelDb.Add(strKey)
                    Dim objVelocityDb As CVelocityDb
                    objVelocityDb = New CVelocityDb(m_strVelocityAppRole, m_strVelocityAppRolePassword, m_strVelocityDb, m_strVelocitySqlServer)
                    colVelDb.Add(objVelocityDb)
                    Dim objThread As Thread
                    objThread = New Thread(AddressOf CheckAuthCertForReaderWithCorestreet)
                    objThread.Start(colVelDb)
                    colVelDb = Nothing
                ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator And g_eCheckCertType = enCheckCertType.ctScvp Then
                    SetCheckCertData(strKey, arrAuthCertData)
                    Dim colVelDb As Collection
                    colVelDb = New Collection
                    colVelDb.Add(strKey)
                    colVelDb.Add(g_strEvsatorLicense)
                    colVelDb.Add(g_strEvsatorScvpUrl)
                    colVelDb.Add(g_intEvsatorTimeout)
                    Dim objVelocityDb As CVelocityDb
                    objVelocityDb = New CVelocityDb(m_strVelocityAppRole, m_strVelocityAppRolePassword, m_strVelocityDb, m_strVelocitySqlServer)
                    colVelDb.Add(objVelocityDb)
                    Dim objThread As Thread
                    objThread = New Thread(AddressOf CheckAuthCertForReaderWithEvsatorScvp)
                    objThread.Start(colVelDb)
                    colVelDb = Nothing
                ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator And g_eCheckCertType = enCheckCertType.ctOcsp Then
                    SetCheckCertData(strKey, arrAuthCertData)
                    Dim colVelDb As Collection
                    colVelDb = New Collection
                    colVelDb.Add(strKey)
                    colVelDb.Add(g_strEvsatorLicense)
                    colVelDb.Add(g_arrEvsatorOcspUrls)
                    colVelDb.Add(g_intEvsatorTimeout)
                    Dim objVelocityDb As CVelocityDb
                    objVelocityDb = New CVelocityDb(m_strVelocityAppRole, m_strVelocityAppRolePassword, m_strVelocityDb, m_strVelocitySqlServer)
                    colVelDb.Add(objVelocityDb)
                    Dim objThread As Thread
                    objThread = New Thread(AddressOf CheckAuthCertForReaderWithEvsatorOcsp)
                    objThread.Start(colVelDb)
                    colVelDb = Nothing

                Else
                    strError = "UNEXPECTED ERROR, current CheckAuthCertMode value is not valid"
                    WriteCertCheckLog(strPlatformInfo & " " & strError)
                    WriteToEventLog(strPlatformInfo & " " & strError, EventLogEntryType.Error)
                    Return MessageBuilder.SendCertificateValidationResult(CertificateValidationResult.None, Nothing, Nothing)
                End If
                msg.MessageId = 0 ' Just send an empty message (sort of a multiple response)
                Return msg

            Case ReservedMessageIdEnum.EndCertificateValidation
                ' This message takes no payload, removes the storred DalriVex cert data from our listener object (if any)
                WriteCertCheckLog(strPlatformInfo & " EndCertificateValidation message received, about to remove any cert check data for reader id '" & strKey & "'!")
                RemoveCheckCertData(strKey)
                Return MessageBuilder.SendCertificateValidationResult(CertificateValidationResult.None, Nothing, Nothing)

            Case ReservedMessageIdEnum.GetCertificateValidationResult
                ' This message takes no payload, returns CertificateValidationResult enum value with OcspStatus
                WriteCertCheckLog(strPlatformInfo & " GetCertificateValidationResult message received!")

                ' First see if we have any data
                ' Start everything off as if we haven't yet verified the identity of the reader
                Dim CertCheckStatus As CCertFunctions.enCertMessageType
                Dim eResult As CertificateValidationResult
                eResult = CertificateValidationResult.None

                Dim strReaderId As String = strKey
                Dim strCertName, strCertMsg, strCertMsgType As String
                strCertName = ""
                strCertMsg = ""
                strCertMsgType = ""
                Dim bAuthCert() As Byte = Nothing
                Dim eApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
                Dim eType As enCheckCertType = enCheckCertType.ctUNDEFINED
                ' Note that no matter which platform server method we are using we will validate the cert the same way, once done with cert and in message we will respond back
                ' to the platform appropriately
                If (GetCheckCertDataStatus(strReaderId, CertCheckStatus, strCertName, strCertMsg, strCertMsgType, bAuthCert, eApi, eType)) Then
                    ' we have the data...
                    If (CertCheckStatus = CCertFunctions.enCertMessageType.mtValidCert) Then
                        ' Good to go
                        WriteCertCheckLog("Sending ValidCert result to reader with ID '" & strKey & "' and IP '" & strIP & "'")

                        eResult = CertificateValidationResult.ValidCertificate
                        ' Note that we are avoiding raising the event that indicates we found a good cert the service should work here as the service
                        ' has already written to the event log
                    Else
                        ' Cert has been found, is not valid
                        WriteCertCheckLog("Sending InvalidCert result to reader with ID '" & strKey & "' and IP '" & strIP & "'")
                        eResult = CertificateValidationResult.InvalidCertificate
                        ' Note that we are avoiding raising the event that indicates we found a bad cert the service should work here as the service
                        ' has already written to the event log
                    End If

                Else
                    ' No data for a key corresponding to our reader so return a "unknown" flag to the reader
                    WriteCertCheckLog("Sending ServerProcessing message to reader with ID '" & strKey & "' and IP '" & strIP & "'")

                    eResult = CertificateValidationResult.ServerProcessingMessage
                End If

                Return MessageBuilder.SendCertificateValidationResult(eResult, Nothing, Nothing)

            Case Else
                ' message id is unknown, do nothing.. for now (note that we might want to change this to return some kind of error)
                strError = "ERROR, Unsupported message id '" & msg.MessageId.ToString() & "' received from DalriVex reader"
                WriteCertCheckLog(strPlatformInfo & " " & strError)
                Return MessageBuilder.SendCertificateValidationResult(CertificateValidationResult.None, Nothing, Nothing)

        End Select

    End Function
#End Region
#Region " CheckAuthCert data management methods "
    Public Sub SetCheckCertData(ByVal strReaderId As String, ByVal bCert() As Byte)
        Dim strKey As String = LCase(strReaderId)
        g_mCertStatus.WaitOne()
        If (g_htCertStatus.ContainsKey(strKey)) Then

            g_htCertStatus.Remove(strKey)
        End If
        Dim objCheckCertObj As CCheckAuthCert
        objCheckCertObj = New CCheckAuthCert(bCert, g_eCheckCertApi, g_eCheckCertType)
        g_htCertStatus.Add(strKey, objCheckCertObj)
        objCheckCertObj = Nothing
        g_mCertStatus.ReleaseMutex()
    End Sub
    Public Function GetCheckCertData(ByVal strReaderId As String, ByRef obj As CCheckAuthCert) As Boolean
        obj = Nothing
        Dim strKey As String = LCase(strReaderId)
        Dim fData As Boolean = False
        g_mCertStatus.WaitOne()
        If (g_htCertStatus.ContainsKey(strKey)) Then

            obj = CType(g_htCertStatus.Item(strKey), CCheckAuthCert)
            fData = True
        End If
        g_mCertStatus.ReleaseMutex()
        Return fData
    End Function
    Public Function GetCheckCertDataStatus(ByVal strReaderId As String, ByRef eStatus As CCertFunctions.enCertMessageType, _
                                           Optional ByRef strCertName As String = "", _
                                           Optional ByRef strCertMsg As String = "", _
                                           Optional ByRef strCertMsgType As String = "", _
                                           Optional ByRef bAuthCertData() As Byte = Nothing, _
                                           Optional ByRef eCheckApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED, _
                                           Optional ByRef eCheckType As enCheckCertType = enCheckCertType.ctUNDEFINED) As Boolean
        eStatus = CCertFunctions.enCertMessageType.mtUNDEFINED
        eCheckApi = enCheckCertApi.cmUNDEFINED
        eCheckType = enCheckCertType.ctUNDEFINED
        strCertName = ""
        strCertMsg = ""
        strCertMsgType = ""
        bAuthCertData = Nothing
        Dim strKey As String = LCase(strReaderId)
        Dim objCheckCertObj As CCheckAuthCert = Nothing
        Dim fData As Boolean = False
        g_mCertStatus.WaitOne()
        If (g_htCertStatus.ContainsKey(strKey)) Then

            objCheckCertObj = CType(g_htCertStatus.Item(strKey), CCheckAuthCert)

            ' See if we have any data already
            If (objCheckCertObj.m_fChecked) Then
                ' Yes, we have some data, was it a valid cert?
                eCheckApi = objCheckCertObj.m_eApi
                eCheckType = objCheckCertObj.m_eType
                If (objCheckCertObj.m_eApi = enCheckCertApi.cmCorestreet) Then
                    If (objCheckCertObj.m_strCheckError <> "") Then
                        ' Yep, it was an error
                        eStatus = CCertFunctions.enCertMessageType.mtCertError
                        strCertMsgType = "error"
                        strCertName = objCheckCertObj.m_strCertName
                        strCertMsg = "CORESTREET CheckCert Error: " & objCheckCertObj.m_strCheckError
                        bAuthCertData = objCheckCertObj.m_bCert
                    Else
                        eStatus = objCheckCertObj.m_eCertStatus
                        strCertName = objCheckCertObj.m_strCertName
                        strCertMsg = objCheckCertObj.m_strCertMsg
                        bAuthCertData = objCheckCertObj.m_bCert
                        Select Case eStatus
                            Case CCertFunctions.enCertMessageType.mtCertError
                                strCertMsgType = "error"
                            Case CCertFunctions.enCertMessageType.mtInvalidCert
                                strCertMsgType = "invalid"
                            Case CCertFunctions.enCertMessageType.mtValidCert
                                strCertMsgType = "valid"
                            Case Else ' Undefined
                                strCertMsgType = "undefined"
                        End Select
                    End If
                    fData = True
                ElseIf objCheckCertObj.m_eApi = enCheckCertApi.cmEvsator Then
                    bAuthCertData = objCheckCertObj.m_bCert
                    Dim strCheckCertType As String = "CheckCert"
                    If objCheckCertObj.m_eType = enCheckCertType.ctOcsp Then
                        strCheckCertType = "ValidateOCSP"
                    ElseIf objCheckCertObj.m_eType = enCheckCertType.ctScvp Then
                        strCheckCertType = "ValidateSCVP"
                    End If

                    If objCheckCertObj.m_strCheckError <> "" Then
                        ' Yep, it was an error
                        eStatus = CCertFunctions.enCertMessageType.mtCertError
                        strCertMsgType = "error"
                        strCertName = objCheckCertObj.m_strCertName
                        strCertMsg = "EVSATOR " & strCheckCertType & " Error: " & objCheckCertObj.m_strCheckError
                    Else
                        eStatus = objCheckCertObj.m_eCertStatus
                        strCertName = objCheckCertObj.m_strCertName
                        strCertMsg = objCheckCertObj.m_strCertMsg
                        Select Case eStatus
                            Case CCertFunctions.enCertMessageType.mtCertError
                                strCertMsgType = "error"
                            Case CCertFunctions.enCertMessageType.mtInvalidCert
                                strCertMsgType = "invalid"
                            Case CCertFunctions.enCertMessageType.mtValidCert
                                strCertMsgType = "valid"
                            Case Else ' Undefined
                                strCertMsgType = "undefined"
                        End Select
                    End If

                    fData = True
                Else
                    ' Unsupported option
                    eStatus = CCertFunctions.enCertMessageType.mtCertError
                    strCertName = objCheckCertObj.m_strCertName
                    strCertMsgType = "error"
                    strCertMsg = "UNEXPECTED ERROR, unsupported checkcert mode '" & objCheckCertObj.m_eApi.ToString() & "'"

                End If
            End If
        End If
        g_mCertStatus.ReleaseMutex()
        objCheckCertObj = Nothing
        Return fData
    End Function
    Public Sub RemoveCheckCertData(ByVal strReaderId As String)
        Dim strKey As String = LCase(strReaderId)
        g_mCertStatus.WaitOne()
        If (g_htCertStatus.ContainsKey(strKey)) Then

            g_htCertStatus.Remove(strKey)
        End If
        g_mCertStatus.ReleaseMutex()
    End Sub
    Private Sub CheckAuthCertForReaderWithCorestreet(col)
        Dim colData As Collection = col
        Dim strReaderId As String = colData.Item(1)
        Dim objVelocity As CVelocityDb = colData.Item(2)
        Dim bResult As Boolean
        Dim objCheckCert As CCheckAuthCert = Nothing
        bResult = GetCheckCertData(strReaderId, objCheckCert)
        If Not bResult Then Exit Sub
        Dim strError As String = ""
        Dim strCertName As String = ""
        Dim strCertMsg As String = ""
        Dim strMsgToSend As String = ""
        Dim eStatus As CCertFunctions.enCertMessageType
        g_mCertStatus.WaitOne()
        Dim bCert() As Byte = objCheckCert.m_bCert
        g_mCertStatus.ReleaseMutex()
        If (Not CCertFunctions.CheckCertWithCorestreet(GetCertValidatorFile(), objCheckCert.m_bCert, strCertName, strCertMsg, eStatus, strError)) Then
            strError = "CheckCert failed for reader with ID '" & strReaderId & "' with the following error: " & strError
            Dim strTemp2 As String
            strTemp2 = ""
            If Not LogCheckCertErrorToVelocity(objVelocity, New CCertCheckEvent.CCertCheckErrorEvent("BraveVan", "CheckCert failed: " & strError), strTemp2) Then
                strTemp2 = "LogCheckCertErrorToVelocity failed: " & strTemp2
                strError = strError & vbNewLine & strTemp2
            End If
            ' Send error message and exit the component as we cannot validate the identity of this device
            WriteToEventLog(strError, EventLogEntryType.Error)
            WriteCertCheckLog(strError)
            g_mCertStatus.WaitOne()
            With objCheckCert
                .m_strCheckError = strError
                .m_fChecked = True
            End With
            g_mCertStatus.ReleaseMutex()

            Exit Sub
        End If
        ' We have cert info
        g_mCertStatus.WaitOne()
        With objCheckCert
            .m_eCertStatus = eStatus
            .m_strCertMsg = strCertMsg
            .m_strCertName = strCertName
            .m_fChecked = True
        End With
        g_mCertStatus.ReleaseMutex()

        ' Store in Velocity as appropriate
        Dim ceEvent As CCertCheckEvent = Nothing
        Select Case eStatus
            Case CCertFunctions.enCertMessageType.mtCertError
                ceEvent = New CCertCheckEvent.CCertCheckErrorEvent("BraveVan", "CheckCert returned error: " & strCertMsg)
            Case CCertFunctions.enCertMessageType.mtInvalidCert
                ceEvent = New CCertCheckEvent.CInvalidCertEvent("BraveVan", strMsgToSend, strCertName)
            Case CCertFunctions.enCertMessageType.mtValidCert
                ceEvent = New CCertCheckEvent.CValidCertEvent("BraveVan", strMsgToSend, strCertName)
        End Select
        If Not ceEvent Is Nothing Then

            Dim strTemp1 As String = ""
            If Not LogCertCheckEventToVelocity(objVelocity, ceEvent, strTemp1) Then
                strTemp1 = "LogCertCheckEventToVelocity failed: " & strTemp1
                WriteToEventLog(strTemp1, EventLogEntryType.Error)
                WriteCertCheckLog(strTemp1)
            End If
        End If

        WriteCertCheckLog("CheckCert succeeded for reader with ID '" & strReaderId & "'; status=" & eStatus & "; name=" & strCertName & "; msg=" & strCertMsg)
    End Sub
    Private Sub CheckAuthCertForReaderWithEvsatorScvp(col)
        Dim colData As Collection = col
        Dim strReaderId As String = colData.Item(1)
        Dim strLicense As String = colData.Item(2)
        Dim strUrl As String = colData.Item(3)
        Dim intTimeout As Integer = colData.Item(4)
        Dim objVelocity As CVelocityDb = colData.Item(5)
        Dim bResult As Boolean
        Dim objCheckCert As CCheckAuthCert = Nothing
        bResult = GetCheckCertData(strReaderId, objCheckCert)
        If Not bResult Then Exit Sub
        Dim strError As String = ""
        Dim strCertName As String = ""
        Dim strCertMsg As String = ""
        Dim strMsgToSend As String = ""
        Dim eStatus As CCertFunctions.enCertMessageType
        g_mCertStatus.WaitOne()
        Dim bCert() As Byte = objCheckCert.m_bCert
        g_mCertStatus.ReleaseMutex()
        If (Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), objCheckCert.m_bCert, strLicense, strUrl, strCertName, strCertMsg, eStatus, strError, CStr(intTimeout))) Then
            strError = "CheckCertWithSCVP failed for reader with ID '" & strReaderId & "' with the following error: " & strError
            Dim strTemp2 As String
            strTemp2 = ""
            If Not LogCheckCertErrorToVelocity(objVelocity, New CCertCheckEvent.CCertCheckErrorEvent("BraveVan", "CheckCertWithSCVP failed: " & strError), strTemp2) Then
                strTemp2 = "LogCheckCertErrorToVelocity failed: " & strTemp2
                strError = strError & vbNewLine & strTemp2
            End If
            ' Send error message and exit the component as we cannot validate the identity of this device
            WriteToEventLog(strError, EventLogEntryType.Error)
            WriteCertCheckLog(strError)
            g_mCertStatus.WaitOne()
            With objCheckCert
                .m_strCheckError = strError
                .m_fChecked = True
                .m_strCertName = strCertName
            End With
            g_mCertStatus.ReleaseMutex()

            Exit Sub
        End If
        ' We have cert info
        g_mCertStatus.WaitOne()
        With objCheckCert
            .m_eCertStatus = eStatus
            .m_strCertMsg = strCertMsg
            .m_strCertName = strCertName
            .m_fChecked = True
        End With
        g_mCertStatus.ReleaseMutex()

        ' Store in Velocity as appropriate
        Dim ceEvent As CCertCheckEvent = Nothing
        Select Case eStatus
            Case CCertFunctions.enCertMessageType.mtCertError
                ceEvent = New CCertCheckEvent.CCertCheckErrorEvent("BraveVan", "CheckCertWithSCVP returned error: " & strCertMsg)
            Case CCertFunctions.enCertMessageType.mtInvalidCert
                ceEvent = New CCertCheckEvent.CInvalidCertEvent("BraveVan", strMsgToSend, strCertName)
            Case CCertFunctions.enCertMessageType.mtValidCert
                ceEvent = New CCertCheckEvent.CValidCertEvent("BraveVan", strMsgToSend, strCertName)
        End Select
        If Not ceEvent Is Nothing Then

            Dim strTemp As String = ""
            If Not LogCertCheckEventToVelocity(objVelocity, ceEvent, strTemp) Then
                strTemp = "LogCertCheckEventToVelocity failed: " & strTemp
                WriteToEventLog(strTemp, EventLogEntryType.Error)
                WriteCertCheckLog(strTemp)
            End If
        End If
        WriteCertCheckLog("CheckCertWithSCVP succeeded for reader with ID '" & strReaderId & "'; status=" & eStatus & "; name=" & strCertName & "; msg=" & strCertMsg)
    End Sub
    Private Sub CheckAuthCertForReaderWithEvsatorOcsp(col)
        Dim colData As Collection = col
        Dim strReaderId As String = colData.Item(1)
        Dim strLicense As String = colData.Item(2)
        Dim arrUrls() As String = colData.Item(3)
        Dim intTimeout As Integer = colData.Item(4)
        Dim objVelocity As CVelocityDb = colData.Item(5)
        Dim bResult As Boolean
        Dim objCheckCert As CCheckAuthCert = Nothing
        bResult = GetCheckCertData(strReaderId, objCheckCert)
        If Not bResult Then Exit Sub
        Dim strError As String = ""
        Dim strCertName As String = ""
        Dim strCertMsg As String = ""
        Dim strMsgToSend As String = ""
        Dim eStatus As CCertFunctions.enCertMessageType
        g_mCertStatus.WaitOne()
        Dim bCert() As Byte = objCheckCert.m_bCert
        g_mCertStatus.ReleaseMutex()
        If (Not CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), objCheckCert.m_bCert, strLicense, arrUrls, strCertName, strCertMsg, eStatus, strError, CStr(intTimeout))) Then
            strError = "CheckCertWithOCSP failed for reader with ID '" & strReaderId & "' with the following error: " & strError
            Dim strTemp2 As String
            strTemp2 = ""
            If Not LogCheckCertErrorToVelocity(objVelocity, New CCertCheckEvent.CCertCheckErrorEvent("BraveVan", "CheckCertWithOCSP failed: " & strError), strTemp2) Then
                strTemp2 = "LogCheckCertErrorToVelocity failed: " & strTemp2
                strError = strError & vbNewLine & strTemp2
            End If
            ' Send error message and exit the component as we cannot validate the identity of this device
            WriteToEventLog(strError, EventLogEntryType.Error)
            WriteCertCheckLog(strError)
            g_mCertStatus.WaitOne()
            With objCheckCert
                .m_strCheckError = strError
                .m_fChecked = True
                .m_strCertName = strCertName
            End With
            g_mCertStatus.ReleaseMutex()

            Exit Sub
        End If
        ' We have cert info
        g_mCertStatus.WaitOne()
        With objCheckCert
            .m_eCertStatus = eStatus
            .m_strCertMsg = strCertMsg
            .m_strCertName = strCertName
            .m_fChecked = True
        End With
        g_mCertStatus.ReleaseMutex()

        ' Store in Velocity as appropriate
        Dim ceEvent As CCertCheckEvent = Nothing
        Select Case eStatus
            Case CCertFunctions.enCertMessageType.mtCertError
                ceEvent = New CCertCheckEvent.CCertCheckErrorEvent("BraveVan", "CheckCertWithOCSP returned error: " & strCertMsg)
            Case CCertFunctions.enCertMessageType.mtInvalidCert
                ceEvent = New CCertCheckEvent.CInvalidCertEvent("BraveVan", strMsgToSend, strCertName)
            Case CCertFunctions.enCertMessageType.mtValidCert
                ceEvent = New CCertCheckEvent.CValidCertEvent("BraveVan", strMsgToSend, strCertName)
        End Select
        If Not ceEvent Is Nothing Then

            Dim strTemp As String = ""
            If Not LogCertCheckEventToVelocity(objVelocity, ceEvent, strTemp) Then
                strTemp = "LogCertCheckEventToVelocity failed: " & strTemp
                WriteToEventLog(strTemp, EventLogEntryType.Error)
                WriteCertCheckLog(strTemp)
            End If
        End If
        WriteCertCheckLog("CheckCertWithOCSP succeeded for reader with ID '" & strReaderId & "'; status=" & eStatus & "; name=" & strCertName & "; msg=" & strCertMsg)
    End Sub
    Private Function LogCheckCertErrorToVelocity(ByVal objVelDb As CVelocityDb, _
                                            ByVal objEvent As CCertCheckEvent.CCertCheckErrorEvent, _
                                             ByRef strError As String) As Boolean

        Return LogCertCheckEventToVelocity(objVelDb, objEvent, strError)

    End Function
    Private Function LogValidCertFoundToVelocity(ByVal objVelDb As CVelocityDb, _
                                            ByVal objEvent As CCertCheckEvent.CValidCertEvent, _
                                             ByRef strError As String) As Boolean

        Return LogCertCheckEventToVelocity(objVelDb, objEvent, strError)

    End Function

    Private Function LogInvalidCertFailedToVelocity(ByVal objVelDb As CVelocityDb, _
                                            ByVal objEvent As CCertCheckEvent.CInvalidCertEvent, _
                                             ByRef strError As String) As Boolean

        Return LogCertCheckEventToVelocity(objVelDb, objEvent, strError)

    End Function

    Private Function LogCertCheckEventToVelocity(ByVal objVelDb As CVelocityDb, _
                                             ByVal objEvent As CCertCheckEvent, _
                                             ByRef strError As String) As Boolean
        strError = ""
        If (objVelDb Is Nothing) Then
            strError = "Velocity data not found"
            Return False
        End If
        If (Not CCertCheckEvent.LogEvent(objEvent, _
                                         objVelDb.m_strSqlServerName, _
                                         objVelDb.m_strDbName, _
                                         objVelDb.m_strAppRolePassword, _
                                        strError)) Then
            strError = "LogEvent failed with error: " & strError
            Return False
        End If

        Return True
    End Function
#End Region
#Region " Unhandled Exception handler "

    Private Sub CatchUnhandledDomainException(ByVal Sender As Object, ByVal e As UnhandledExceptionEventArgs)

        WriteToEventLog("Unhandled Domain Exception:" & vbNewLine & e.ExceptionObject.ToString(), EventLogEntryType.Error)

    End Sub


#End Region
End Class
