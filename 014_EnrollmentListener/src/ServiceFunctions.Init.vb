' DoInit prepares the service at start-up by building a fresh runtime XML configuration: it
' imports the children of six configuration roots loaded earlier under one new "config" element,
' then reads from it into shared fields. Those fields cover the connection endpoint, message
' numbers, FASCN and UUID UDF assignments, certificate-check settings, database settings and log
' limits. Unless m_fIgnoreEnrollmentListener is set, it then writes the UDF assignments to a
' database config table and records each write in sbEnrollmentUiUdfInfo. Any failure sets strError
' and returns False at once, so fields assigned before that point keep their new values.
' GetAllFascnUdfs supplies the fixed field order for those writes, LoadMessageNumbers parses the
' comma list, and GetConfigValue reads a child element's text.
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography
Imports System.Numerics
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Asn1.X9
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Crypto.Generators
Imports System.Xml
Imports AlveZa
Imports System.ServiceModel
Imports EnrollListener

Partial Friend Class ServiceFunctions

    '***********************************************************************
    'Function: DoInit
    'Purpose: this function carries out various initialization tasks for the service
    '***********************************************************************
    Private Function DoInit(ByRef sbEnrollmentUiUdfInfo As StringBuilder, ByRef strError As String) As Boolean

        'output to enrollment ui udf info which contains the udf data values that need to be set in the enrollment ui when responding to matches

        Dim strPort As String = ""
        ' Receives the parsed numbers from LoadMessageNumbers; it stays Nothing when the
        ' configured text holds no numbers, which is when the defaults below are used.
        Dim arrMessageNumbers() As Long

        'Clear udf info to be shared with the enrollment ui
        sbEnrollmentUiUdfInfo = New StringBuilder


        ' Set by LoadMessageNumbers when the value is empty or contains only separators and
        ' spaces; it selects the default message numbers.
        Dim fNoData As Boolean

        ' Cleared first so that a successful run returns an empty error string.
        strError = ""

        ' Both mutexes are created before any logging or other work in this method.
        CreateMutex(g_mThreadCount)
        CreateMutex(g_mFile)

        ' A line of 150 asterisks marks where each start-up begins in the log.
        WriteToLog(vbCrLf & New String("*"c, 150) & vbCrLf, True)
        WriteToLog("Torvodor EnrollmentListener Process is starting at: " & Now.ToString, True)

        '-------------------------------------------------------------------------------

        m_docConfig = New XmlDocument
        ' A new document is created on every call, so nodes imported by an earlier initialization
        ' are not carried into this one.
        Dim ndRoot As XmlNode = m_docConfig.CreateElement("config")
        m_docConfig.AppendChild(ndRoot)

        'Copy all data from the config part documents captured during service static load into the runtime configuration document 
        If g_ndConfigRoot Is Nothing Then
            ' A missing root aborts before any later roots are imported.
            strError = "app config root data not set"
            Return False
        End If

        ' ImportNode with deep set to True copies each child and all its descendants into
        ' m_docConfig. A node owned by another XmlDocument cannot be appended directly.
        For Each ndChild As XmlNode In g_ndConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
        Next ndChild

        If g_ndFascnConfigRoot Is Nothing Then
            strError = "Fascn config root data not set"
            Return False
        End If

        For Each ndChild As XmlNode In g_ndFascnConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
        Next ndChild

        If g_ndUuidConfigRoot Is Nothing Then
            strError = "uuid config root data not set"
            Return False
        End If

        For Each ndChild As XmlNode In g_ndUuidConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
        Next ndChild

        If g_ndVelocityConfigRoot Is Nothing Then
            strError = "Velocity config root data not set"
            Return False
        End If

        For Each ndChild As XmlNode In g_ndVelocityConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
        Next ndChild

        If g_ndCertCheckConfigRoot Is Nothing Then
            strError = "CertCheck config root data not set"
            Return False
        End If

        For Each ndChild As XmlNode In g_ndCertCheckConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
        Next ndChild

        If g_ndPamConfigRoot Is Nothing Then
            strError = "PAM enrollment config root data not set"
            Return False
        End If

        For Each ndChild As XmlNode In g_ndPamConfigRoot.ChildNodes
            ndRoot.AppendChild(m_docConfig.ImportNode(ndChild, True))
        Next ndChild

        ' Reused for both the "fascnUdfs" and "uuidUdfs" sections.
        Dim ndChildConfig As XmlNode = Nothing

        'load CMS ip address (required)
        g_strIP = GetConfigValue(ndRoot, "ip")
        ' The ip value is required in every mode, including renewal-only.
        If g_strIP = "" Then
            strError = "'ip' value not found"
            Return False
        End If

        'load CMS port number required
        strPort = GetConfigValue(ndRoot, "port")
        ' The port is required and parsed only when the enrollment listener runs; otherwise
        ' g_intPort is left as it was.
        If Not m_fIgnoreEnrollmentListener Then
            'when not running as a local renewal-only type instance we want the recently nornetro'd phones enrollment listener port to be set.
            If strPort = "" Then
                strError = "'port' value not found"
                Return False
            Else
                If Not GetInt(strPort, g_intPort) Then
                    strError = "'port' value not a valid integer: '" & strPort & "'"
                    Return False
                End If
            End If
        End If

        'load CertCheckService port number 
        g_intCertCheckPort = -1
        ' certCheckPort is optional: an absent or empty element leaves the -1 set above, while a
        ' non-integer value is an error.
        strPort = GetConfigValue(ndRoot, "certCheckPort")
        If strPort <> "" Then
            If Not GetInt(strPort, g_intCertCheckPort) Then
                strError = "'certCheckPort' value not a valid integer: '" & strPort & "'"
                Return False
            End If
        End If

        'load the message numbers (optional; default just has two matching numbers)
        Dim strMessageNumbers As String = GetConfigValue(ndRoot, "nornetroMessageNumbers")
        arrMessageNumbers = Nothing
        ' On failure, the message from LoadMessageNumbers is prefixed with the setting name.
        If Not LoadMessageNumbers(strMessageNumbers, arrMessageNumbers, fNoData, strError) Then
            strError = "Error loading 'nornetroMessageNumbers' value: " & strError
            Return False
        Else
            'could have been blank
            If fNoData Then
                'just use defaults
                ReDim arrMessageNumbers(1)
                ' Input such as "" or " , , " yields no numbers, so the array becomes the two
                ' default entries.
                arrMessageNumbers(0) = 2006
                arrMessageNumbers(1) = 2010
            End If
            ' m_arrMessageNumbers is replaced only after parsing succeeded.
            m_arrMessageNumbers = arrMessageNumbers
        End If

        'load the FASCN udfs
        Dim htFascnFieldUDFs As New Hashtable
        ' m_htFascnUdfs is keyed by UDF number, while htFascnFieldUDFs is keyed by field and later
        ' supplies the values written to the config table.
        ndChildConfig = GetChildNode(ndRoot, "fascnUdfs")
        Dim eField As CConfig.enFascnFields
        Dim lngUdf As Long
        Dim objFascnUdf As CConfig.CFascnUDF

        If Not ndChildConfig Is Nothing Then
            For Each ndCurrent As XmlNode In ndChildConfig.ChildNodes
                If ndCurrent.NodeType = XmlNodeType.Element Then
                    ' Non-element children such as comments or whitespace, and nodes that
                    ' LoadFascnUdfNode rejects, are skipped without an error.
                    If CConfig.LoadFascnUdfNode(ndCurrent, eField, lngUdf) Then
                        ' One UDF number may not serve two fields; the check runs against every
                        ' entry already in m_htFascnUdfs.
                        If m_htFascnUdfs.ContainsKey(lngUdf) Then
                            objFascnUdf = DirectCast(m_htFascnUdfs.Item(lngUdf), CConfig.CFascnUDF)
                            strError = "FASCN field '" & CConfig.CFascnUDF.GetFieldName(eField) & "' with UDF #" & lngUdf & " conflicts " _
                                 & "with previously set FASCN field '" & CConfig.CFascnUDF.GetFieldName(objFascnUdf.m_eField) & "'; both have the same UDF"

                            Return False
                        End If

                        objFascnUdf = New CConfig.CFascnUDF(eField, lngUdf)
                        ' One field may appear with several distinct UDF numbers, and all of them
                        ' are stored here. For example, agency code with UDF 5 and then UDF 7 puts
                        ' both into m_htFascnUdfs, but only 5 goes into htFascnFieldUDFs.
                        m_htFascnUdfs.Add(lngUdf, objFascnUdf)

                        'keep the first udf loaded for each field
                        If Not htFascnFieldUDFs.ContainsKey(eField) Then
                            'add new
                            htFascnFieldUDFs.Add(eField, objFascnUdf)
                        End If

                    End If
                End If
            Next ndCurrent
        End If

        ' At least one FASCN UDF is required unless running as a renewal-only instance.
        If m_htFascnUdfs.Count = 0 AndAlso (Not m_fIgnoreEnrollmentListener) Then
            strError = "'fascnUdfs' values not loaded from config file"
            Return False
        End If

        'load the uuid udfs
        ndChildConfig = GetChildNode(ndRoot, "uuidUdfs")
        Dim objUuidUDF As CConfig.CUuidUDF
        Dim objConflictUdf As CConfig.CFascnUDF
        Dim lngUuidUdf As Long

        If Not ndChildConfig Is Nothing Then
            For Each ndCurrent As XmlNode In ndChildConfig.ChildNodes
                If ndCurrent.NodeType = XmlNodeType.Element Then
                    If CConfig.LoadUuidUdfNode(ndCurrent, lngUuidUdf) Then
                        ' A UUID UDF number must not collide with any FASCN UDF number. Repeated
                        ' UUID entries are not checked against each other.
                        If m_htFascnUdfs.ContainsKey(lngUuidUdf) Then
                            objConflictUdf = DirectCast(m_htFascnUdfs.Item(lngUuidUdf), CConfig.CFascnUDF)
                            strError = "UUID UDF #" & lngUuidUdf & " conflicts " _
                                 & "with previously set FASCN field '" & CConfig.CFascnUDF.GetFieldName(objConflictUdf.m_eField) & "'; both have the same UDF"
                            Return False
                        End If

                        objUuidUDF = New CConfig.CUuidUDF(lngUuidUdf)

                        ' Each accepted uuid node overwrites m_objUuidUdf, so the last valid node
                        ' wins.
                        m_objUuidUdf = objUuidUDF
                    End If
                End If
            Next ndCurrent
        End If


        ' When the setting is absent or unreadable, the flag is forced to False rather than
        ' keeping an earlier value.
        If Not GetBoolConfigValue(ndRoot, "uuidAgencyCodeOnly", m_fCheckPivIAgencyCodeOnly) Then
            m_fCheckPivIAgencyCodeOnly = False
        End If

        Dim strCertValidatorPath As String = ""
        g_strCertValidatorAssemblyPath = ""
        strCertValidatorPath = GetConfigValue(ndRoot, "certValidatorPath")
        ' The configured path is normalized by GetValidPathString. An empty result falls back to
        ' the "CertValidator\" folder under AppPath().
        strCertValidatorPath = GetValidPathString(strCertValidatorPath)
        If strCertValidatorPath <> "" Then
            g_strCertValidatorAssemblyPath = strCertValidatorPath
        End If

        If g_strCertValidatorAssemblyPath = "" Then g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"

        ' Enrollment cert checks default to on; they are turned off only by an
        ' "enrollmentCertCheck" element whose text GetBool parses as false.
        g_fDoEnrollmentCertChecks = True

        Dim ndXml As XmlNode
        Dim fEnrollmentCertCheck As Boolean

        ndXml = GetChildNode(ndRoot, "enrollmentCertCheck")
        If Not ndXml Is Nothing AndAlso GetBool(ndXml.InnerText, fEnrollmentCertCheck) Then
            g_fDoEnrollmentCertChecks = fEnrollmentCertCheck
        End If

        Dim strCertCheckApi As String = ""
        Dim strEvsatorType As String = ""

        ' certCheckApi is required. It is compared case-insensitively through LCase, and only the
        ' two names below are accepted.
        ndXml = GetChildNode(ndRoot, "certCheckApi")
        If ndXml Is Nothing Then
            strError = "'certCheckApi' value not found; must be one of either 'corestreet' or 'evsator'"
            Return False
        End If

        strCertCheckApi = ndXml.InnerText
        Select Case LCase(strCertCheckApi)
            Case "corestreet"
                g_eCheckCertApi = enCheckCertApi.cmCorestreet
            Case "evsator"
                g_eCheckCertApi = enCheckCertApi.cmEvsator
            Case Else
                strError = "Unrecognized value: '" & strCertCheckApi & "' found for 'certCheckApi'; must be one of either 'corestreet' or 'evsator'"
                Return False
        End Select

        ' The remaining certificate-check settings are read only for this API choice; the other
        ' choice leaves those globals untouched.
        If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
            ndXml = GetChildNode(ndRoot, "certCheckType")
            If ndXml Is Nothing Then
                strError = "'certCheckType' value not found; must be one of either 'ocsp' or 'scvp' or 'cpv'"
                Return False
            End If

            strEvsatorType = ndXml.InnerText
            Select Case LCase(strEvsatorType)
                ' Each type accepts its name in any case or its digit; for example "SCVP" and "1"
                ' both select ctScvp.
                Case "ocsp", "0"
                    g_eCheckCertType = enCheckCertType.ctOcsp
                Case "scvp", "1"
                    g_eCheckCertType = enCheckCertType.ctScvp
                Case "cpv", "2"
                    g_eCheckCertType = enCheckCertType.ctCPV
                Case Else
                    strError = "Unrecognized value '" & strEvsatorType & "' found for 'checkCertType'; must be one of either 'ocsp', 'scvp' or 'cpv'"
                    Return False
            End Select

            Dim intTimeout As Integer
            ' A name-only XPath here matches a child element of ndRoot named certCheckTimeout.
            ndXml = ndRoot.SelectSingleNode("certCheckTimeout")
            ' A missing, non-integer or non-positive timeout leaves g_intEvsatorTimeout
            ' unchanged.
            If Not ndXml Is Nothing AndAlso GetInt(ndXml.InnerText, intTimeout) AndAlso intTimeout > 0 Then
                g_intEvsatorTimeout = intTimeout
            End If

            ' The system id is read from the file named by GetCertValidatorFile and is quoted in
            ' the license error messages below, which helps with supplying a matching license.
            If Not CEvsaTor.GetEvsatorSystemId(GetCertValidatorFile, g_strEvsatorSystemId, strError) Then
                strError = "GetEvsatorSystemId failed: " & strError
                Return False
            End If

            ndXml = GetChildNode(ndRoot, "evsatorLicense")
            If ndXml Is Nothing Then
                strError = "'evsatorLicense' value not found; current API system id is: " & g_strEvsatorSystemId
                Return False
            End If

            g_strEvsatorLicense = ndXml.InnerText
            ' The license must be present and non-empty.
            If g_strEvsatorLicense = "" Then
                strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                Return False
            End If

            Dim strScvpUrl As String = ""
            Dim strOcspUrls As String = ""

            strScvpUrl = GetConfigValue(ndRoot, "evsatorScvpUrl")
            strOcspUrls = GetConfigValue(ndRoot, "evsatorOcspUrls")
            WriteToLog("strOcspUrls=" & strOcspUrls, True)
            ' In scvp mode a URL that fails IsHttpUrl is ignored, and g_strEvsatorScvpUrl keeps
            ' its prior value. The error is raised only when that value is still empty.
            If g_eCheckCertType = enCheckCertType.ctScvp Then
                If IsHttpUrl(strScvpUrl) Then
                    g_strEvsatorScvpUrl = strScvpUrl
                End If
                If g_strEvsatorScvpUrl = "" Then
                    strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"
                    Return False
                End If
            ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
                If strOcspUrls <> "" Then

                    Dim arrOcspUrlStrings() As String = Split(strOcspUrls, "|")
                    Dim col As New Collection
                    Dim i As Integer

                    ' Split returns a zero-based array, while Collection indexes from 1, hence i -
                    ' 1 in the copy below.
                    For i = 0 To UBound(arrOcspUrlStrings)
                        If IsHttpUrl(arrOcspUrlStrings(i)) Then
                            col.Add(arrOcspUrlStrings(i))
                        End If
                    Next i

                    If col.Count > 0 Then

                        ReDim g_arrEvsatorOcspUrls(col.Count - 1)
                        For i = 1 To col.Count
                            g_arrEvsatorOcspUrls(i - 1) = CStr(col(i))
                        Next i

                    End If
                End If

                ' The array is rebuilt only when at least one valid URL was found; otherwise its
                ' prior contents are kept. Either way "lookupaia" is appended last, so the example
                ' above ends with three entries.
                If g_arrEvsatorOcspUrls Is Nothing Then
                    ReDim g_arrEvsatorOcspUrls(0)
                    g_arrEvsatorOcspUrls(0) = "lookupaia"
                Else
                    ReDim Preserve g_arrEvsatorOcspUrls(UBound(g_arrEvsatorOcspUrls) + 1)
                    g_arrEvsatorOcspUrls(UBound(g_arrEvsatorOcspUrls)) = "lookupaia"
                End If
            End If

        End If

        ' The resulting OCSP list is logged in every mode, not only OCSP mode.
        WriteToLog("OcspUrls=" & GetEvsatorOcspUrlString, True)

        ' Failure is detected through a non-empty strError, not through a return value.
        CConfig.LoadVelocityDbConfig(ndRoot, m_strDb, m_strSqlServer, m_strAppRole, m_strAppRolePassword, strError)
        If strError <> "" Then
            strError = "LoadVelocityDbConfig failed with error: " & strError
            Return False
        End If

        ' An empty database name falls back to a built-in default.
        If m_strDb = "" Then
            'When configuration file is loaded without db name we use
            'default.
            m_strDb = "Velocity"
        End If

        ' The SQL server name has no default and is required.
        If m_strSqlServer = "" Then
            strError = "'sqlServer' value not found"
            Return False
        End If

        Dim intValue As Integer

        ' maxLogSize must be positive and logBackupCount may be zero; a missing or out-of-range
        ' value keeps the previous setting. intValue is reused for both reads.
        If GetIntConfigValue(ndRoot, "maxLogSize", intValue) AndAlso intValue > 0 Then
            g_lngMaxLogFileSize = intValue
        End If
        If GetIntConfigValue(ndRoot, "logBackupCount", intValue) AndAlso intValue >= 0 Then
            g_lngMaxBackupLogFiles = intValue
        End If

        'Set to false initially we use the same config file but that can
        'have enrollment listener and pam enrollment listener options
        g_fDoPamEnrollment = False

        'Check to see if we are configured to run as a local renewal-only instance.
        'If we don't need an enrollment listener because we are configured to run
        'as a local renewal-only listener instance we skip creating the enrollment
        'listener database
        If Not m_fIgnoreEnrollmentListener Then
            'Need to create records in config table 
            Dim fOK As Boolean
            ' Both an exception and a False result abort initialization, each with its own
            ' message.
            Try
                fOK = Install.CreateConfigTable(m_strSqlServer, m_strDb, strError)
            Catch ex As Exception
                strError = "EnrollListener.Install.CreateConfigTable exception: " & ex.Message

                Return False
            End Try

            If Not fOK Then
                strError = "EnrollListener.Install.CreateConfigTable returned false result; error string returned is: '" & strError & "'"
                Return False
            End If

            'entries to EnrollmentListener.UserConfig table which are used to pass values to the .NET library
            'and/or unmanaged code including pcthread.lib and/or pcthreadcpp.dll which are used by the alveZaServer

            'note: while this udfs array is ordered according to CFascnUDF.m_eField ordering which is not the same ordering as
            'used by the pcThread library, I chose that ordering so that it seems to correspond with enFascnField enumeration.
            Dim arrUdfs() As CConfig.CFascnUDF = Nothing
            ' GetAllFascnUdfs returns nine placeholder entries with UDF 0; only their m_eField
            ' values are used, to fix the order and the key names.
            Call GetAllFascnUdfs(arrUdfs)

            'It is important that the arrUdfs items be ordered by m_eField enum so that we store
            'the udfs in the specified order
            Dim strValue As String
            Dim strKey As String
            ' Every one of the nine fields is written as key "udf" plus its config XML name. A
            ' field with no configured UDF is written with an empty value, so the table always
            ' holds all nine keys.
            For Each objUdf As CConfig.CFascnUDF In arrUdfs
                strKey = "udf" & CConfig.CFascnUDF.GetConfigXmlFieldName(objUdf.m_eField)
                strValue = ""
                If htFascnFieldUDFs.ContainsKey(objUdf.m_eField) Then
                    ' The first UDF number configured for the field is converted with CLng and
                    ' then implicitly to its string form.
                    strValue = CLng(CType(htFascnFieldUDFs.Item(objUdf.m_eField), CConfig.CFascnUDF).m_lngUdf)
                End If

                Try
                    fOK = Install.SetConfiguration(m_strSqlServer, m_strDb, strKey, strValue, strError)
                Catch ex As Exception
                    strError = "EnrollListener.Install.SetConfiguration exception for key '" & strKey & "' and value '" & strValue & "': " & ex.Message

                    Return False
                End Try

                If Not fOK Then
                    strError = "EnrollListener.Install.SetConfiguration returned false result for key '" & strKey & "'; error string returned is: '" & strError & "'"
                    Return False
                End If
                ' Each entry is added only after its write succeeded, so sbEnrollmentUiUdfInfo
                ' lists exactly the keys stored before any failure.
                sbEnrollmentUiUdfInfo.AppendLine("" & vbTab & "SetConfiguration called for key '" & strKey & "' and value '" & strValue & "'")
            Next

            strValue = ""
            strKey = "udfuuid"
            ' "udfuuid" is written empty when no UUID UDF was loaded or its number is not
            ' positive.
            If Not m_objUuidUdf Is Nothing AndAlso m_objUuidUdf.m_lngUdf > 0 Then
                strValue = CLng(m_objUuidUdf.m_lngUdf)
            End If

            Try
                fOK = Install.SetConfiguration(m_strSqlServer, m_strDb, strKey, strValue, strError)
            Catch ex As Exception
                strError = "EnrollListener.Install.SetConfiguration exception for key '" & strKey & "' and value '" & strValue & "': " & ex.Message

                Return False
            End Try

            If Not fOK Then
                strError = "EnrollListener.Install.SetConfiguration returned false result for key '" & strKey & "'; error string returned is: '" & strError & "'"
                Return False
            End If
            sbEnrollmentUiUdfInfo.AppendLine("" & vbTab & "SetConfiguration called for key '" & strKey & "' and value '" & strValue & "'")


            'save every restart of the service or app
            strKey = "uuidAgencyCodeOnly"
            ' The flag is stored as the text "true" or "false".
            If m_fCheckPivIAgencyCodeOnly Then strValue = "true" Else strValue = "false"

            Try
                fOK = Install.SetConfiguration(m_strSqlServer, m_strDb, strKey, strValue, strError)
            Catch ex As Exception
                strError = "EnrollListener.Install.SetConfiguration exception for key '" & strKey & "' and value '" & strValue & "': " & ex.Message

                Return False
            End Try

            If Not fOK Then
                strError = "EnrollListener.Install.SetConfiguration returned false result for key '" & strKey & "'; error string returned is: '" & strError & "'"
                Return False
            End If
            sbEnrollmentUiUdfInfo.AppendLine("" & vbTab & "SetConfiguration called for key '" & strKey & "' and value '" & strValue & "'")

        End If

        'done
        Return True
    End Function     'DoInit

    ''' <summary>
    ''' Builds a nine-element array of CFascnUDF in fixed field order, from agency code through the
    ''' second certificate CN, each with UDF 0. DoInit depends on this order when writing the config
    ''' table.
    ''' </summary>
    Private Shared Sub GetAllFascnUdfs(ByRef arrUdfs() As CConfig.CFascnUDF)

        arrUdfs = Nothing
        With New Collection

            Dim eField As CConfig.enFascnFields
            ' Each value from 1 to 9 matches a Case, so eField is never left at the 0 reset.
            For intField As Integer = 1 To 9
                eField = 0
                Select Case intField
                    Case 1
                        eField = CConfig.enFascnFields.ffAgencyCode
                    Case 2
                        eField = CConfig.enFascnFields.ffSystemCode
                    Case 3
                        eField = CConfig.enFascnFields.ffCredentialNumber
                    Case 4
                        eField = CConfig.enFascnFields.ffCredentialSeries
                    Case 5
                        eField = CConfig.enFascnFields.ffCredentialCode
                    Case 6
                        eField = CConfig.enFascnFields.ffPersonId
                    Case 7
                        eField = CConfig.enFascnFields.ffOrgCategory
                    Case 8
                        eField = CConfig.enFascnFields.ffCert1CN
                    Case 9
                        eField = CConfig.enFascnFields.ffCert2CN
                End Select
                ' Added without a key, so items are read back only by position.
                .Add(New CConfig.CFascnUDF(eField, 0), Nothing)
            Next intField

            ' Copies the one-based collection into a zero-based array, indexes 0 to 8.
            ReDim arrUdfs(.Count - 1)
            For intField As Integer = 1 To .Count
                arrUdfs(intField - 1) = DirectCast(.Item(intField), CConfig.CFascnUDF)
            Next intField

        End With 'New Collection

    End Sub     'GetAllFascnUdfs

#Region "Static Methods"

    '*************************************************************************
    'Function: LoadMessageNumbers
    'This functino takes a CSV list of message numbers (encoded as string)
    'and creates a matching array of longint values. 
    'Params:
    '   strValue - INPUT CSV list
    '   arrNumbers - OUTPUT array of longint
    '   strError - OUTPUT error string if something goes wrong
    'Returns: TRUE if OK, FALSE = error
    'NOTES
    '   1. Duplicates are removed
    '   2.  Returns arrNumbers = NOTHING if strValue contains no data
    '       (ie, returns TRUE if "" is passed in)
    '*************************************************************************
    Public Shared Function LoadMessageNumbers(ByVal strValue As String, ByRef arrNumbers() As Long, ByRef fBlankData As Boolean, ByRef strError As String) As Boolean
        ' Outputs are reset first, so an early return leaves arrNumbers as Nothing and fBlankData
        ' as False unless set below.
        strError = ""
        arrNumbers = Nothing
        fBlankData = False
        strValue = Trim(strValue)
        ' Blank input is not an error: the function returns True with fBlankData set.
        If strValue = "" Then
            fBlankData = True
            Return True
        End If

        ' Pieces are trimmed, empty ones skipped and duplicates dropped, keeping first-seen order.
        ' For example, " 2006, 2010,2006,,7 " gives 2006, 2010, 7.
        Dim arrValues() As String = Split(strValue, ",")
        Dim lngNumber As Long
        Dim col As New Collection
        Dim i As Long
        Dim colVals As New Hashtable
        Dim strVal As String

        For i = 0 To UBound(arrValues)
            strVal = Trim(arrValues(i))

            If strVal <> "" Then
                ' The first piece GetLong rejects aborts the parse, and arrNumbers stays Nothing.
                If Not GetLong(strVal, lngNumber) Then
                    strError = "Invalid value '" & strVal & "'"
                    Return False
                End If

                ' The Hashtable gives a fast duplicate test, while the Collection preserves
                ' insertion order for the output array.
                If Not colVals.ContainsKey(lngNumber) Then
                    col.Add(lngNumber)
                    colVals.Add(lngNumber, lngNumber)
                End If
            End If
        Next i

        ' Input made only of separators, such as ",,", counts as blank, just like an empty string.
        If col.Count = 0 Then
            fBlankData = True
        Else
            ReDim arrNumbers(col.Count - 1)
            For i = 1 To col.Count
                arrNumbers(i - 1) = col(i)
            Next i
        End If
        col = Nothing
        colVals = Nothing

        Return True
    End Function     'LoadMessageNumbers


#End Region

    '*************************************************************************
    'Function: GetConfigValue
    'Returns the inner text of the named child node of ndRoot ("" if not found)
    'and optionally the node itself
    '*************************************************************************
    Private Function GetConfigValue(ByVal ndRoot As XmlNode, ByVal strVar As String, Optional ByRef ndVar As XmlNode = Nothing) As String
        ' ndVar is reset so the caller gets Nothing whenever the element is not found.
        ndVar = Nothing
        If Not ndRoot Is Nothing Then
            Dim ndValue As XmlNode = GetChildNode(ndRoot, strVar)
            If Not ndValue Is Nothing Then
                ndVar = ndValue
                ' InnerText joins the text of all descendants of the element.
                Return ndValue.InnerText
            End If
        End If
        Return ""
    End Function     'GetConfigValue

End Class     'ServiceFunctions
