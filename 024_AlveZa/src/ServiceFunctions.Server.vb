' Builds the enrollment service's startup report and hands each incoming transaction to its own
' worker thread. StartServer gathers global and member settings into two reports, writes one to
' the event log and the other to the debug log, records a service-starting event in the database
' and reports successful initialization. It then blocks, polling the shutdown flag.
' ProcessNornetroTransaction and ProcessDalrivexTransaction each pack the transaction, the new
' thread, per-thread copies of the UDF settings and a newly built database object into one
' Collection. That Collection is the thread's single start argument, so the worker must read the
' items in the order they were added. The remaining helpers parse id lists, read typed XML child
' values and format settings as text.
Imports System.Configuration
Imports System.IO
Imports System.ServiceModel.Configuration

Imports CertSdk

Partial Friend Class ServiceFunctions

#Region "Internal Member Functions"

  ''' <summary>
  ''' Parses a comma-separated list of door group ids into a zero-based Long array. Blank entries
  ''' are skipped, and the first entry GetLong rejects stops the parse with False and an error
  ''' naming that entry. arrIds is filled only after every entry has parsed, so it stays Nothing on
  ''' failure. For example, " 5, ,12" yields {5, 12}, while "5,x" returns False with the message
  ''' naming 'x'.
  ''' </summary>
  Private Function LoadIgnoreDoorGroupIds(ByVal strValue As String,
                                          ByRef arrIds() As Long,
                                          ByRef strError As String) As Boolean

    Dim lngId As Long

    ' Initialize
    arrIds = Nothing
    strError = ""

    ' Trimming first makes input made only of spaces take the empty early exit, which leaves
    ' arrIds as Nothing and returns True.
    strValue = Trim(strValue)
    If strValue = "" Then
      Return True
    End If

    ' A Collection is used because the number of valid entries is not known until the loop ends.
    ' Its indexes start at 1, which is why the copy below writes to intCtr - 1.
    Dim colIds As New Collection

    For Each strId As String In Split(strValue, ",")
      strId = Trim(strId)
      If Not (strId = "") Then
        If Not GetLong(strId, lngId) Then
          strError = "Invalid door group id value '" & strId & "'"
          Return False
        End If
        colIds.Add(lngId)
      End If
    Next strId

    ' Input made only of separators, such as ",,", adds nothing, so arrIds stays Nothing just as
    ' it does for empty input.
    If colIds.Count > 0 Then
      ReDim arrIds(colIds.Count - 1)
      For intCtr As Integer = 1 To colIds.Count
        arrIds(intCtr - 1) = colIds(intCtr)
      Next intCtr
    End If

    Return True

  End Function

  ''' <summary>
  ''' Returns True only when the named child exists, has non-empty text and GetBool accepts that
  ''' text. A missing or empty child returns False without touching fValue, so a caller can preset a
  ''' default value.
  ''' </summary>
  Private Function GetBoolChildValue(ByVal ndParent As System.Xml.XmlNode,
                                     ByVal strName As String,
                                     ByRef fValue As Boolean) As Boolean

    ' Initialize
    Dim strValue As String = ""

    If GetChildValue(ndParent, strName, strValue) Then
      If GetBool(strValue, fValue) Then Return True
    End If

    Return False

  End Function

  ''' <summary>
  ''' Same contract as GetBoolChildValue, using GetInt. intValue is left untouched when the child is
  ''' missing or empty.
  ''' </summary>
  Private Function GetIntChildValue(ByVal ndParent As System.Xml.XmlNode,
                                    ByVal strName As String,
                                    ByRef intValue As Integer) As Boolean

    ' Initialize
    Dim strValue As String = ""

    If GetChildValue(ndParent, strName, strValue) Then
      If GetInt(strValue, intValue) Then Return True
    End If

    Return False

  End Function
    ''' <summary>
    ''' A child element that exists but has empty inner text returns False, the same as a missing
    ''' child. In both cases strValue comes back as "".
    ''' </summary>
    Private Function GetChildValue(ByVal ndParent As System.Xml.XmlNode,
                                 ByVal strName As String,
                                 ByRef strValue As String) As Boolean

        Dim objChildNode As System.Xml.XmlNode

        ' Initialize
        strValue = ""

        objChildNode = GetChildNode(ndParent, strName)
        If Not objChildNode Is Nothing Then
            strValue = objChildNode.InnerText
            If (Not strValue = "") Then Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Builds two reports that mostly share the same lines. objStartStats goes to the event log and
    ''' carries extra blank-line separators plus the PAM endpoint details. objDebugStartStats goes
    ''' to WriteToLog. The method does not return until g_fShutdown is set, so it holds its calling
    ''' thread for the life of the service.
    ''' </summary>
    Private Sub StartServer()

    Dim objStartStats As New System.Text.StringBuilder
    Dim objDebugStartStats As New System.Text.StringBuilder

    Dim strLine As String
    If g_strNewUserPersonGroup = "" Then
      strLine = "New Velocity users are NOT configured to be added to a person group"
    Else
      strLine = "New Velocity users will be added to person group '" & g_strNewUserPersonGroup & "'"
    End If
    objStartStats.AppendLine(strLine)
    objDebugStartStats.AppendLine(strLine)

    ' A Nothing result leaves the FASCN line out of both reports.
    Dim arrUdfs() As CConfig.CFascnUDF = GetFascnUdfsForNewThread(m_htFascnUdfs)
    If Not arrUdfs Is Nothing Then
      strLine = "PIV FASCN fields will be saved to the following UDFs: " &
                 GetFascnUdfsFieldNumbers(arrUdfs)
      objStartStats.AppendLine(vbCrLf & strLine)
      objDebugStartStats.AppendLine(strLine)
    End If

    ' Make a copy of the PIV-I UUID UDF object for each thread
    Dim objUuidUdf As CConfig.CUuidUDF = GetUuidUdfForNewThread(m_objUuidUdf)
    If Not objUuidUdf Is Nothing Then
      strLine = "PIV-I UUID field will be saved to the following UDF: " & objUuidUdf.m_lngUdf
      objStartStats.AppendLine(strLine)
      objDebugStartStats.AppendLine(strLine)
    End If

    ' A Nothing message number array means there is no filter. ProcessNornetroTransaction passes
    ' that Nothing on to each worker in the same way.
    If m_arrMessageNumbers Is Nothing Then
      objStartStats.AppendLine(vbCrLf & "NORNETRO data will be processed for all incoming NORNETRO transactions")
      objDebugStartStats.AppendLine("NORNETRO data will be processed for all incoming NORNETRO transactions")
    Else
      objStartStats.AppendLine(vbCrLf & "NORNETRO data will be processed for incoming NORNETRO transactions with " _
                               & "the following message numbers: '" & GetNORNETROMessageNumbersValue() _
                               & "'" & vbCrLf)
      objDebugStartStats.AppendLine("NORNETRO data will be processed for incoming NORNETRO transactions with the following message numbers: '" & GetNORNETROMessageNumbersValue() & "'")
    End If

    If g_fCheckPivCert Then
      strLine = "PIV AuthCert data will be checked for each user!"
    Else
      strLine = "PIV AuthCert data will NOT be checked for each user"
    End If
    objStartStats.AppendLine(strLine)
    objDebugStartStats.AppendLine(strLine)

    If g_fCheckCardCert Then
      strLine = "CARD AuthCert data will be checked for each user!"
    Else
      strLine = "CARD AuthCert data will NOT be checked for each user"
    End If
    objStartStats.AppendLine(strLine)
    objDebugStartStats.AppendLine(strLine)

    If g_fUpdateExistingUserCerts Then
      strLine = "AuthCert data will be updated for all existing users"
    Else
      strLine = "AuthCert data will NOT be updated for existing users"
    End If
    objStartStats.AppendLine(strLine)
    objDebugStartStats.AppendLine(strLine)

        ' Add Certificate Library Info
        Dim strSdkVersion As String = ""
        Dim strError As String = ""
        ' Certificate API details are reported only when at least one of the PIV or CARD
        ' certificate checks is enabled.
        If g_fCheckPivCert Or g_fCheckCardCert Then
      ' Stays empty when the API is neither Corestreet nor Evsator.
      Dim strApi As String = ""
      If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
        strApi = "CORESTREET"
      ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
        strApi = "EVSATOR"
      End If
      objStartStats.AppendLine("CheckCert API is: '" & strApi & "'")
      objDebugStartStats.AppendLine("CheckCert API is: '" & strApi & "'")

      strLine = "CertValidator assembly is: " & GetCertValidatorFile()
      objStartStats.AppendLine(strLine)
      objDebugStartStats.AppendLine(strLine)

      If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
        AppendLines(objStartStats, objDebugStartStats, "Evsator SystemId is: '" & g_strEvsatorSystemId & "'")
        AppendLines(objStartStats, objDebugStartStats, "Evsator CertCheck timeout is: '" & g_intEvsatorTimeout & "'")
        ' Only the SCVP and OCSP check types add type and URL lines. Any other type value adds
        ' neither.
        If g_eCheckCertType = enCheckCertType.ctScvp Then
          AppendLines(objStartStats, objDebugStartStats, "Evsator CheckCert type is: 'SCVP'")
          AppendLines(objStartStats, objDebugStartStats, "Evsator SCVP Url is: '" & g_strEvsatorScvpUrl & "'")
        ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
          AppendLines(objStartStats, objDebugStartStats, "Evsator CheckCert type is: 'OCSP'")
          AppendLines(objStartStats, objDebugStartStats, "Evsator OCSP Urls are: " & GetEvsatorOcspUrlString())
        End If
        ' strSdkVersion and strError are reused for each version query below, and each call
        ' overwrites them.
        If Not GetEvsatorVersionInfo(strSdkVersion, strError) Then
          strLine = "GetEvsatorVersionInfo failed with error: " & strError
        Else
          strLine = "Evsator API version is: " & strSdkVersion
        End If
        objStartStats.AppendLine(strLine)
        objDebugStartStats.AppendLine(strLine)
      End If
    End If

    Dim strPivIStartStats As String = ""

    If g_fCreateCredentials Then
      strLine = "A PIV credential will be created for each user using credential template " _
                & "id '" & m_intCredentialTemplateId & "'"
      ' A template id of zero or less is reported as PIV-I not being configured.
      If m_intPivICredentialTemplateId > 0 Then
        strPivIStartStats = "A PIV-I credential will be created for each PIV-U user using credential " _
                            & "template id '" & m_intPivICredentialTemplateId & "'"
      Else
        strPivIStartStats = "PIV-I credentials are not configured"
      End If
    Else
      strLine = "A PIV credential will NOT be created for each user"
      strPivIStartStats = "A PIV-I credential will NOT be created for each PIV-I user"
    End If
    objStartStats.AppendLine(strLine)
    objStartStats.AppendLine(strPivIStartStats)

    objDebugStartStats.AppendLine(strLine)
    objDebugStartStats.AppendLine(strPivIStartStats)

    If m_fCheckPivIAgencyCodeOnly Then
      strLine = "PIV-I cards will be determined by checking AgencyCode ONLY"
    Else
      strLine = "PIV-I cards will be determined by checking " _
                & "AgencyCode, SystemCode and CredentialNumber values"
    End If
    objStartStats.AppendLine(strLine)
    objDebugStartStats.AppendLine(strLine)

    If Not GetSdkVersionInfo(strSdkVersion, strError) Then
      AppendLines(objStartStats, objDebugStartStats,
                  "GetSdkVersionInfo failed with error: " & strError)
    Else
      AppendLines(objStartStats, objDebugStartStats, "Velocity Adapter version is: " & strSdkVersion)
    End If

    ' Velocity Host
    If Not GetEMSupportVersionInfo(strSdkVersion, strError) Then
      AppendLines(objStartStats, objDebugStartStats,
                  "GetEMSupportVersionInfo failed with error: " & strError)
    Else
      AppendLines(objStartStats, objDebugStartStats, "TorvodorEMSupport version is: " & strSdkVersion)
    End If

    ' PAM Api Enrolment
    If g_fDoPamEnrollment Then
      objStartStats.AppendLine("PAM enrollment is turned ON")
      objStartStats.Append(GetPamApiEndpointsLogInfo())
    Else
      objStartStats.AppendLine("PAM enrollment is turned OFF")
    End If

        ' A size of zero or less is reported as not set, and the backup count is then left out.
        If g_lngMaxLogFileSize > 0 Then
            strLine = "Max Log Size = " & g_lngMaxLogFileSize & " MB, Log Backup Count = " & g_lngMaxBackupLogFiles
        Else
            strLine = "Max Log Size is not set!"
        End If
    objStartStats.AppendLine(strLine)
    objDebugStartStats.AppendLine(strLine)

    WriteToEventLog("Torvodor AlveZa Process started successfully." & vbCrLf &
                    objStartStats.ToString(),
                    EventLogEntryType.Information)
        WriteToLog(objDebugStartStats.ToString, True)

    objStartStats = Nothing
    objDebugStartStats = Nothing

    ' Log Service Starting In Database
    Dim objDb As EnrollmentDatabase = GetDbObject()
        Dim strVddkError As String = ""
        ' A failure here is written to both logs but does not stop startup. Initialization below
        ' is still reported as successful.
        If Not LogEnrollmentEventToVelocity(objDb, New CUnattendedEnrollmentEvent.CServiceStartingEvent("UnattenedEnrollment"), strVddkError) Then
            strVddkError = "LogEnrollmentEventToVelocity failed on startup: " & strVddkError
      WriteToEventLog(strVddkError, EventLogEntryType.Error)
      WriteToLog(strVddkError & vbCrLf, True)
    End If

    ' Success is reported only after both startup reports are written and the database event has
    ' been attempted.
    Dim objSuccess As New CInitInfo(True)
    SetInitInfo(objSuccess)

        ' Because the loop polls, a shutdown request is noticed within about one second.
        Do Until g_fShutdown
      ' Wait indefinitely until someone flags the shutdown bit,
      ' waking each second to check for the shutdown bit being set
      Threading.Thread.Sleep(1000)
      If g_fShutdown Then Exit Do
    Loop

  End Sub

    ''' <summary>
    ''' Quotes each configured URL and joins them with "; ". For example, {a, b} becomes "'a'; 'b'".
    ''' Both an empty array and Nothing give "".
    ''' </summary>
    Private Function GetEvsatorOcspUrlString() As String

        ' Build the semicolon separated list of urls
        If g_arrEvsatorOcspUrls IsNot Nothing Then
            Dim strResult As New System.Text.StringBuilder
            For intCtr As Integer = 0 To g_arrEvsatorOcspUrls.Length - 1
                If intCtr > 0 Then strResult.Append("; ")
                strResult.Append("'" & g_arrEvsatorOcspUrls(intCtr) & "'")
            Next
            Return strResult.ToString()
        End If

        ' If nothing configured, just retun blank
        Return ""

    End Function

  ''' <summary>
  ''' Appends the same line to both reports so the event-log and debug-log versions stay in step.
  ''' </summary>
  Private Sub AppendLines(ByVal sbStats As System.Text.StringBuilder,
                          ByVal sbDebugStats As System.Text.StringBuilder,
                          ByVal strLine As String)

    sbStats.AppendLine(strLine)
    sbDebugStats.AppendLine(strLine)

  End Sub

  ''' <summary>
  ''' Reads the WCF client section from the application configuration. Its default, unnamed property
  ''' holds the endpoint collection. Endpoints are numbered from 1 in the order they are enumerated,
  ''' giving lines such as "endpoint #1: name=..., address=...".
  ''' </summary>
  Private Function GetPamApiEndpointsLogInfo() As String

    Dim objResult As New System.Text.StringBuilder

    ' Get the endpoint collection from the client config section
    Dim endpoints As ChannelEndpointElementCollection = CType(CType(ConfigurationManager.GetSection("system.serviceModel/client"), ClientSection).ElementInformation.Properties("").Value, ChannelEndpointElementCollection)
    ' Exactly one endpoint gets the singular wording, and every other count gets the plural.
    If endpoints.Count = 1 Then
      objResult.AppendLine("1 PAM API client endpoint was found in the app.config file!")
    Else
      objResult.AppendLine(endpoints.Count & " PAM API client endpoints were found in the app.config file!")
    End If

    ' Loop through the client child element (the endpoints), displaying the requested attribute values
    Dim endpoint As ChannelEndpointElement
    Dim intCtr As Integer = 0
    For Each endpoint In endpoints
      intCtr += 1
      objResult.AppendLine(vbTab & "endpoint #" & intCtr & ": name=" & endpoint.Name & ", address=" & endpoint.Address.ToString)
    Next

    Return objResult.ToString

  End Function

  ''' <summary>
  ''' Returns as soon as the worker thread starts. The Collection items are, in order: the
  ''' transaction data, the thread itself, the FASCN UDF array, the UUID UDF, the message number
  ''' array and the database object.
  ''' </summary>
  Public Sub ProcessNornetroTransaction(ByVal objData As CEnroller.CNornetroTransactionData)

    ' The worker's entry point takes one Object argument, which receives the Collection passed to
    ' Start below.
    Dim objNewThread As New Threading.Thread(AddressOf ProcessNORNETROListenerTransaction)

    Dim objParams As New Collection
    objParams.Add(objData)
    objParams.Add(objNewThread)

    ' Make a copy of the fascn udf objects for each thread
    Dim arrUdfs() As CConfig.CFascnUDF = GetFascnUdfsForNewThread(m_htFascnUdfs)
    objParams.Add(arrUdfs)

    ' Make a copy of the PIV-I UUID UDF object for each thread
    Dim objUuidUdf As CConfig.CUuidUDF = GetUuidUdfForNewThread(m_objUuidUdf)
    objParams.Add(objUuidUdf)

    ' Nothing here means no message number filter. StartServer logs that case as processing all
    ' NORNETRO transactions. Otherwise the member array is copied element by element so the thread
    ' never shares it.
    Dim arrMessageNumbers() As Long = Nothing
    If Not m_arrMessageNumbers Is Nothing Then
      ' The copy gives the worker its own array with the same bounds. For example, {10, 20}
      ' becomes a new two-element array holding 10 and 20.
      ReDim arrMessageNumbers(UBound(m_arrMessageNumbers))
      For lngIndex As Long = 0 To UBound(m_arrMessageNumbers)
        arrMessageNumbers(lngIndex) = m_arrMessageNumbers(lngIndex)
      Next lngIndex
    End If
    ' The item is added even when it is Nothing, so the database object always stays in the sixth
    ' position.
    objParams.Add(arrMessageNumbers)

    ' Make sure the array isn't released by the following statements as it may be used
    ' in a different thread
    Erase arrMessageNumbers

    ' Create a new database object for the new thread
    Dim objDb As EnrollmentDatabase = GetDbObject()
    objParams.Add(objDb)

    ' After Start the Collection belongs to the worker. Clearing the local variables below does
    ' not affect the references the thread already holds.
    objNewThread.Start(objParams)

    objParams = Nothing
    objNewThread = Nothing

  End Sub

  ''' <summary>
  ''' Returns a new CUuidUDF built from the original's m_lngUdf, so each worker has its own object.
  ''' Only that UDF number is carried over, and a Nothing input returns Nothing.
  ''' </summary>
  Private Function GetUuidUdfForNewThread(ByVal objOrigUdf As CConfig.CUuidUDF) As CConfig.CUuidUDF

    Dim objResult As CConfig.CUuidUDF = Nothing
    If Not objOrigUdf Is Nothing Then
      objResult = New CConfig.CUuidUDF(objOrigUdf.m_lngUdf)
    End If

    Return objResult

  End Function

  ''' <summary>
  ''' Uses the same hand-off pattern as ProcessNornetroTransaction but starts
  ''' ProcessBraveVanTransaction. The copies are made here, on the calling thread, before the worker
  ''' starts.
  ''' </summary>
  Public Sub ProcessDalrivexTransaction(ByVal objData As CEnroller.CDalrivexTransactionData)

    Dim objNewThread As New Threading.Thread(AddressOf ProcessBraveVanTransaction)

    ' Unlike the NORNETRO path, no message numbers are added, so the database object is the fifth item
    ' here and the sixth there.
    Dim objParams As New Collection
    objParams.Add(objData)
    objParams.Add(objNewThread)

    ' Make a copy of the fascn udf objects for each thread
    Dim arrUdfs() As CConfig.CFascnUDF = GetFascnUdfsForNewThread(m_htFascnUdfs)
    objParams.Add(arrUdfs)

    ' Make a copy of the PIV-I UUID UDF object for each thread
    Dim objUuidUdf As CConfig.CUuidUDF = GetUuidUdfForNewThread(m_objUuidUdf)
    objParams.Add(objUuidUdf)

    ' Create a new database object for the new thread
    Dim objDb As EnrollmentDatabase = GetDbObject()
    objParams.Add(objDb)

    objNewThread.Start(objParams)

    objParams = Nothing
    objNewThread = Nothing

  End Sub

  ''' <summary>
  ''' Builds a connection string that uses Windows integrated authentication, then passes it on with
  ''' the application role credentials and both credential template ids. For example, server S and
  ''' database D give "Server=S;Database=D;Trusted_Connection=yes;Connect Timeout=15;Pooling=False".
  ''' </summary>
  Private Function GetDbObject() As EnrollmentDatabase

    Dim objTemp = "Server=" & m_strSqlServer & ";" _
                  & "Database=" & m_strDb & ";" _
                  & "Trusted_Connection=yes"
    ' With Pooling=False every call opens an unpooled connection that waits at most 15 seconds
    ' to connect.
    objTemp &= ";Connect Timeout=15;Pooling=False"
    Return New EnrollmentDatabase(objTemp,
                   m_strAppRole, m_strAppRolePassword,
                   m_strDb, m_strSqlServer,
                   m_intCredentialTemplateId, m_intPivICredentialTemplateId)

  End Function

  ''' <summary>
  ''' Joins the filter numbers with commas and no spaces, for use in the startup report. For
  ''' example, {3, 7, 12} gives "3,7,12", and a Nothing array gives "".
  ''' </summary>
  Private Function GetNORNETROMessageNumbersValue() As String

    If m_arrMessageNumbers Is Nothing Then Return ""

    Dim sbList As New System.Text.StringBuilder

    For lngIndex As Long = 0 To UBound(m_arrMessageNumbers)
      If lngIndex > 0 Then
        sbList.Append(",")
      End If

      sbList.Append(m_arrMessageNumbers(lngIndex))
    Next lngIndex


    Return sbList.ToString

  End Function

  ''' <summary>
  ''' Formats each UDF as FieldName=UDF#number, separated by ", ". For example, fields A on UDF 4
  ''' and B on UDF 5 give "A=UDF#4, B=UDF#5". Each entry contains "=UDF#", so the separator test is
  ''' false only before the first entry.
  ''' </summary>
  Private Function GetFascnUdfsFieldNumbers(ByVal arrUdfs() As CConfig.CFascnUDF) As String

    If arrUdfs Is Nothing Then Return ""

    Dim sbList As New System.Text.StringBuilder

    For Each fscnUdf As CConfig.CFascnUDF In arrUdfs
      If Not sbList.ToString() = "" Then sbList.Append(", ")
      sbList.Append(fscnUdf.FieldName & "=UDF#" & fscnUdf.m_lngUdf)
    Next

    Return sbList.ToString()

  End Function

  ''' <summary>
  ''' Works like GetFascnUdfsFieldNumbers but also includes each UDF's current m_strValue in quotes.
  ''' For example: "A has UDF#4 and value 'x'".
  ''' </summary>
  Private Function GetFascnUdfsFieldNumbersAndValues(ByVal arrUdfs() As CConfig.CFascnUDF) As String

    If arrUdfs Is Nothing Then Return ""

    Dim sbList As New System.Text.StringBuilder

    For Each fscnUdf As CConfig.CFascnUDF In arrUdfs
      If Not sbList.ToString() = "" Then sbList.Append(", ")
      sbList.Append(fscnUdf.FieldName & " has UDF#" & fscnUdf.m_lngUdf & " and value '" & fscnUdf.m_strValue & "'")
    Next

    Return sbList.ToString()

  End Function

#End Region

End Class
