' Gathers the per-request helpers that the service's worker threads use. They find where a request
' message ends, pull values from the request XML (message number, access flag, FASCN fields, GUID,
' auth certificates, printed info, facial image) and fill the caller's FASCN and UUID UDF objects.
' They also format error reports for the event log, the file log and the LoadEnrollment…ToVelocity
' calls. Most functions return False with a reason in strError, and callers prefix that reason and
' pass it upward. Shared state is the thread counter guarded by g_mThreadCount, and the fixed temp
' image files guarded by g_mFile, which callers must hold around GetFacialImage.
Imports System.IO
Imports System.Xml
Imports CertSdk

Partial Friend Class ServiceFunctions

    ''' <summary>
    ''' dt is only assigned when True is returned. On failure the caller's value is left unchanged.
    ''' </summary>
    Private Function LoadExpirationDate(ByVal strDate As String, ByRef dt As Date, ByRef strError As String) As Boolean
        strError = ""

        If strDate = "" Then
            strError = "Date value is blank"
            Return False
        ElseIf Not IsDate(strDate) Then
            strError = "'" + strDate + "' is not a recognized date value"
            Return False
        End If

        ' IsDate has already accepted the text, so CDate will not throw here. Both parse using the
        ' current culture's date rules.
        dt = CDate(strDate)

        Return True
    End Function

    ''' <summary>
    ''' Finds where a request ends: the first ChrW(1) marker or, failing that, the first blank line
    ''' (two NewLines). The marker takes priority even if a blank line comes earlier.
    ''' </summary>
    Private Function CheckEndOfRequest(ByVal strMsg As String, ByRef lngEndIndex As Long) As Boolean
        lngEndIndex = InStr(strMsg, ChrW(1))

        If lngEndIndex > 0 Then
            ' InStr is 1-based, so subtracting one gives the count of characters before the
            ' terminator. For "ab" & ChrW(1), InStr returns 3 and lngEndIndex becomes 2.
            lngEndIndex = lngEndIndex - 1
            Return True
        End If

        lngEndIndex = InStr(strMsg, Environment.NewLine + Environment.NewLine) 'vbCrLf
        If lngEndIndex > 0 Then
            lngEndIndex = lngEndIndex - 1
            Return True
        End If

        Return False
    End Function


#Region "Thread and Server Shutdown Functions"
    ''' <summary>
    ''' g_lngThreadCount is shared by all worker threads, so each change is made under
    ''' g_mThreadCount. Every call here should be matched by a DecrementThreadCount when the thread
    ''' finishes.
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

#End Region

    ''' <summary>
    ''' The return value and fFacialImageFound together give three outcomes. True means bmp was
    ''' built. False with the flag False means no image was sent. False with the flag True means an
    ''' image was present but was bad. LoadPivData relies on this difference.
    ''' </summary>
    Private Function GetFacialImage(ByVal ndRoot As XmlNode, ByRef strError As String, _
                                    ByRef fFacialImageFound As Boolean, ByRef bmp As Drawing.Bitmap) As Boolean

        strError = ""
        fFacialImageFound = False
        bmp = Nothing

        Dim ndeFacialImage As XmlNode = ndRoot.SelectSingleNode("facialImage")
        If ndeFacialImage Is Nothing Then
            strError = "facialImage data not found"
            Return False
        End If

        Dim strFacialImage As String = ndeFacialImage.InnerText
        If strFacialImage = "" Then
            strError = "facialImage data not found"
            Return False
        End If

        ' Set before decoding so that any later failure is reported as a bad image rather than a
        ' missing one.
        fFacialImageFound = True

        Dim bImageData() As Byte = Nothing
        On Error Resume Next
        bImageData = Convert.FromBase64String(strFacialImage)
        If Err.Number <> 0 Then
            bImageData = Nothing
        End If
        On Error GoTo 0

        If bImageData Is Nothing Then
            strError = "Error converting Base64 image data to binary image"
            Return False
        End If

        ' The first signature is tried first; the commented JPEG start marker is used only when
        ' the first is absent. lngImageStart is the zero-based offset of the first match, and
        ' bytes before it are dropped.
        Dim bPosIdentifier() As Byte = {&H0, &H0, &H0, &HC, &H6A, &H50, 32, 32, &HD, &HA, &H87, &HA, &H0, &H0, &H0, &H14, &H66, &H74, &H79, &H70, &H6A, &H70, &H32}
        Dim lngImageStart As Long
        'Also look for JPEG image start: 0xFF, 0xD8, 0xFF, 0xE0
        Dim bJpegStart() As Byte = {&HFF, &HD8, &HFF, &HE0}
        Dim fIsJpeg As Boolean = False
        If Not FindBytes(bImageData, bPosIdentifier, lngImageStart) Then
            If FindBytes(bImageData, bJpegStart, lngImageStart) Then
                fIsJpeg = True
            Else
                strError = "JPEG 2000 header not found"
                Return False
            End If
        End If

        ' Scans backwards from the last byte, stopping just past the matched signature, and takes
        ' the last 0xFE byte as the end. For a 1000-byte buffer with a 23-byte signature at offset
        ' 10, indices 999 down to 33 are checked.
        Dim lngIndex As Long = bImageData.Length - 1
        Dim fEndFound As Boolean = False
        If Not fIsJpeg Then
            While lngIndex >= lngImageStart + bPosIdentifier.Length
                'Search backwards for the 0xFE end tag
                If bImageData(lngIndex) = &HFE Then
                    fEndFound = True
                    Exit While
                End If
                lngIndex -= 1
            End While
        Else
            While lngIndex >= lngImageStart + bJpegStart.Length
                If bImageData(lngIndex) = &HFE Then
                    fEndFound = True
                    Exit While
                End If
                lngIndex -= 1
            End While
        End If

        If Not fEndFound Then
            strError = "'0xFE' end tag not found"
            Return False
        End If

        'Save the facial image to appropriate file type: .jpg (not j2k) if new format had skipped over actual JP2 type header
        Dim strNewFileExt As String
        If fIsJpeg Then
            strNewFileExt = ".jpg"
        Else
            strNewFileExt = ".j2k"
        End If
        ' The file name is fixed and sits in the executable's folder, so concurrent calls would
        ' overwrite each other's file. LoadPivData holds g_mFile around this call for that reason.
        Dim strFacialImageFileName As String = FilePathOnly(Reflection.Assembly.GetExecutingAssembly().Location) + "newImage" + strNewFileExt
        Dim fs As FileStream = New FileStream(strFacialImageFileName, FileMode.Create)
        On Error Resume Next
        ' Writes from the signature up to, but not including, the 0xFE byte. If the signature is
        ' at 10 and the 0xFE byte is at 500, 490 bytes are written, covering offsets 10 through
        ' 499.
        fs.Write(bImageData, lngImageStart, lngIndex - lngImageStart)
        If Err.Number <> 0 Then
            strError = "Error writing user image to temp file: '" & strFacialImageFileName & "'; Error #" & Err.Number & ", " & Err.Description
            fs.Close()
            Return False
        End If
        On Error GoTo 0
        fs.Close()

        'imagex will handle JP2 image, and can save to JPG
        Dim objImageX As Object = CreateObject("ImageX.CImageX.1")
        Dim strNewJpegFilePath As String = FilePathOnly(strFacialImageFileName) + "newImage.jpg"

        On Error Resume Next
        objImageX.Load(strFacialImageFileName)
        If Err.Number <> 0 Then
            strError = "Error loading JPEG2000 image from temp file: '" & strFacialImageFileName & "'; Error #" & Err.Number & ", " & Err.Description
        Else
            Dim abImage As Object = Nothing
            abImage = objImageX.SaveToMemory("JPG")
            Dim stm As New MemoryStream(CType(abImage, Byte()))

            bmp = New Drawing.Bitmap(stm)
            ' Under Resume Next, this single check also catches failures in SaveToMemory, the
            ' Byte() cast and the MemoryStream, not just in the Bitmap constructor.
            If Err.Number <> 0 Then
                strError = "Error converting JPEG2000 image to JPG image; Error #" & Err.Number & ", " & Err.Description
            End If
        End If
        On Error GoTo 0

        objImageX = Nothing

        ' strError stays empty only when the load and the conversion both succeeded. It is the
        ' only success signal after the COM steps.
        If strError <> "" Then Return False

        Return True

    End Function


    ' Return True if bFind is found in bSearch, and return index of start byte of match in bSearch
    Private Function FindBytes(ByVal bSearch() As Byte, ByVal bFind() As Byte, ByRef lngIndex As Long) As Boolean

        ' lngIndex stays -1 whenever no match is found.
        lngIndex = -1

        ' Example: searching {1,2,3,2,4} for {2,4}. At index 1 the next byte 3 does not match, but
        ' at index 3 the next byte 4 matches, so lngIndex becomes 3.
        For intIndex1 As Long = 0 To bSearch.Length - 1
            If (bSearch(intIndex1) = bFind(0)) Then
                'First byte found OK then check the rest for a match
                Dim fFound As Boolean = True
                For intIndex2 As Long = 1 To bFind.Length - 1
                    ' Returns False at once the first time a first-byte match sits too near the
                    ' end to hold the rest of bFind. If the loop completes, the function falls
                    ' through and returns the default False.
                    If (intIndex1 + intIndex2 > bSearch.Length - 1) Then
                        'The rest of bFind cannot fit in bSearch anymore
                        Return False
                    End If
                    If (bSearch(intIndex1 + intIndex2) <> bFind(intIndex2)) Then
                        'No match here...
                        fFound = False
                        Exit For
                    End If
                Next
                If ( fFound ) Then
                    lngIndex = intIndex1
                    Return True
                End If
            End If
        Next

    End Function
#Region "Save Log Data Functions"
    Private Sub WriteAllThreadInfo(ByVal sbInfo As System.Text.StringBuilder, Optional ByVal objDb As EnrollmentDatabase = Nothing)
        WriteToLog(sbInfo.ToString() + Environment.NewLine, True) 'Write the current accumulated thread info to the log
    End Sub

    ''' <summary>
    ''' Reports the error line to the Windows event log. The file log gets the accumulated sbInfo
    ''' first, if any, then the error line, so the context comes before the error.
    ''' </summary>
    Private Sub WriteThreadError(ByVal sbInfo As System.Text.StringBuilder, ByVal strError As String, ByVal strClientInfo As String, Optional ByVal objDb As EnrollmentDatabase = Nothing)
        MyFunctions.WriteToEventLog("ERROR for client " + strClientInfo + "; " + strError, EventLogEntryType.Error)
        If (sbInfo.ToString() <> "") Then WriteToLog(sbInfo.ToString(), True)
        WriteToLog("ERROR for client " + strClientInfo + "; " + strError + Environment.NewLine, True) 'vbCrLf
    End Sub

    ''' <summary>
    ''' Does the same logging as WriteThreadError, then records a CRegistrationFailedEvent through
    ''' LogEnrollmentErrorToVelocity. If that logging fails, the failure is only written to both
    ''' logs and is not returned to the caller.
    ''' </summary>
    Private Sub WriteThreadAndVelocityEventError(ByVal sbInfo As System.Text.StringBuilder, ByVal strError As String, ByVal strClientInfo As String, _
             ByVal lngNornetroMessageNumber As Long, ByVal strClientIP As String, ByVal objDb As EnrollmentDatabase)
        MyFunctions.WriteToEventLog("ERROR for client " + strClientInfo + "; " + strError, EventLogEntryType.Error)
        If (sbInfo.ToString() <> "") Then WriteToLog(sbInfo.ToString(), True)
        WriteToLog("ERROR for client " + strClientInfo + "; " + strError + Environment.NewLine, True) 'vbCrLf

        Dim strErrorLogEvent As String = ""
        Dim objEvent As Object = New CUnattendedEnrollmentEvent.CRegistrationFailedEvent("UnattenedEnrollment", lngNornetroMessageNumber, strClientIP, strError)
        If Not LogEnrollmentErrorToVelocity(objDb, objEvent, strErrorLogEvent) Then
            strErrorLogEvent = "LogEnrollmentErrorToVelocity failed for client " + strClientInfo + "; " + strErrorLogEvent
            MyFunctions.WriteToEventLog(strErrorLogEvent, EventLogEntryType.Error)
            WriteToLog(strErrorLogEvent + Environment.NewLine, True) 'vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as WriteThreadAndVelocityEventError. The event carries fAccessGranted instead
    ''' of a message number and goes through LogDalrivexEnrollmentErrorToVelocity.
    ''' </summary>
    Private Sub WriteDalrivexThreadAndVelocityEventError(ByVal sbInfo As System.Text.StringBuilder, ByVal strError As String, ByVal strClientInfo As String, _
             ByVal fAccessGranted As Boolean, ByVal strClientIP As String, ByVal objDb As EnrollmentDatabase)
        MyFunctions.WriteToEventLog("ERROR for client " + strClientInfo + "; " + strError, EventLogEntryType.Error)
        If (sbInfo.ToString() <> "") Then WriteToLog(sbInfo.ToString(), True)
        WriteToLog("ERROR for client " + strClientInfo + "; " + strError + Environment.NewLine, True) 'vbCrLf

        Dim strErrorLogEvent As String = ""
        Dim objEvent As Object = New CUnattendedEnrollmentEvent.CDalrivexRegistrationFailedEvent("UnattenedEnrollment", fAccessGranted, strClientIP, strError)
        If Not LogDalrivexEnrollmentErrorToVelocity(objDb, objEvent, strErrorLogEvent) Then
            strErrorLogEvent = "LogDalrivexEnrollmentErrorToVelocity failed for client " + strClientInfo + "; " + strErrorLogEvent
            MyFunctions.WriteToEventLog(strErrorLogEvent, EventLogEntryType.Error)
            WriteToLog(strErrorLogEvent + Environment.NewLine, True) 'vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Same logging pattern, but records a CUpdateDalriVexCertsFailedEvent through the general
    ''' LogEnrollmentEventToVelocity call.
    ''' </summary>
    Private Sub WriteDalrivexThreadAndUpdateVelocityCertsEventError(ByVal sbInfo As System.Text.StringBuilder, ByVal strError As String, ByVal strClientInfo As String, ByVal strDalrivexIP As String, ByVal objDb As EnrollmentDatabase)
        MyFunctions.WriteToEventLog("ERROR for client " + strClientInfo + "; " + strError, EventLogEntryType.Error)
        If (sbInfo.ToString() <> "") Then WriteToLog(sbInfo.ToString(), True)
        WriteToLog("ERROR for client " + strClientInfo + "; " + strError + Environment.NewLine, True) 'vbCrLf

        Dim strErrorLogEvent As String = ""
        Dim objEvent As Object = New CUnattendedEnrollmentEvent.CUpdateDalriVexCertsFailedEvent("UnattenedEnrollment", strDalrivexIP, strError)
        If Not LogEnrollmentEventToVelocity(objDb, objEvent, strErrorLogEvent) Then
            strErrorLogEvent = "LogEnrollmentEventToVelocity failed for client " + strClientInfo + "; " + strErrorLogEvent
            MyFunctions.WriteToEventLog(strErrorLogEvent, EventLogEntryType.Error)
            WriteToLog(strErrorLogEvent + Environment.NewLine, True) 'vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Same logging pattern, but records a CUpdateNornetroCertsFailedEvent through
    ''' LogEnrollmentEventToVelocity.
    ''' </summary>
    Private Sub WriteNornetroThreadAndUpdateVelocityCertsEventError(ByVal sbInfo As System.Text.StringBuilder, ByVal strError As String, ByVal strClientInfo As String, ByVal strNornetroIP As String, ByVal objDb As EnrollmentDatabase)
        MyFunctions.WriteToEventLog("ERROR for client " + strClientInfo + "; " + strError, EventLogEntryType.Error)
        If (sbInfo.ToString() <> "") Then WriteToLog(sbInfo.ToString(), True)
        WriteToLog("ERROR for client " + strClientInfo + "; " + strError + Environment.NewLine, True) 'vbCrLf

        Dim strErrorLogEvent As String = ""
        Dim objEvent As Object = New CUnattendedEnrollmentEvent.CUpdateNornetroCertsFailedEvent("UnattenedEnrollment", strNornetroIP, strError)
        If Not LogEnrollmentEventToVelocity(objDb, objEvent, strErrorLogEvent) Then
            strErrorLogEvent = "LogEnrollmentEventToVelocity failed for client " + strClientInfo + "; " + strErrorLogEvent
            MyFunctions.WriteToEventLog(strErrorLogEvent, EventLogEntryType.Error)
            WriteToLog(strErrorLogEvent + Environment.NewLine, True) 'vbCrLf
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds a one-line summary of the UDF mappings for logs, for example "X has UDF #5 and value
    ''' 'a', Y has UDF #6 and value 'b'". A Nothing array gives an empty string.
    ''' </summary>
    Private Function GetFascnUdfsFieldValues(ByVal arrUdfs As CConfig.CFascnUDF()) As String
        If arrUdfs Is Nothing Then Return ""

        Dim sb As New System.Text.StringBuilder()
        For Each objUdf As CConfig.CFascnUDF In arrUdfs
            If sb.ToString() <> "" Then sb.Append(", ")
            sb.Append(objUdf.FieldName + " has UDF #" + CStr(objUdf.m_lngUdf) + " and value '" + objUdf.m_strValue + "'")
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Parses one reader request. It validates the UDF configuration, reads the reader IP and the
    ''' FASCN fields, applies the agency filter, checks for PIV-I (requiring a GUID), then decodes
    ''' the certificates. arrFascnUdfs and objUuidUdf are filled in place, so their m_strValue
    ''' fields hold this request's values after the call. Fields missing from the request keep
    ''' whatever values the objects held before.
    ''' </summary>
    Private Function LoadReaderCertData(ByVal fIsDalrivex As Boolean, ByVal sbInfo As System.Text.StringBuilder, ByVal doc As XmlDocument, _
             ByVal arrFascnUdfs As CConfig.CFascnUDF(), ByVal objUuidUdf As CConfig.CUuidUDF, _
             ByRef strReaderIP As String, ByRef strAllFascnInfo As String, ByRef fIsPivI As Boolean, _
             ByRef bPivCert() As Byte, ByRef bCardCert() As Byte, ByRef strError As String) As Boolean

        strError = ""
        strReaderIP = ""
        strAllFascnInfo = ""
        fIsPivI = False
        bPivCert = Nothing
        bCardCert = Nothing

        Dim ndRoot As XmlNode = MyXmlFunctions.GetRootNode(doc)
        If ndRoot Is Nothing Then
            If fIsDalrivex Then strError = "DalriVex Xml data not found" Else strError = "NORNETRO Xml data not found"
            Return False
        End If

        ' The UDF numbers are validated before any values are copied into them, so a bad
        ' configuration stops the request before any UDF object is changed.
        If Not ValidFascnUdfsFound(arrFascnUdfs, strError) Then
            strError = "ValidFascnUdfsFound failed with error: " + strError
            Return False
        End If

        'Retrieve the card reader IP address that is used in device status reports
        Dim nd As XmlNode = ndRoot.SelectSingleNode("readerIP")
        ' readerIP is optional; it stays empty when the element is absent.
        If nd IsNot Nothing Then strReaderIP = nd.InnerText

        Dim strAgencyCode As String = ""
        Dim strSystemCode As String = ""
        Dim strCredentialNumber As String = ""
        Dim sbAllFascnInfo As New System.Text.StringBuilder

        Dim ndFascn As XmlNode = ndRoot.SelectSingleNode("fascn")
        If ndFascn IsNot Nothing Then
            For Each ndeChild As XmlNode In ndFascn.ChildNodes
                If ndeChild.NodeType = XmlNodeType.Element Then
                    Dim strFieldValue As String = ndeChild.InnerText
                    Dim eType As CConfig.enFascnFields = CConfig.enFascnFields.ffUNDEFINED
                    '* CS - Credential Series
                    '* ICI - Individual Credential Issue
                    '* PI - Person Identifier
                    '* OC - Organizational Category
                    '* OI - Organizational Identifier
                    '* POA - Person/Organization Association
                    Select Case ndeChild.Name
                        Case "agencyCode" : eType = CConfig.enFascnFields.ffAgencyCode
                        Case "systemCode" : eType = CConfig.enFascnFields.ffSystemCode
                        Case "credentialNumber" : eType = CConfig.enFascnFields.ffCredentialNumber
                        Case "cs" : eType = CConfig.enFascnFields.ffCredentialSeries
                        Case "ici" : eType = CConfig.enFascnFields.ffCredentialCode
                        Case "pi" : eType = CConfig.enFascnFields.ffPersonId
                        Case "oc" : eType = CConfig.enFascnFields.ffOrgCategory
                        Case "oi" : eType = CConfig.enFascnFields.ffOrgId
                        Case "poa" : eType = CConfig.enFascnFields.ffPersonOrgAssoc
                    End Select
                    ' Only recognised element names pass this check. Any other child name keeps
                    ' ffUNDEFINED and is left out of both the UDF values and strAllFascnInfo.
                    If CInt(eType) <> 0 Then 'Use all fields for now
                        'Find udf for this field type
                        For Each objUdf As CConfig.CFascnUDF In arrFascnUdfs
                            ' Every UDF configured for this field receives the value, so two UDFs
                            ' mapped to the same field both get it. If an element appears twice,
                            ' the later value wins.
                            If objUdf.m_eField = eType Then objUdf.m_strValue = strFieldValue
                        Next

                        If sbAllFascnInfo.ToString() <> "" Then sbAllFascnInfo.Append(", ")
                        sbAllFascnInfo.Append(CConfig.CFascnUDF.GetFieldName(eType) + "='" + strFieldValue + "'")

                        Select Case eType
                            Case CConfig.enFascnFields.ffAgencyCode
                                strAgencyCode = strFieldValue
                            Case CConfig.enFascnFields.ffSystemCode
                                strSystemCode = strFieldValue
                            Case CConfig.enFascnFields.ffCredentialNumber
                                strCredentialNumber = strFieldValue
                        End Select
                    End If
                End If
            Next

            If sbInfo IsNot Nothing Then sbInfo.AppendLine("fascn xml data that was loaded is: " & Environment.NewLine & MyXmlFunctions.FormatXml(ndFascn.OuterXml) & Environment.NewLine)
        Else
            If sbInfo IsNot Nothing Then sbInfo.AppendLine("no fascn xml data was found!")
        End If

        'Just adding agency code, system code, CNum to filter FASCN info added to log files
        strAllFascnInfo = sbAllFascnInfo.ToString()
        sbAllFascnInfo = Nothing

        ' The filter is compared with the card's trimmed agency code. A mismatch is written to the
        ' file log and returns False with the filter and the code in strError.
        If m_filterByAgencyCode AndAlso m_agencycodeFilter.CompareTo(strAgencyCode.Trim()) <> 0 Then
            strError = "Agency Code Filter mismatch. Filter: " + " " + m_agencycodeFilter + " and card agency code is: " + strAgencyCode + ":" + strError
            WriteToLog("Skipping card because the Agency Code Filter does not match", True)
            Return False
        End If

        #Region "Determine if PIV-I User"

        ' A PIV-I result adds two requirements: a valid UUID UDF and a non-empty, Base64-decodable
        ' guid element. The decoded GUID is stored as hex text in objUuidUdf.m_strValue.
        fIsPivI = CConfig.IsPivIUser(m_fCheckPivIAgencyCodeOnly, strAgencyCode, strSystemCode, strCredentialNumber)
        If fIsPivI Then
            'Always require a Uuid for a PIV-I user
            If Not ValidUuidUdfFound(objUuidUdf, strError) Then
                strError = "ValidUuidUdfFound failed with error: " + strError
                Return False
            End If

            Dim ndGuid As XmlNode = ndRoot.SelectSingleNode("guid")
            If ndGuid Is Nothing Then
                strError = "guid data not found"
                Return False
            End If

            If ndGuid.InnerText = "" Then
                strError = "guid data is blank"
                Return False
            End If

            Dim bGuid() As Byte = Nothing
            Try
                bGuid = Convert.FromBase64String(ndGuid.InnerText)
            Catch ex As Exception
                strError = "Exception converting GUID from Base64 string: " + ex.Message
                Return False
            End Try

            If bGuid Is Nothing Then
                strError = "Converting GUID from Base64 string returned NULL value"
                Return False
            End If

            objUuidUdf.m_strValue = CConfig.GetHexString(bGuid)
            bGuid = Nothing
        End If

        #End Region

        #Region "Get Reader Cert: PIV Auth Cert or DalriVex Auth Cert"

        Dim fNoPivDataFound As Boolean
        ' GetAuthCert must run before the OrElse reads fNoPivDataFound, because it sets that flag.
        ' A missing certificate is allowed here; only one that is present but cannot be decoded
        ' fails the request.
        If Not (GetAuthCert(ndRoot, True, bPivCert, fNoPivDataFound, strError) OrElse fNoPivDataFound) Then
            strError = "GetAuthCert failed for PIV cert with error: " + strError
            Return False
        End If

        Dim fNoCardDataFound As Boolean
        If Not (GetAuthCert(ndRoot, False, bCardCert, fNoCardDataFound, strError) OrElse fNoCardDataFound) Then
            strError = "GetAuthCert failed for Card cert with error: " + strError
            Return False
        End If

        ' At least one of the two certificates must be present, even though each is optional by
        ' itself.
        If fNoPivDataFound And fNoCardDataFound Then
            strError = "PIV cert and Card cert data were not found"
            Return False
        End If

        #End Region

        Return True
    End Function

    ''' <summary>
    ''' lngMessageNumber is set to -1 before any check, so it stays -1 on every failure path.
    ''' GetLong decides which texts count as numbers.
    ''' </summary>
    Private Function LoadMessageNumber(ByVal ndRoot As XmlNode, ByRef lngMessageNumber As Long, ByRef strError As String) As Boolean
        strError = ""
        lngMessageNumber = -1
        If ndRoot Is Nothing Then
            strError = "xml data not found"
            Return False
        End If

        Dim ndMessageNumber As XmlNode = ndRoot.SelectSingleNode("messageNumber")
        If ndMessageNumber Is Nothing Then
            strError = "'messageNumber' not found in xml data"
            Return False
        End If

        If Not GetLong(ndMessageNumber.InnerText, lngMessageNumber) Then
            strError = "Unrecognized NORNETRO Message Number value '" + ndMessageNumber.InnerText + "'"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' fAccessGranted defaults to False and stays False on every failure path. GetBool decides
    ''' which texts are accepted.
    ''' </summary>
    Private Function LoadAccessGranted(ByVal ndRoot As XmlNode, ByRef fAccessGranted As Boolean, ByRef strError As String) As Boolean
        strError = ""
        fAccessGranted = False
        If ndRoot Is Nothing Then
            strError = "xml data not found"
            Return False
        End If

        Dim ndAccessGranted As XmlNode = ndRoot.SelectSingleNode("accessGranted")
        If ndAccessGranted Is Nothing Then
            strError = "'accessGranted' not found in xml data"
            Return False
        End If

        If Not GetBool(ndAccessGranted.InnerText, fAccessGranted) Then
            strError = "Unrecognized accessGranted value '" + ndAccessGranted.InnerText + "'"
            Return False
        End If

        Return True
    End Function

    'If fIgnoreImageError is false then it will return false if there is an error with the facial image
    'If fIgnoreImageError is true this will return true as long as the PrintedInfo data was loaded without error even if there is an image error
    '  In this case strImageError can be checked to check for an image error
    Private Function LoadPivData(ByVal ndRoot As XmlNode, ByVal sbInfo As System.Text.StringBuilder, _
           ByRef bmpPhoto As Drawing.Bitmap, ByRef printedInfo As CPrintedInfo, ByRef strError As String, _
           Optional ByVal fIgnoreImageError As Boolean = True, Optional ByRef strImageError As String = "") As Boolean

        strError = ""
        printedInfo = Nothing
        bmpPhoto = Nothing
        strImageError = ""
        If ndRoot Is Nothing Then
            strError = "no data found"
            Return False
        End If

        Dim fFacialImageFound As Boolean

        ' GetFacialImage writes and reads fixed temp file names, so only one thread may run it at
        ' a time. The Finally releases the mutex even if it throws.
        g_mFile.WaitOne() 'serialize image processing
        Dim fImageLoaded As Boolean
        Try
            fImageLoaded = GetFacialImage(ndRoot, strImageError, fFacialImageFound, bmpPhoto)
        Finally
            g_mFile.ReleaseMutex()
        End Try
        ' When no facialImage is present, fFacialImageFound is False and loading continues with
        ' bmpPhoto Nothing. strImageError then still holds GetFacialImage's "not found" text.
        If Not fImageLoaded Then
            If fFacialImageFound Then
                If Not fIgnoreImageError Then
                    strError = "GetFacialImage failed with error: " + strImageError
                    Return False
                End If
                'if fIgnoreImageError then just ignore the error (since the image is not needed for enrollments/updates)
                strImageError = "GetFacialImage failed with error: " + strImageError
                bmpPhoto = Nothing
                'Allow PrintedInfo to still load below.
            End If
        End If

        ' printedInfo is assigned before LoadFromXml, so on failure the caller still receives a
        ' CPrintedInfo object and False.
        printedInfo = New CPrintedInfo()
        Dim ndPrintedInfo As XmlNode = Nothing
        If Not printedInfo.LoadFromXml(ndRoot, ndPrintedInfo, strError) Then
            strError = "Unable to load PrintedInfo data, LoadFromXml failed with error: " + strError
            If ndPrintedInfo IsNot Nothing Then strError += "; " + "PrintedInfo xml that was loaded is: " & Environment.NewLine & _
                MyXmlFunctions.FormatXml(ndPrintedInfo.OuterXml) & Environment.NewLine
            Return False
        End If

        ' On success this relies on LoadFromXml having set ndPrintedInfo.
        If sbInfo IsNot Nothing Then sbInfo.AppendLine("PrintedInfo xml that was loaded is: " & Environment.NewLine & _
            MyXmlFunctions.FormatXml(ndPrintedInfo.OuterXml) & Environment.NewLine)

        Return True
    End Function

    ''' <summary>
    ''' fNoDataFound separates a missing or empty element (True, strError empty) from a decode
    ''' failure (False, strError set). LoadReaderCertData uses this to treat absence as allowed.
    ''' </summary>
    Private Function GetAuthCert(ByVal ndRoot As XmlNode, ByVal fPivCert As Boolean, ByRef bAuthCert() As Byte, ByRef fNoDataFound As Boolean, ByRef strError As String) As Boolean
        strError = ""
        fNoDataFound = False
        bAuthCert = Nothing
        Dim strTagName As String
        If fPivCert Then
            strTagName = "authCert"
        Else
            strTagName = "cardAuthCert"
        End If
        Dim ndAuthCert As XmlNode = ndRoot.SelectSingleNode(strTagName)
        If ndAuthCert Is Nothing Then
            fNoDataFound = True
            Return False
        End If

        Dim strAuthCert As String = ndAuthCert.InnerText
        If strAuthCert = "" Then
            fNoDataFound = True
            Return False
        End If

        On Error Resume Next
        bAuthCert = Convert.FromBase64String(strAuthCert)
        If Err.Number <> 0 Then
            strError = "Error converting Base64 encoded AuthCert to binary data; Error #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Return True
    End Function

    ''' <summary>
    ''' Each configured UDF must have a positive number; the first bad one is named in strError. An
    ''' empty array passes because the loop never runs.
    ''' </summary>
    Private Function ValidFascnUdfsFound(ByVal arrFascnUdfs As CConfig.CFascnUDF(), ByRef strError As String) As Boolean
        strError = ""
        If arrFascnUdfs Is Nothing Then
            strError = "FASCN udfs required: udfs not found"
            Return False
        End If

        For Each objFascn As CConfig.CFascnUDF In arrFascnUdfs
            With objFascn
                If .m_lngUdf <= 0 Then
                    strError = "Invalid UDF number found for FASCN udf with type: '" + .FieldName + "'; number must be > 0"
                    Return False
                End If
            End With
        Next

        Return True
    End Function

    ''' <summary>
    ''' Used only for PIV-I users, where a UUID UDF with a positive number is mandatory.
    ''' </summary>
    Private Function ValidUuidUdfFound(ByVal objUuidUdf As CConfig.CUuidUDF, ByRef strError As String) As Boolean
        strError = ""
        If objUuidUdf Is Nothing Then

            strError = "UUID udf is null"
            Return False
        End If

        If objUuidUdf.m_lngUdf <= 0 Then
            strError = "Invalid UDF number found for UUID udf; number must be > 0"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Splits a display name. "Last, First M" gives last "Last" and first "First", dropping
    ''' everything after the first space following the comma. "First Last" splits at the first
    ''' space. A single word becomes the first name only.
    ''' </summary>
    Private Sub ParseFirstLastName(ByVal strName As String, ByRef strFirst As String, ByRef strLast As String)
        strFirst = ""
        strLast = ""

        If strName = "" Then Exit Sub

        Dim lngCommaIndex As Integer = InStr(strName, ",")
        If lngCommaIndex > 0 Then
            Dim strRight As String = Trim(Mid(strName, lngCommaIndex + 1))
            Dim lngSpaceIndex As Integer = InStr(strRight, " ")
            ' The last name is taken from before the comma without trimming, while the part after
            ' the comma is trimmed before splitting.
            strLast = Left(strName, lngCommaIndex - 1)
            strFirst = If(lngSpaceIndex > 0, Left(strRight, lngSpaceIndex - 1), strRight)
            Exit Sub
        End If

        Dim lngSpaceIndex2 As Long = InStr(strName, " ")
        If lngSpaceIndex2 > 0 Then
            strFirst = Trim(Mid(strName, 1, lngSpaceIndex2 - 1))
            strLast = Trim(Mid(strName, lngSpaceIndex2 + 1))
            Exit Sub
        End If

        strFirst = strName
    End Sub

    ''' <summary>
    ''' sbInfo is used without a Nothing check, unlike in LoadPivData and LoadReaderCertData, so
    ''' callers must pass a builder. intNewId is -1 unless AddUser sets it.
    ''' </summary>
    Private Function SaveNewUser(ByVal objDb As EnrollmentDatabase, ByVal strFirstName As String, ByVal strLastName As String, ByRef sbInfo As System.Text.StringBuilder, ByRef intNewId As Integer, ByRef strError As String) As Boolean
        strError = ""
        intNewId = -1
        If Not AddUser(objDb, strFirstName, strLastName, intNewId, strError) Then
            strError = "ERROR adding new user: " + strError
            Return False
        End If

        sbInfo.AppendLine("New velocity user created with id '" + CStr(intNewId) + "'")
        Return True
    End Function

End Class
