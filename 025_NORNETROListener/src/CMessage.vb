' Decodes binary reader messages into XML nodes, using field definitions held in an XML message
' catalogue, and builds or sends fixed-layout binary frames for reply and request messages.
' ParseMessageData finds the catalogue entry for a message number and hands each data definition
' to ParseData. ParseData resolves 1-based byte positions, which may be plain numbers or may be
' relative to the data end or to printed-info and facial-image offsets chosen by
' CheckCardDumpData, and then decodes the bytes by declared type through the Load* helpers. Parsed
' nodes, authentication certificate bytes, CHUID fields and stripped-character records return
' through ByRef parameters, and a debug summary goes to a StringBuilder. Every outgoing frame is
' assembled from GetMessageParts in the same order (header, message number, data length, data,
' footer), with AddDataToArray advancing a shared write index.
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Imports VB = Microsoft.VisualBasic

''' <summary>
''' All members are Shared and the only class-level member is a constant, so no state is kept
''' between calls and each method works purely on its arguments.
''' </summary>
Friend Class CMessage

    ''' <summary>
    ''' Passed to RaiseError by CreateNode to identify the class in which an invalid element name
    ''' was met.
    ''' </summary>
    Private Const CLASS_NAME As String = "CMessage"

    ''' <summary>
    ''' Returns False only when the message number is absent from docMessages or when ParseData
    ''' reports a definition failure. Per-field problems such as short data or undecodable bytes do
    ''' not fail the call; they are recorded as attributes on that field's node and listed in
    ''' sbDebugText. On success colNewMessageNodes holds one node per data definition, in catalogue
    ''' order, and every field indexes into the same bData buffer.
    ''' </summary>
    Public Shared Function ParseMessageData(
            ByRef bData() As Byte,
            ByVal docMessages As XmlDocument,
            ByVal intMessageNumber As Integer,
            ByRef strMessageDescription As String,
            ByRef colNewMessageNodes As Collection,
            ByRef strError As String,
            ByRef sbDebugText As StringBuilder,
            Optional ByRef bPivAuthCert() As Byte = Nothing,
            Optional ByRef bCardAuthCert() As Byte = Nothing,
            Optional ByRef objChuid As CChuidFuncs.CChuid = Nothing) _
            As Boolean

        ' Outputs are reset first so that an early False return never leaves values from a
        ' previous call in the caller's variables.
        strError = ""
        bPivAuthCert = Nothing
        bCardAuthCert = Nothing
        strMessageDescription = ""
        objChuid = Nothing
        ' A caller may pass Nothing and still receive the debug text, because the parameter is
        ' ByRef and the new builder is handed back.
        If sbDebugText Is Nothing Then sbDebugText = New StringBuilder

        ' Created fresh on each call, so nodes from an earlier call are not carried over into this
        ' result.
        colNewMessageNodes = New Collection

        'Data not found...
        Dim colNotFound As New Collection
        ' colErrors and colNotFoundDetail are always added to together, so item n of one describes
        ' item n of the other; the error report further down pairs them by index.
        Dim colNotFoundDetail As New Collection
        Dim colErrors As New Collection
        ' Stays Nothing until some field reports stripped characters, and then grows through
        ' AddStrippedFields.
        Dim arrStrippedFields() As CStrippedField = Nothing

        Dim ndMessage As XmlNode
        ' The XPath selects a message child of the catalogue root whose number attribute equals
        ' the requested number, e.g. message[@number='2006']; if several entries share a number,
        ' the first match is used.
        ndMessage = MyXmlFunctions.GetRootNode(docMessages).SelectSingleNode("message[@number='" & intMessageNumber.ToString & "']")
        If ndMessage Is Nothing Then
            strError = "unrecognized message number: '" & intMessageNumber.ToString & "'"
            Return False
        End If

        MyXmlFunctions.GetAttributeValue(ndMessage, "description", strMessageDescription, False)

        'Create a new Chuid object; to be populated by ParseData...
        objChuid = New CChuidFuncs.CChuid

        Dim ndList As XmlNodeList
        ' Each data child describes one field; fields are processed in document order and each one
        ' yields exactly one node in colNewMessageNodes.
        ndList = ndMessage.SelectNodes("data")

        Dim ndData As XmlNode
        For Each ndData In ndList

            Dim ndNewData As XmlNode = Nothing
            Dim strDataField As String = ""
            Dim fDataFound As Boolean = False
            Dim strDataError As String = ""
            Dim strFriendlyDataError As String = ""
            Dim bAuthCert() As Byte = Nothing
            Dim strAuthCertName As String = ""
            Dim arrData() As CStrippedField = Nothing

            ' A False from ParseData means the definition itself could not be used (missing name,
            ' unknown type, a typeSize that does not divide the field, an unresolvable byte
            ' position). That abandons the whole message mid-loop, leaving colNewMessageNodes only
            ' partly filled.
            If Not ParseData(intMessageNumber, ndData, bData, ndNewData, strDataField, fDataFound, strDataError, strFriendlyDataError, strError, bAuthCert, strAuthCertName, objChuid, arrData) Then
                strError = "ParseData failed with error: " & strError
                Return False
            End If
            ' The certificate's field name decides where it goes. A name that lowercases to
            ' cardauthcert fills bCardAuthCert, and any other authcert field fills bPivAuthCert.
            ' If two fields map to the same output, the later one in catalogue order wins.
            If Not bAuthCert Is Nothing Then
                strAuthCertName = LCase(strAuthCertName)
                If strAuthCertName = "cardauthcert" Then
                    bCardAuthCert = bAuthCert
                Else
                    bPivAuthCert = bAuthCert
                End If
                bAuthCert = Nothing
            End If
            ' dataFound is written as the Boolean's ToString text, True or False, on every field
            ' node, including failed ones.
            MyXmlFunctions.SaveAttr(ndNewData, "dataFound", fDataFound.ToString)
            ' The short friendly text goes into dataError and the detailed text into
            ' systemDataError; both attributes sit on the same field node.
            If strDataError <> "" Then
                colErrors.Add(strDataField)
                colNotFoundDetail.Add(strDataError)
                MyXmlFunctions.SaveAttr(ndNewData, "dataError", strFriendlyDataError)
                MyXmlFunctions.SaveAttr(ndNewData, "systemDataError", strDataError)
            End If
            ' A field can be both in error and not found, for example when the buffer is too short
            ' for its range; it then appears in both debug lists.
            If Not fDataFound Then
                colNotFound.Add(strDataField)
            End If
            ' Stripped-field records from printed-information parsing are accumulated across
            ' fields: the first array is taken as it is and later arrays are appended to it.
            If Not arrData Is Nothing Then
                If arrStrippedFields Is Nothing Then
                    arrStrippedFields = arrData
                Else
                    AddStrippedFields(arrStrippedFields, arrData)
                End If
            End If
            colNewMessageNodes.Add(ndNewData)
            ndNewData = Nothing

        Next

        ' The Collections are 1-based, so the loop runs from 1 to Count; the field name and its
        ' detail come from the same index of the two paired collections.
        If colErrors.Count > 0 Then
            sbDebugText.AppendLine("The following fields had errors: ")
            Dim l As Long
            For l = 1 To colErrors.Count
                sbDebugText.AppendLine(vbTab & colErrors.Item(l) & ": " & colNotFoundDetail.Item(l))
            Next
            sbDebugText.AppendLine("")
        End If

        ' Missing fields are listed on one line, separated by commas without spaces, e.g.
        ' name1,name2.
        If colNotFound.Count > 0 Then
            sbDebugText.Append("The following fields were not found: ")
            Dim l As Long
            For l = 1 To colNotFound.Count
                If l > 1 Then
                    sbDebugText.Append("," & colNotFound.Item(l))
                Else
                    sbDebugText.Append(colNotFound.Item(l))
                End If
            Next
            sbDebugText.AppendLine("")
        End If
        ' Each stripped field reports the label used by the printed-information parser, the text
        ' before stripping, and the text after its control characters were replaced with spaces.
        If Not arrStrippedFields Is Nothing Then
            sbDebugText.AppendLine("The following fields were stripped of non-printable chars: ")
            For Each objStripped As CStrippedField In arrStrippedFields
                sbDebugText.AppendLine(vbTab & "field: " & objStripped.m_strField)
                sbDebugText.AppendLine(vbTab & "orig value: " & objStripped.m_strOrigValue)
                sbDebugText.AppendLine(vbTab & "stripped value: " & objStripped.m_strStrippedValue)
            Next
        End If

        colNotFound = Nothing
        colNotFoundDetail = Nothing
        colErrors = Nothing
        ndData = Nothing
        ndList = Nothing

        Return True

    End Function
    ''' <summary>
    ''' Appends arrNewFields to arrFields in place. A Nothing source is ignored, and a Nothing
    ''' target simply takes the new array without copying.
    ''' </summary>
    Private Shared Sub AddStrippedFields(ByRef arrFields() As CStrippedField, arrNewFields() As CStrippedField)
        If arrNewFields Is Nothing Then Exit Sub
        If arrFields Is Nothing Then
            arrFields = arrNewFields
            Exit Sub
        End If

        ' Example: arrFields holds 2 items and arrNewFields holds 3. ReDim Preserve raises the
        ' upper bound to 2 + (3 - 1) = 4, giving 5 slots, and Array.Copy writes the new items
        ' starting at slot 2.
        Dim intSize As Integer = arrFields.Length
        ReDim Preserve arrFields(arrFields.Length + (arrNewFields.Length - 1))
        Array.Copy(arrNewFields, 0, arrFields, intSize, arrNewFields.Length)

    End Sub
    ''' <summary>
    ''' Builds a reply frame with no data: 4 header bytes, 4 message-number bytes, 4 length bytes
    ''' encoding zero and 4 footer bytes, 16 bytes in all. The order of the AddDataToArray calls
    ''' fixes the wire layout and must match the other builders.
    ''' </summary>
    Public Shared Function Get2001ReplyMessage() As Byte()

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        GetMessageParts(2001, 0, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length - 1) As Byte

        Dim l As Long = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        Return bMsg

    End Function
    ''' <summary>
    ''' Builds the same 16-byte empty frame as the 2001 reply, with 3015 in the message-number
    ''' field.
    ''' </summary>
    Public Shared Function Get3015ReplyMessage() As Byte()

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        GetMessageParts(3015, 0, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length - 1) As Byte

        Dim l As Long = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        Return bMsg

    End Function
    ''' <summary>
    ''' Only sCertValid and sCertInvalid produce a non-zero status in the 3021 reply; sUNDEFINED and
    ''' sServerProcessing both send 0.
    ''' </summary>
    Public Enum enOcspCertStatus
        sUNDEFINED
        sServerProcessing
        sCertValid
        sCertInvalid
    End Enum
    ''' <summary>
    ''' Builds a frame with a 4-byte data section whose first byte carries the status code and whose
    ''' other bytes are zero. Example for sCertInvalid: the frame is 20 bytes long, and its data
    ''' part reads 2, 0, 0, 0, placed after a length field that encodes 4.
    ''' </summary>
    Public Shared Function Get3021ReplyMessage(ByVal eStatus As enOcspCertStatus) As Byte()

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        GetMessageParts(3021, 4, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        ' The extra 4 is the status data section and must agree with the 4 given to
        ' GetMessageParts, or the length field would not describe the frame.
        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length + 4 - 1) As Byte

        Dim intStatus As Int16
        Select Case eStatus
            Case enOcspCertStatus.sCertValid
                intStatus = 1
            Case enOcspCertStatus.sCertInvalid
                intStatus = 2
            Case Else
                intStatus = 0
        End Select
        ' The 32-bit array is cleared and then only its low 8 bits are filled, so bData receives
        ' the status in byte 0 and zeros in bytes 1 to 3. BitArray.CopyTo packs bit 0 into the
        ' least significant bit of the first byte.
        Dim barrayCert As BitArray = GetBitsFromInt(intStatus, 32)
        Dim l As Long
        For l = 1 To 32
            barrayCert.Item(l - 1) = False
        Next
        Dim barrayStatus As BitArray = GetBitsFromInt(intStatus, 8)
        For l = 0 To 7
            barrayCert.Item(l) = barrayStatus.Item(l)
        Next
        Dim bData(3) As Byte
        barrayCert.CopyTo(bData, 0)

        l = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bData, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        Return bMsg

    End Function
    ''' <summary>
    ''' Sends the current local time, optionally shifted by whole hours (a negative offset moves it
    ''' back), packed into the 4-byte layout that Save4ByteTimestamp writes and Load4ByteTimestamp
    ''' reads.
    ''' </summary>
    Public Shared Function Get3009TimeSyncReply(Optional ByVal intTimezoneOffset As Integer = 0) As Byte()

        Dim dtNow As Date = Now
        If intTimezoneOffset <> 0 Then
            dtNow = DateAdd(DateInterval.Hour, intTimezoneOffset, dtNow)
        End If
        Dim intYear As Integer = DatePart(DateInterval.Year, dtNow)
        Dim intMonth As Integer = DatePart(DateInterval.Month, dtNow)
        Dim intDay As Integer = DatePart(DateInterval.Day, dtNow)
        Dim intHour As Integer = DatePart(DateInterval.Hour, dtNow)
        Dim intMinute As Integer = DatePart(DateInterval.Minute, dtNow)
        Dim intSeconds As Integer = DatePart(DateInterval.Second, dtNow)
        ' Seconds lose their lowest bit in the packing: 37 seconds is stored as 18 and reads back
        ' as 36. The year is passed as the full calendar year, and Save4ByteTimestamp keeps only
        ' its low 7 bits.
        Dim bTimestamp() As Byte = Save4ByteTimestamp(intYear, intMonth, intDay, intHour, intMinute, intSeconds)

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        GetMessageParts(3009, bTimestamp.Length, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        ' The frame length is the 16 fixed bytes plus the 4-byte timestamp, 20 bytes in all.
        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length + bTimestamp.Length - 1) As Byte

        Dim l As Long = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bTimestamp, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        Return bMsg

    End Function
    ''' <summary>
    ''' Returns intVal as a byte when it lies in 0 to 255 and 0 otherwise; e.g. 300 and -1 both give
    ''' 0. Out-of-range fields are therefore sent as zero instead of raising an overflow.
    ''' </summary>
    Public Shared Function GetByte(ByVal intVal As Integer) As Byte

        If intVal >= 0 And intVal <= 255 Then
            Try
                Return CByte(intVal)
            Catch ex As Exception
            End Try
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Sends the shifted local time as six separate bytes in the order year, month, day, hour,
    ''' minute, second. The year is the two-digit value produced by the yy format, so it lies in 0
    ''' to 99.
    ''' </summary>
    Public Shared Function Get3023ServerTimeRequestReply(Optional ByVal intTimezoneOffset As Integer = 0) As Byte()

        Dim dtNow As Date = Now
        If intTimezoneOffset <> 0 Then
            dtNow = DateAdd(DateInterval.Hour, intTimezoneOffset, dtNow)
        End If
        Dim intYear As Integer = 0
        ' Format with yy yields the last two digits of the year as text, and GetInt turns that
        ' text into the number placed in byte 0.
        GetInt(Format(dtNow, "yy"), intYear)
        Dim intMonth As Integer = DatePart(DateInterval.Month, dtNow)
        Dim intDay As Integer = DatePart(DateInterval.Day, dtNow)
        Dim intHour As Integer = DatePart(DateInterval.Hour, dtNow)
        Dim intMinute As Integer = DatePart(DateInterval.Minute, dtNow)
        Dim intSeconds As Integer = DatePart(DateInterval.Second, dtNow)
        Dim bData(5) As Byte
        bData(0) = GetByte(intYear)
        bData(1) = GetByte(intMonth)
        bData(2) = GetByte(intDay)
        bData(3) = GetByte(intHour)
        bData(4) = GetByte(intMinute)
        bData(5) = GetByte(intSeconds)

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        ' The data length is 6, which gives a 22-byte frame.
        GetMessageParts(3023, bData.Length, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length + bData.Length - 1) As Byte

        Dim l As Long = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bData, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        Return bMsg

    End Function
    ''' <summary>
    ''' Builds a time frame whose six data bytes are the year minus 2000, month, day, hour, minute
    ''' and second. It sends the frame through CRUUSock.SendNORNETROMsg and reports the message
    ''' number found in the reply. When the send call fails it returns False with a prefixed
    ''' strError, and intReturnedMessageNum stays -1.
    ''' </summary>
    Public Shared Function Send1058Message(ByVal strIP As String, ByVal intPort As Integer, ByRef intReturnedMessageNum As Integer, ByRef strError As String, Optional ByVal intTimezoneOffset As Integer = 0) As Boolean

        strError = ""
        intReturnedMessageNum = -1

        Dim dtNow As Date = Now
        If intTimezoneOffset <> 0 Then
            dtNow = DateAdd(DateInterval.Hour, intTimezoneOffset, dtNow)
        End If
        Dim intYear As Integer = DatePart(DateInterval.Year, dtNow)
        ' Subtracting 2000 lets the year fit into a single byte as its offset from 2000.
        intYear = intYear - 2000
        Dim intMonth As Integer = DatePart(DateInterval.Month, dtNow)
        Dim intDay As Integer = DatePart(DateInterval.Day, dtNow)
        Dim intHour As Integer = DatePart(DateInterval.Hour, dtNow)
        Dim intMinute As Integer = DatePart(DateInterval.Minute, dtNow)
        Dim intSeconds As Integer = DatePart(DateInterval.Second, dtNow)
        ' Each of the six fields occupies 8 consecutive bits starting at (field - 1) * 8, least
        ' significant bit first. After CopyTo each value therefore lands as one whole byte, the
        ' same as writing the value directly when it lies within 0 to 255.
        Dim barrayAll As New BitArray(48)
        Dim l As Long
        For l = 1 To 48
            barrayAll.Item(l - 1) = False
        Next
        Dim intVal As Integer
        For l = 1 To 6
            Select Case l
                Case 1
                    intVal = intYear
                Case 2
                    intVal = intMonth
                Case 3
                    intVal = intDay
                Case 4
                    intVal = intHour
                Case 5
                    intVal = intMinute
                Case 6
                    intVal = intSeconds
            End Select
            ' GetBitsFromInt keeps only the low 8 bits, so a value above 255 wraps; e.g. 260 is
            ' sent as 4.
            Dim barrayVal As BitArray = GetBitsFromInt(intVal, 8)
            Dim intIndex As Integer
            intIndex = (l - 1) * 8
            Dim m As Integer
            For m = 0 To 7
                barrayAll.Item(intIndex + m) = barrayVal.Item(m)
            Next
        Next
        Dim bData(5) As Byte
        barrayAll.CopyTo(bData, 0)

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        GetMessageParts(1058, bData.Length, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length + bData.Length - 1) As Byte

        l = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bData, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        ' The part variables are cleared and passed again to SendNORNETROMsg to receive the reply's
        ' parts, and bMessageNumber is read back afterwards. The request itself travels only in
        ' bSendData.
        Dim bSendData() As Byte = bMsg
        bHeadChk = Nothing
        bMessageNumber = Nothing
        bDataLen = Nothing
        bMsg = Nothing
        bFootChk = Nothing
        Dim fCancelled As Boolean
        Dim bErrorReply() As Byte = Nothing
        ' bMessageNumber is read with BitConverter.ToInt32 at offset 0, so a successful send must
        ' have filled it with at least 4 bytes of the reply.
        If CRUUSock.SendNORNETROMsg(strIP, intPort, bSendData, bHeadChk, bMessageNumber, bDataLen, bMsg, bFootChk, strError, fCancelled, bErrorReply) Then
            intReturnedMessageNum = System.BitConverter.ToInt32(bMessageNumber, 0)
            Return True
        End If

        strError = "Error returned from SendNORNETROMsg: " & strError
        Return False

    End Function

    ''' <summary>
    ''' Sends intFlags as a 4-byte data section in BitConverter's machine byte order and returns the
    ''' message number of the reply; the request carries no other content.
    ''' </summary>
    Public Shared Function Send1938Message(ByVal intFlags As Integer, ByVal strIP As String, ByVal intPort As Integer, ByRef intReturnedMessageNum As Integer, ByRef strError As String) As Boolean

        strError = ""
        intReturnedMessageNum = -1

        Dim bData() As Byte
        bData = BitConverter.GetBytes(intFlags)

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        ' The 4 passed here is the length of BitConverter.GetBytes for an Integer and must match
        ' the size of bData.
        GetMessageParts(1938, 4, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length + bData.Length - 1) As Byte

        Dim l As Long = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bData, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        Dim bSendData() As Byte = bMsg
        bHeadChk = Nothing
        bMessageNumber = Nothing
        bDataLen = Nothing
        bMsg = Nothing
        bFootChk = Nothing
        Dim bErrorReply() As Byte = Nothing
        Dim fCancelled As Boolean
        If CRUUSock.SendNORNETROMsg(strIP, intPort, bSendData, bHeadChk, bMessageNumber, bDataLen, bMsg, bFootChk, strError, fCancelled, bErrorReply) Then
            intReturnedMessageNum = System.BitConverter.ToInt32(bMessageNumber, 0)
            Return True
        End If

        strError = "Error returned from SendNORNETROMsg: " & strError
        Return False

    End Function
    ''' <summary>
    ''' Sends an empty 1024 request and reads the reply's data section as the version text. A reply
    ''' without data (bMsg Nothing) is reported as an error even though the send succeeded;
    ''' intReturnedMessageNum has already been set at that point.
    ''' </summary>
    Public Shared Function Send1024GetFirmwareVersion(ByVal strIP As String, ByVal intPort As Integer, ByRef intReturnedMessageNum As Integer, ByRef strVersion As String, ByRef strError As String) As Boolean

        strError = ""
        intReturnedMessageNum = -1
        strVersion = ""

        Dim bHeadChk() As Byte = Nothing
        Dim bFootChk() As Byte = Nothing
        Dim bMessageNumber() As Byte = Nothing
        Dim bDataLen() As Byte = Nothing
        GetMessageParts(1024, 0, bHeadChk, bFootChk, bMessageNumber, bDataLen)

        Dim bMsg(bHeadChk.Length + bFootChk.Length + bMessageNumber.Length + bDataLen.Length - 1) As Byte

        Dim l As Long = 0
        AddDataToArray(bHeadChk, bMsg, l)
        AddDataToArray(bMessageNumber, bMsg, l)
        AddDataToArray(bDataLen, bMsg, l)
        AddDataToArray(bFootChk, bMsg, l)

        Dim bSendData() As Byte = bMsg
        bHeadChk = Nothing
        bMessageNumber = Nothing
        bDataLen = Nothing
        bMsg = Nothing
        bFootChk = Nothing
        Dim bErrorReply() As Byte = Nothing
        Dim fCancelled As Boolean
        If CRUUSock.SendNORNETROMsg(strIP, intPort, bSendData, bHeadChk, bMessageNumber, bDataLen, bMsg, bFootChk, strError, fCancelled, bErrorReply) Then
            intReturnedMessageNum = System.BitConverter.ToInt32(bMessageNumber, 0)
            'return the version as a string...
            If bMsg Is Nothing Then
                strError = "No version data returned from SendNORNETROMsg"
                Return False
            End If
            ' The whole reply data is decoded as one ASCII string by passing the full span as both
            ' range and type size. If the first data byte is 0, LoadString gives an empty version.
            Dim intVersionSize As Integer
            intVersionSize = bMsg.Length
            If Not LoadString(bMsg, 0, bMsg.Length - 1, intVersionSize, strVersion, strError) Then
                strError = "LoadString failed trying to get version string value: " & strError
                Return False
            End If
            Return True
        End If

        strError = "Error returned from SendNORNETROMsg: " & strError
        Return False

    End Function

    ''' <summary>
    ''' Sets the 1-based start positions of the printed-information and facial-image blocks from the
    ''' message number and the exact buffer length; the PRINTED_INFO_START and FACIAL_IMAGE_START
    ''' keywords resolve to these values. A start left at -1 means that block is absent, and
    ''' strMissingDataInfo names what is missing. Message numbers not listed here, and the
    ''' odd-numbered group 2023 to 2039, leave both starts at -1.
    ''' </summary>
    Private Shared Sub CheckCardDumpData(ByRef bData() As Byte, ByVal intMessageNumber As Integer, ByRef intPrintedInfoStart As Integer, ByRef intFacialImageStart As Integer, ByRef strMissingDataInfo As String)

        strMissingDataInfo = ""
        intPrintedInfoStart = -1
        intFacialImageStart = -1

        Select Case intMessageNumber
            Case 2006
                ' For message 2006 each recognised length selects which blocks are present; e.g.
                ' 16276 bytes gives printed info at 3437 and the facial image at 3565, 128
                ' positions later. Any unlisted length of 16276 or more is treated like 16276, and
                ' any shorter unlisted length gives no blocks.
                Select Case bData.Length
                    Case 3568
                        intPrintedInfoStart = 3437
                        strMissingDataInfo = "FacialImage data not found"
                    Case 16148
                        intFacialImageStart = 3437
                        strMissingDataInfo = "PrintedInformation data not found"
                    Case 16276
                        intPrintedInfoStart = 3437
                        intFacialImageStart = 3565
                    Case 3440
                        strMissingDataInfo = "PrintedInformation and FacialImage data not found"
                    Case Else
                        If bData.Length < 16276 Then
                            strMissingDataInfo = "Unrecognized data length; PrintedInformation and FacialImage data not found"
                        Else
                            intPrintedInfoStart = 3437
                            intFacialImageStart = 3565
                        End If
                End Select
            ' These messages use the same scheme with every position and length 4 lower than for
            ' 2006; e.g. 16272 bytes gives starts 3433 and 3561.
            Case 2008, 2012, 2022, 2024, 2026, 2028, 2030, 2032, 2034, 2036, 2038, 2040
                Select Case bData.Length
                    Case 3564
                        intPrintedInfoStart = 3433
                        strMissingDataInfo = "FacialImage data not found"
                    Case 16144
                        intFacialImageStart = 3433
                        strMissingDataInfo = "PrintedInformation data not found"
                    Case 16272
                        intPrintedInfoStart = 3433
                        intFacialImageStart = 3561
                    Case 3436
                        strMissingDataInfo = "PrintedInformation and FacialImage data not found"
                    Case Else
                        If bData.Length < 16272 Then
                            strMissingDataInfo = "Unrecognized data length; PrintedInformation and FacialImage data not found"
                        Else
                            intPrintedInfoStart = 3433
                            intFacialImageStart = 3561
                        End If
                End Select
            Case 2023, 2025, 2027, 2029, 2031, 2033, 2035, 2037, 2039
                '...nothing to check for client PIV message...
        End Select
    End Sub

    ''' <summary>
    ''' Decodes one data definition against bData into a new node named by the definition's name
    ''' attribute. Returns False for definition errors, which stop the whole message. Data problems
    ''' return True with strDataError and strFriendlyDataError set and a node that may be empty.
    ''' fDataFound becomes True only once the resolved byte range fits in bData. Certificate bytes,
    ''' CHUID fields and stripped-character records come back through the optional ByRef parameters.
    ''' </summary>
    Private Shared Function ParseData(
            ByVal intMessageNumber As Integer,
            ByVal ndData As XmlNode,
            ByRef bData() As Byte,
            ByRef ndNewData As XmlNode,
            ByRef strDataFieldName As String,
            ByRef fDataFound As Boolean,
            ByRef strDataError As String,
            ByRef strFriendlyDataError As String,
            ByRef strError As String,
            Optional ByRef bParsedAuthCert() As Byte = Nothing,
            Optional ByRef strParsedAuthCertName As String = "",
            Optional ByVal objChuid As CChuidFuncs.CChuid = Nothing,
            Optional ByRef arrStrippedFields() As CStrippedField = Nothing) _
            As Boolean

        ' Every output is reset so that each early return leaves it in a defined state for
        ' ParseMessageData.
        strError = ""
        ndNewData = Nothing
        strDataFieldName = ""
        fDataFound = False
        strDataError = ""
        strFriendlyDataError = ""
        bParsedAuthCert = Nothing
        strParsedAuthCertName = ""
        arrStrippedFields = Nothing

        Dim strName As String = ""
        Dim strDescription As String = ""
        MyXmlFunctions.GetAttributeValue(ndData, "name", strName, False)
        MyXmlFunctions.GetAttributeValue(ndData, "description", strDescription, False)

        ' The name also becomes the XML element name in CreateNode, so it must be a valid element
        ' name, or RaiseError is called.
        If strName = "" Then
            strError = "name is required and wasn't found in ndData"
            Return False
        End If
        strDataFieldName = strName

        'Create a dummy xmlDocument object for nodes to be added to...
        Dim docDummy As New XmlDocument

        'The LoadByteIndex function allows ndData to specify indexes for
        '"PRINTED_INFO_START" and "FACIAL_IMAGE_START", but doesn't specify in which
        'decknames they are located. But since we know the message number, and we
        'check the length of bData, we know which indexes these values should have.
        'This allows us to 'hard-code' index values for these types of index-
        'lookups...
        Dim intPrintedInfoStart As Integer = -1
        Dim intFacialImageStart As Integer = -1
        Dim strMissingDataInfo As String = ""
        ' The starts found here feed keyword resolution. A start of -1 still lets a keyword
        ' expression produce a number, which is why the keyword type is checked again after
        ' resolution below.
        CheckCardDumpData(bData, intMessageNumber, intPrintedInfoStart, intFacialImageStart, strMissingDataInfo)

        Dim intFirstByte As Integer
        Dim intLastByte As Integer
        Dim eKeywordIndexType As enKeywordIndexType
        ' A single byte attribute makes a one-byte field, so the first and last bytes are the
        ' same. Example of the check below: with intPrintedInfoStart = -1, PRINTED_INFO_START+5
        ' resolves to -1 + 5 = 4, which looks like a valid position. The keyword type is what
        ' reveals that the block is absent, and an empty node is returned with fDataFound False.
        If LoadByte(ndData, bData.Length, intPrintedInfoStart, intFacialImageStart, eKeywordIndexType, intFirstByte) Then
            intLastByte = intFirstByte
            If eKeywordIndexType = enKeywordIndexType.itPRINTED_INFO_START And intPrintedInfoStart <= 0 Then
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                Return True
            ElseIf eKeywordIndexType = enKeywordIndexType.itFACIAL_IMAGE_START And intFacialImageStart <= 0 Then
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                Return True
            End If
        Else
            Dim eLastKeywordIndexType As enKeywordIndexType
            Dim fKeywordIndexNotSet As Boolean
            ' LoadBytes reads firstByte and lastByte. The same absent-block test applies when
            ' either end was written with the keyword of the missing block.
            If LoadBytes(ndData, bData.Length, intPrintedInfoStart, intFacialImageStart, eKeywordIndexType, eLastKeywordIndexType, intFirstByte, intLastByte, fKeywordIndexNotSet) Then
                If intPrintedInfoStart <= 0 And (eKeywordIndexType = enKeywordIndexType.itPRINTED_INFO_START Or eLastKeywordIndexType = enKeywordIndexType.itPRINTED_INFO_START) Then
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                ElseIf intFacialImageStart <= 0 And (eKeywordIndexType = enKeywordIndexType.itFACIAL_IMAGE_START Or eLastKeywordIndexType = enKeywordIndexType.itFACIAL_IMAGE_START) Then
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
            ElseIf fKeywordIndexNotSet Then
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                Return True
            Else
                strError = "LoadByte failed for data: '" & ndData.OuterXml & "'"
                Return False
            End If
        End If

        ' Both ends are 1-based and inclusive; e.g. firstByte 5 and lastByte 12 give 8 bytes.
        Dim intTotalDataLen As Integer = intLastByte - intFirstByte + 1

        'If data length is not long enough, return this node and detail why; we can
        'still continue parsing the data further below...
        If intLastByte > bData.Length Then
            ndNewData = CreateMsgNode(docDummy, strName, strDescription)
            strDataError = "data length, (" & bData.Length & "), is too small for field '" & strName & "'; unable to load byte positions: startByte=" & intFirstByte & ", endByte=" & intLastByte
            strFriendlyDataError = "data not returned by reader"
            Return True
        End If

        fDataFound = True

        Dim strDataType As String = ""
        Dim intTypeSize As Integer
        ' typeSize splits the field into equal items; when it is missing or not positive it stays
        ' -1 and the field is handled as one item.
        LoadDataType(ndData, strDataType, intTypeSize)

        'If intTypeSize is < 1, then assume one data type exists...
        Dim colStartIndexes As New Collection
        Dim colEndIndexes As New Collection
        Dim colNewStartIndexes As New Collection
        Dim colNewEndIndexes As New Collection
        strDataType = LCase(strDataType)

        ' For a single item the type size becomes the whole field length, which LoadInt and
        ' LoadString then check against the slice.
        If intTypeSize <= 0 Then
            'intTypeSize < 1, one data type only...
            intTypeSize = intTotalDataLen
            colStartIndexes.Add(intFirstByte)
            colEndIndexes.Add(intLastByte)

            colNewStartIndexes.Add(intFirstByte)
            colNewEndIndexes.Add(intLastByte)
        Else
            'Otherwise, there are multiple data values...

            'If the total data length is not a multiple of the type size, then return an error...
            If (intTotalDataLen Mod intTypeSize) <> 0 Then
                strError = "invalid type size: '" & intTypeSize & "' for total size: '" & intTotalDataLen & "', (field name is '" & strName & "')"
                Return False
            End If
            Dim l As Integer
            For l = intFirstByte To intLastByte Step intTypeSize
                colStartIndexes.Add(l)
                colEndIndexes.Add(l + intTypeSize - 1)
            Next
            ' In both branches colNewStartIndexes and colNewEndIndexes keep the whole field range
            ' as a single entry, which is what the CHUID check below works on.
            colNewStartIndexes.Add(intFirstByte)
            colNewEndIndexes.Add(intLastByte)
        End If

        ' Declared As Object but holds a String; it is only concatenated into error texts.
        Dim strFieldDescriptor As Object = "(field name='" & strName & "')"

        'If the chuidResults object was passed, see if this data is chuid recognized binary data...
        If Not objChuid Is Nothing Then
            'Binary data value can only contain one start and end index...
            'Remember the arrays are zero based, so subtract one from start and length...
            If colNewStartIndexes.Count = 1 Then
                ' Positions are converted to 0-based array indexes here; e.g. field bytes 5 to 12
                ' become indexes 4 to 11.
                Dim intStartIndex As Integer = colNewStartIndexes.Item(1) - 1
                Dim intEndIndex As Integer = colNewEndIndexes.Item(1) - 1
                Dim fIsChuidBin As Boolean
                Dim eChudField As CChuidFuncs.enChuidField
                Dim bBinary() As Byte = Nothing
                Dim strEncodedString As String = ""
                ' CheckChuidBinary returns True both for names it does not map and for successful
                ' loads, and fIsChuidBin tells the two apart. On a False return the field is still
                ' set, with whatever bBinary holds, when a CHUID field was identified. This
                ' capture runs in addition to the type-based decoding that follows.
                If Not CheckChuidBinary(strName, bData, intStartIndex, intEndIndex, fIsChuidBin, eChudField, bBinary, strEncodedString) Then
                    If fIsChuidBin And CInt(eChudField) <> 0 Then
                        objChuid.SetField(eChudField, bBinary, strEncodedString)
                    End If
                ElseIf fIsChuidBin Then
                    'Set the field...
                    objChuid.SetField(eChudField, bBinary, strEncodedString)
                End If
            End If
        End If

        ' strDataType was lowercased earlier, so type names in the catalogue match regardless of
        ' case.
        Select Case strDataType
            ' Each item is decoded, and the decimal texts are joined with no separator; e.g. items
            ' 3 and 12 give 312. A failure on any item returns an empty node with the error texts
            ' set.
            Case "int"
                Dim strTotalData As String = ""
                Dim l As Integer
                For l = 1 To colStartIndexes.Count
                    Dim intStartByte As Integer = colStartIndexes.Item(l) - 1
                    Dim intEndByte As Integer = colEndIndexes.Item(l) - 1
                    Dim intTempData As Integer
                    If Not LoadInt(bData, intStartByte, intEndByte, intTypeSize, intTempData, strError) Then
                        strDataError = "LoadInt failed for start index = '" & intStartByte & "' and end index = '" & intEndByte & "'; " & strError
                        strFriendlyDataError = "reader data could not be loaded"
                        ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                        Return True
                    End If
                    strTotalData = strTotalData & intTempData
                Next
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                ndNewData.InnerText = strTotalData
                Return True
            ' Item texts are concatenated. An item whose first byte is 0 adds nothing, and the
            ' node text is left unset when the whole result is empty.
            Case "string"
                Dim sbTotalData As String = ""
                Dim strData As String = ""
                Dim l As Integer
                For l = 1 To colStartIndexes.Count
                    Dim intStartByte As Integer = colStartIndexes.Item(l) - 1
                    Dim intEndByte As Integer = colEndIndexes.Item(l) - 1
                    If Not LoadString(bData, intStartByte, intEndByte, intTypeSize, strData, strError) Then
                        strDataError = "LoadString failed for start index = '" & intStartByte & "' and end index = '" & intEndByte & "'; " & strError
                        strFriendlyDataError = "reader data could not be loaded"
                        ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                        Return True
                    End If
                    sbTotalData = sbTotalData & strData
                Next
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                If sbTotalData <> "" Then ndNewData.InnerText = sbTotalData
                Return True
            ' The bytes are stored as Base64 text. An all-zero range is still stored, but it is
            ' also flagged as a data error so it shows up in the debug report.
            Case "binary"
                'Binary value can only contain one start and end byte index...
                If colStartIndexes.Count <> 1 Then
                    strError = "Error loading binary value " & strFieldDescriptor & ": single value expected"
                    Return False
                End If
                Dim strData As String = ""
                Dim intStartByte As Integer = colStartIndexes.Item(1) - 1
                Dim intEndByte As Integer = colEndIndexes.Item(1) - 1
                If Not LoadBinary(bData, intStartByte, intEndByte, strData, strError) Then
                    strDataError = "LoadBinary failed for start index = '" & intStartByte & "' and end index = '" & intEndByte & "'; " & strError
                    strFriendlyDataError = "reader data could not be loaded"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
                If CheckNullValue(bData, intStartByte, intEndByte) Then
                    strDataError = "null data found"
                    strFriendlyDataError = "null data found"
                End If
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                ndNewData.InnerText = strData
                Return True
            ' The raw range is read as a 4-byte header followed by the certificate, with bytes 2
            ' and 3 holding the certificate length. Only the header plus that length is kept, as
            ' Base64 in the node and as bytes in bParsedAuthCert.
            Case "authcert"
                'Binary value can only contain one start and end byte index...
                If colStartIndexes.Count <> 1 Then
                    strError = "Error loading 'authcert' value " & strFieldDescriptor & ": single value expected"
                    Return False
                End If
                'For FICAM cards only...
                Dim strData As String = ""
                Dim intStartByte As Integer = colStartIndexes.Item(1) - 1
                Dim intEndByte As Integer = colEndIndexes.Item(1) - 1
                Dim bRawData() As Byte = Nothing
                If Not LoadBinary(bData, intStartByte, intEndByte, strData, strError, bRawData) Then
                    strDataError = "LoadBinary failed for start index = '" & intStartByte & "' and end index = '" & intEndByte & "'; " & strError
                    strFriendlyDataError = "reader data could not be loaded"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
                ' At least 4 bytes are needed before the length bytes at offsets 2 and 3 can be
                ' read.
                If bRawData.Length < 4 Then
                    strDataError = "Invalid authCert raw data length '" & bRawData.Length & "' " & strFieldDescriptor
                    strFriendlyDataError = "reader data could not be loaded"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
                Dim fLittleEndian As Boolean = False
                Dim fLittleEndianLocal As Boolean
                If MyXmlFunctions.GetBoolAttribute(ndData, "littleEndian", fLittleEndianLocal) Then
                    fLittleEndian = fLittleEndianLocal
                End If
                ' On a little-endian machine BitConverter.ToInt16 reads bLen(0) as the low byte,
                ' so by default offset 2 is the high byte. Offsets 2 and 3 holding &H03 and &H20
                ' give &H0320 = 800, and 804 bytes are kept. A true littleEndian attribute swaps
                ' the roles of the two bytes.
                Dim bLen(1) As Byte
                If Not fLittleEndian Then
                    bLen(0) = bRawData(3)
                    bLen(1) = bRawData(2)
                Else
                    bLen(0) = bRawData(2)
                    bLen(1) = bRawData(3)
                End If
                Dim intCertLen As Integer = System.BitConverter.ToInt16(bLen, 0)
                ' ToInt16 is signed, so a length whose high byte has its top bit set, e.g. &H80,
                ' comes out negative and is rejected here.
                If intCertLen < 0 Then
                    strDataError = "Invalid cert length found '" & intCertLen & "' " & strFieldDescriptor
                    strFriendlyDataError = "invalid cert length found"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
                ' The raw range may be longer than the certificate; GetSubArray drops any bytes
                ' after the header plus the stated length.
                If (bRawData.Length < intCertLen + 4) Then
                    strDataError = "Raw cert data length '" & bRawData.Length & "' too small for cert length '" & intCertLen & "' " & strFieldDescriptor
                    strFriendlyDataError = "cert data length is incorrect"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
                Dim bParsed() As Byte = Nothing
                If Not GetSubArray(bRawData, 0, intCertLen + 4, bParsed) Then
                    strDataError = "GetSubArray failed! " & strFieldDescriptor
                    strFriendlyDataError = "unexpected byte error"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
                strData = System.Convert.ToBase64String(bParsed)
                bParsedAuthCert = bParsed
                strParsedAuthCertName = strName
                bParsed = Nothing
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                ndNewData.InnerText = strData
                Return True
            ' The whole range is decoded as 5-bit characters with fIgnoreLastChar False, so the
            ' final character is kept, unlike on the fascn path.
            Case "bcd"
                'bcd value can only contain one start and end byte index...
                If colStartIndexes.Count <> 1 Then
                    strError = "Error loading bcd value " & strFieldDescriptor & ": single value expected"
                    Return False
                End If

                Dim strData As String = ""
                Dim intStartByte As Integer = colStartIndexes.Item(1) - 1
                Dim intEndByte As Integer = colEndIndexes.Item(1) - 1
                If Not LoadBCD(bData, intStartByte, intEndByte, strData, strError, False) Then
                    strDataError = "LoadBCD failed for start index = '" & intStartByte & "' and end index = '" & intEndByte & "'; " & strError
                    strFriendlyDataError = "reader data could not be loaded"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If

                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                ndNewData.InnerText = strData

                Return True

            ' The decoded text is split into nine child nodes in a fixed order. On failure, an
            ' all-zero range is noted in both error texts.
            Case "fascn"
                'FASCN value can only contain one start and end byte index...
                If colStartIndexes.Count <> 1 Then
                    strError = "Error loading fascn value " & strFieldDescriptor & ": single value expected"
                    Return False
                End If
                Dim intStartByte As Integer = colStartIndexes.Item(1) - 1
                Dim intEndByte As Integer = colEndIndexes.Item(1) - 1
                Dim strAgencyCode As String = ""
                Dim strSystemCode As String = ""
                Dim strCredentialNumber As String = ""
                Dim strCS As String = ""
                Dim strICI As String = ""
                Dim strPI As String = ""
                Dim strOC As String = ""
                Dim strOI As String = ""
                Dim strPOA As String = ""
                If Not LoadFASCN(bData, intStartByte, intEndByte, strAgencyCode, strSystemCode, strCredentialNumber, strCS, strICI, strPI, strOC, strOI, strPOA, strError) Then
                    Dim fIsNullValue As Boolean = CheckNullValue(bData, intStartByte, intEndByte)
                    If fIsNullValue Then strError = strError & ", (null value found)"
                    strDataError = "LoadFASCN failed for start index = '" & intStartByte & "' and end index = '" & intEndByte & "'; " & strError
                    strFriendlyDataError = "reader data could not be loaded"
                    If fIsNullValue Then strFriendlyDataError = strFriendlyDataError & ", (null value found)"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    Return True
                End If
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                SaveChildNode(docDummy, ndNewData, "agencyCode", strAgencyCode)
                SaveChildNode(docDummy, ndNewData, "systemCode", strSystemCode)
                SaveChildNode(docDummy, ndNewData, "credentialNumber", strCredentialNumber)
                SaveChildNode(docDummy, ndNewData, "cs", strCS)
                SaveChildNode(docDummy, ndNewData, "ici", strICI)
                SaveChildNode(docDummy, ndNewData, "pi", strPI)
                SaveChildNode(docDummy, ndNewData, "oc", strOC)
                SaveChildNode(docDummy, ndNewData, "oi", strOI)
                SaveChildNode(docDummy, ndNewData, "poa", strPOA)
                Return True
            ' On failure the node still receives the parts parsed before the failing tag, because
            ' LoadPrintedInformation fills its outputs as it goes; parts after that point stay
            ' empty.
            Case "printedinfo"
                'printed info value can only contain one start and end byte index...
                If colStartIndexes.Count <> 1 Then
                    strError = "Error loading printedinfo value " & strFieldDescriptor & ": single value expected"
                    Return False
                End If
                Dim intStartByte As Integer = colStartIndexes.Item(1) - 1
                Dim intEndByte As Integer = colEndIndexes.Item(1) - 1
                Dim strName1 As String = ""
                Dim strAffiliation1 As String = ""
                Dim strAffiliation2 As String = ""
                Dim strExpirationDate As String = ""
                Dim strCardSerial As String = ""
                Dim strIssuerId As String = ""
                Dim fAffiliation2Found As Boolean
                Dim strOrgAffiliation1 As String = ""
                Dim strOrgAffiliation2 As String = ""
                If Not LoadPrintedInformation(bData, intStartByte, intEndByte, strName1, strAffiliation1, strAffiliation2, strExpirationDate, strCardSerial, strIssuerId, fAffiliation2Found, strOrgAffiliation1, strOrgAffiliation2, strError, arrStrippedFields) Then
                    Dim fIsNullValue As Boolean = CheckNullValue(bData, intStartByte, intEndByte)
                    If fIsNullValue Then strError = strError & ", (null value found)"
                    strDataError = "LoadPrintedInformation failed for start index = '" & intStartByte & "' and end index = '" & intEndByte & "'; " & strError
                    strFriendlyDataError = "reader data could not be loaded"
                    If fIsNullValue Then strFriendlyDataError = strFriendlyDataError & ", (null value found)"
                    ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                    SaveChildNode(docDummy, ndNewData, "name", strName1)
                    SaveChildNode(docDummy, ndNewData, "affiliationLine1", strAffiliation1)
                    SaveChildNode(docDummy, ndNewData, "affiliationLine2", strAffiliation2)
                    SaveChildNode(docDummy, ndNewData, "expirationDate", strExpirationDate)
                    SaveChildNode(docDummy, ndNewData, "agencyCardSerialNumber", strCardSerial)
                    SaveChildNode(docDummy, ndNewData, "issuerId", strIssuerId)
                    SaveChildNode(docDummy, ndNewData, "orgAffiliationLine1", strOrgAffiliation1)
                    SaveChildNode(docDummy, ndNewData, "orgAffiliationLine2", strOrgAffiliation2)
                    Return True
                End If
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                SaveChildNode(docDummy, ndNewData, "name", strName1)
                SaveChildNode(docDummy, ndNewData, "affiliationLine1", strAffiliation1)
                SaveChildNode(docDummy, ndNewData, "affiliationLine2", strAffiliation2)
                SaveChildNode(docDummy, ndNewData, "expirationDate", strExpirationDate)
                SaveChildNode(docDummy, ndNewData, "agencyCardSerialNumber", strCardSerial)
                SaveChildNode(docDummy, ndNewData, "issuerId", strIssuerId)
                SaveChildNode(docDummy, ndNewData, "orgAffiliationLine1", strOrgAffiliation1)
                SaveChildNode(docDummy, ndNewData, "orgAffiliationLine2", strOrgAffiliation2)
                Return True

            ' A typeSize of exactly 4 is required. Together with the single-item rule, this means
            ' the field must span exactly 4 bytes, since a longer multiple of 4 would produce
            ' several items.
            Case "timestamp"
                'timestamp, (currently from ocspResponse byte data), is a four byte value...
                If colStartIndexes.Count <> 1 Then
                    strError = "Error loading timestamp value " & strFieldDescriptor & ": single value expected"
                    Return False
                End If
                If intTypeSize <> 4 Then
                    strError = "Error loading timestamp value " & strFieldDescriptor & "; 4 byte typesize expected"
                    Return False
                End If
                Dim intYear As Integer
                Dim intMonth As Integer
                Dim intDay As Integer
                Dim intHour As Integer
                Dim intMinute As Integer
                Dim intSeconds As Integer
                ' Load4ByteTimestamp unpacks the bits. The year is the raw 7-bit value, and
                ' seconds come back doubled, so they are always even.
                Load4ByteTimestamp(bData, colStartIndexes.Item(1) - 1, intYear, intMonth, intDay, intHour, intMinute, intSeconds)
                ndNewData = CreateMsgNode(docDummy, strName, strDescription)
                SaveChildNode(docDummy, ndNewData, "year", intYear)
                SaveChildNode(docDummy, ndNewData, "month", intMonth)
                SaveChildNode(docDummy, ndNewData, "day", intDay)
                SaveChildNode(docDummy, ndNewData, "hour", intHour)
                SaveChildNode(docDummy, ndNewData, "minute", intMinute)
                SaveChildNode(docDummy, ndNewData, "seconds", intSeconds)
                Return True
            ' An unknown type fails the whole message, so a mistyped type attribute in the
            ' catalogue stops parsing at that field.
            Case Else
                strError = "Unrecognized data type: '" & strDataType & "' " & strFieldDescriptor
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Copies lngLength bytes starting at lngStart into a new array. Returns False, with bNew
    ''' Nothing, for a Nothing source, a negative start, a length of zero or less, or a range that
    ''' runs past the end; e.g. start 0 with length 804 needs at least 804 source bytes.
    ''' </summary>
    Private Shared Function GetSubArray(ByVal bData() As Byte, ByVal lngStart As Long, ByVal lngLength As Long, ByRef bNew() As Byte) As Boolean

        bNew = Nothing
        If Not bData Is Nothing Then
            If lngStart >= 0 And lngLength > 0 Then
                Dim lngEnd As Long = lngStart + lngLength - 1
                If bData.Length >= lngEnd + 1 Then
                    ReDim bNew(lngLength - 1)
                    Dim l As Long
                    For l = lngStart To lngEnd
                        bNew(l - lngStart) = bData(l)
                    Next
                    Return True
                End If
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Creates the field element in doc without attaching it to doc, and writes the description
    ''' attribute only when it is non-empty. Because the node belongs to that document, it has to be
    ''' imported with ImportNode before it can be appended inside a different XmlDocument.
    ''' </summary>
    Private Shared Function CreateMsgNode(doc As XmlDocument, ByVal strName As String, ByVal strDescription As String) As XmlNode

        Dim ndNew As XmlNode = CreateNode(doc, strName)
        If strDescription <> "" Then MyXmlFunctions.SaveAttribute(doc, ndNew, "description", strDescription)

        Return ndNew

    End Function
    ''' <summary>
    ''' The child's text is set through InnerText, so markup characters in the value are escaped
    ''' rather than parsed.
    ''' </summary>
    Private Shared Sub SaveChildNode(doc As XmlDocument, ByVal ndParent As XmlNode, ByVal strName As String, ByVal strValue As String)

        Dim ndChild As XmlNode
        ndChild = CreateNode(doc, strName)
        ndChild.InnerText = strValue
        ndParent.AppendChild(ndChild)
        ndChild = Nothing

    End Sub
    ''' <summary>
    ''' CreateElement throws for names that are not valid XML names, such as names with spaces or a
    ''' leading digit. On Error Resume Next catches that, and the failure is turned into a
    ''' RaiseError call that quotes the bad name.
    ''' </summary>
    Private Shared Function CreateNode(doc As XmlDocument, ByVal strName As String) As XmlNode

        Dim strError As String = ""

        Dim ndNew As XmlNode
        On Error Resume Next
        ndNew = doc.CreateElement(strName)
        If Err.Number <> 0 Then
            strError = "Error creating xml node, invalid name: '" & strName & "'"
        End If
        On Error GoTo 0

        If strError <> "" Then RaiseError("CreateNode", strError, CLASS_NAME)

        Return ndNew

    End Function

    ''' <summary>
    ''' Resolves the byte attribute to a single 1-based position. A resolved value below 1 counts as
    ''' failure; e.g. FACIAL_IMAGE_START alone with a start of -1.
    ''' </summary>
    Private Shared Function LoadByte(
            ndData As XmlNode,
            ByVal intDataLength As Integer,
            ByVal intPrintedInfoStart As Integer,
            ByVal intFacialImageStart As Integer,
            ByRef eKeywordIndexType As enKeywordIndexType,
            ByRef intByte As Integer) _
            As Boolean

        eKeywordIndexType = enKeywordIndexType.itUNDEFINED

        Return LoadByteIndex(ndData, "byte", intDataLength, intPrintedInfoStart, intFacialImageStart, intByte, eKeywordIndexType) AndAlso intByte >= 1

    End Function

    ''' <summary>
    ''' Resolves firstByte and lastByte; success needs firstByte of at least 1 and lastByte no lower
    ''' than firstByte. On failure it sets fKeywordIndexNotSet when either end used the keyword of a
    ''' block whose start is not positive, so ParseData can report the field as not found. Because
    ''' of AndAlso, lastByte is not read when firstByte fails to resolve, and the flag then stays
    ''' False.
    ''' </summary>
    Private Shared Function LoadBytes(
            ndData As XmlNode,
            ByVal intDataLength As Integer,
            ByVal intPrintedInfoStart As Integer,
            ByVal intFacialImageStart As Integer,
            ByRef eFirstKeywordIndexType As enKeywordIndexType,
            ByRef eLastKeywordIndexType As enKeywordIndexType,
            ByRef intFirstByte As Integer,
            ByRef intLastByte As Integer,
            ByRef fKeywordIndexNotSet As Boolean) _
            As Boolean

        eFirstKeywordIndexType = enKeywordIndexType.itUNDEFINED
        eLastKeywordIndexType = enKeywordIndexType.itUNDEFINED
        fKeywordIndexNotSet = False

        If LoadByteIndex(ndData, "firstByte", intDataLength, intPrintedInfoStart, intFacialImageStart, intFirstByte, eFirstKeywordIndexType) AndAlso LoadByteIndex(ndData, "lastByte", intDataLength, intPrintedInfoStart, intFacialImageStart, intLastByte, eLastKeywordIndexType) Then
            If intFirstByte >= 1 And intLastByte >= intFirstByte Then
                Return True
            End If

            If intPrintedInfoStart <= 0 And (eFirstKeywordIndexType = enKeywordIndexType.itPRINTED_INFO_START Or eLastKeywordIndexType = enKeywordIndexType.itPRINTED_INFO_START) Then
                fKeywordIndexNotSet = True
            ElseIf intFacialImageStart <= 0 And (eFirstKeywordIndexType = enKeywordIndexType.itFACIAL_IMAGE_START Or eLastKeywordIndexType = enKeywordIndexType.itFACIAL_IMAGE_START) Then
                fKeywordIndexNotSet = True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Records which keyword, if any, a byte attribute was resolved from; itUNDEFINED covers plain
    ''' numbers and failed resolutions.
    ''' </summary>
    Private Enum enKeywordIndexType
        itUNDEFINED
        itEND_OF_DATA
        itPRINTED_INFO_START
        itFACIAL_IMAGE_START
    End Enum

    ''' <summary>
    ''' Result of keyword resolution: the keyword kind and the computed 1-based position, which is
    ''' -1 until set.
    ''' </summary>
    Private Class CKeywordIndexData
        Public m_eType As enKeywordIndexType
        Public m_intIndex As Integer

        Public Sub New()

            m_eType = enKeywordIndexType.itUNDEFINED
            m_intIndex = -1

        End Sub
    End Class

    ''' <summary>
    ''' Reads the attribute named strName and returns its value directly when GetInt accepts it.
    ''' Otherwise it tries the keywords END_OF_DATA, PRINTED_INFO_START and FACIAL_IMAGE_START in
    ''' that order and returns the first one that resolves.
    ''' </summary>
    Private Shared Function LoadByteIndex(
            ndData As XmlNode,
            ByVal strName As String,
            ByVal intDataLength As Integer,
            ByVal intPrintedInfoStart As Integer,
            ByVal intFacialImageStart As Integer,
            ByRef intIndex As Integer,
            ByRef eKeywordIndexType As enKeywordIndexType) _
            As Boolean

        Dim strValue As String = ""
        eKeywordIndexType = enKeywordIndexType.itUNDEFINED

        MyXmlFunctions.GetAttributeValue(ndData, strName, strValue, False)
        ' A plain number is taken before any keyword is tried, so 12 resolves to 12 with
        ' eKeywordIndexType left as itUNDEFINED.
        If GetInt(strValue, intIndex) Then Return True

        'Some values may be relative to the data length...
        Dim l As Integer
        Dim strReplace As String = ""
        ' The order matters only when a value contains more than one keyword: the first keyword in
        ' this order that resolves is used.
        For l = 1 To 3
            Select Case l
                Case 1
                    strReplace = "END_OF_DATA"
                Case 2
                    strReplace = "PRINTED_INFO_START"
                Case 3
                    strReplace = "FACIAL_IMAGE_START"
            End Select

            Dim objIndexData As CKeywordIndexData = Nothing
            If LoadKeywordByteIndex(strValue, strReplace, intDataLength, intPrintedInfoStart, intFacialImageStart, objIndexData) Then
                intIndex = objIndexData.m_intIndex
                eKeywordIndexType = objIndexData.m_eType
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Resolves a byte attribute from a plain number, from the END_OF_DATA keyword alone (in any
    ''' case), or from END_OF_DATA with a single + or - offset. Example: END_OF_DATA - 3 with a data
    ''' length of 100 becomes 100-3 after replacement and space removal, and then 97. It has no
    ''' handling for the printed-info or facial-image keywords.
    ''' </summary>
    Private Shared Function OLD_LoadByteIndex(ndData As XmlNode, ByVal strName As String, ByVal intDataLength As Integer, ByRef intIndex As Integer) As Boolean

        Dim strValue As String = ""

        MyXmlFunctions.GetAttributeValue(ndData, strName, strValue, False)
        If GetInt(strValue, intIndex) Then Return True

        'Some values may be relative to the data length...
        If UCase(strValue) = "END_OF_DATA" Then
            intIndex = intDataLength
            Return True
        End If
        Dim strReplace As String = Replace(strValue, "END_OF_DATA", intDataLength, 1, -1, CompareMethod.Binary)
        strReplace = Replace(strReplace, " ", "", 1, -1, CompareMethod.Binary)
        Dim intPos As Integer = InStr(strReplace, "+")
        If intPos > 1 Then
            Dim strFirst As String = Left(strReplace, intPos - 1)
            Dim strSecond As String = Right(strReplace, Len(strReplace) - intPos)
            Dim intFirst As Integer
            Dim intSecond As Integer
            If GetInt(strFirst, intFirst) And GetInt(strSecond, intSecond) Then
                intIndex = intFirst + intSecond
                Return True
            End If
        Else
            intPos = InStr(strReplace, "-")
            If intPos > 1 Then
                Dim strFirst As String = Left(strReplace, intPos - 1)
                Dim strSecond As String = Right(strReplace, Len(strReplace) - intPos)
                Dim intFirst As Integer
                Dim intSecond As Integer
                If GetInt(strFirst, intFirst) And GetInt(strSecond, intSecond) Then
                    intIndex = intFirst - intSecond
                    Return True
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Resolves strByteValue when it contains strKeyword. The keyword alone yields its base
    ''' position: the data length, the printed-info start or the facial-image start. The keyword
    ''' combined with a plus or minus number yields the base plus or minus that number. Any other
    ''' text around the keyword gives False.
    ''' </summary>
    Private Shared Function LoadKeywordByteIndex(
            ByVal strByteValue As String,
            ByVal strKeyword As String,
            ByVal intDataLength As Integer,
            ByVal intPrintedInfoStart As Integer,
            ByVal intFacialImageStart As Integer,
            ByRef objIndexType As CKeywordIndexData) _
            As Boolean

        objIndexType = Nothing
        strKeyword = UCase(strKeyword)

        ' The presence test ignores case, and the lone-keyword test compares uppercased text, so
        ' end_of_data on its own also matches.
        If InStr(strByteValue, strKeyword, CompareMethod.Text) > 0 Then
            If strKeyword = UCase(strByteValue) Then
                'In this case the value is only set to the keyword value...
                If strKeyword = "END_OF_DATA" Then
                    objIndexType = New CKeywordIndexData
                    With objIndexType
                        .m_eType = enKeywordIndexType.itEND_OF_DATA
                        .m_intIndex = intDataLength
                    End With
                    Return True

                ElseIf strKeyword = "PRINTED_INFO_START" Then
                    objIndexType = New CKeywordIndexData
                    With objIndexType
                        .m_eType = enKeywordIndexType.itPRINTED_INFO_START
                        .m_intIndex = intPrintedInfoStart
                    End With
                    Return True

                ElseIf strKeyword = "FACIAL_IMAGE_START" Then
                    objIndexType = New CKeywordIndexData
                    With objIndexType
                        .m_eType = enKeywordIndexType.itFACIAL_IMAGE_START
                        .m_intIndex = intFacialImageStart
                    End With
                    Return True
                End If
            End If

            Dim intIndex As Integer
            Select Case strKeyword
                Case "END_OF_DATA"
                    intIndex = intDataLength
                    objIndexType = New CKeywordIndexData
                    objIndexType.m_eType = enKeywordIndexType.itEND_OF_DATA
                Case "PRINTED_INFO_START"
                    intIndex = intPrintedInfoStart
                    objIndexType = New CKeywordIndexData
                    objIndexType.m_eType = enKeywordIndexType.itPRINTED_INFO_START
                Case "FACIAL_IMAGE_START"
                    intIndex = intFacialImageStart
                    objIndexType = New CKeywordIndexData
                    objIndexType.m_eType = enKeywordIndexType.itFACIAL_IMAGE_START
                Case Else
                    Return False
            End Select
            ' Example: FACIAL_IMAGE_START + 10 with a start of 3565 becomes 3565+10 after
            ' replacement and space removal, and then 3575. The + is looked for before any -, so a
            ' negative base still splits correctly: -1+5 splits at the + and gives 4.
            Dim strReplace As String = Replace(strByteValue, strKeyword, intIndex, 1, -1, CompareMethod.Binary)
            strReplace = Replace(strReplace, " ", "", 1, -1, CompareMethod.Binary)
            Dim intPos As Integer = InStr(strReplace, "+")
            ' Requiring intPos > 1 means there is at least one character before the operator, so a
            ' leading minus sign is not taken as the operator.
            If intPos > 1 Then
                Dim strFirst As String = Left(strReplace, intPos - 1)
                Dim strSecond As String = Right(strReplace, Len(strReplace) - intPos)
                Dim intFirst As Integer
                Dim intSecond As Integer
                If GetInt(strFirst, intFirst) And GetInt(strSecond, intSecond) Then
                    objIndexType.m_intIndex = intFirst + intSecond
                    Return True
                End If
            Else
                intPos = InStr(strReplace, "-")
                If intPos > 1 Then
                    Dim strFirst As String = Left(strReplace, intPos - 1)
                    Dim strSecond As String = Right(strReplace, Len(strReplace) - intPos)
                    Dim intFirst As Integer
                    Dim intSecond As Integer
                    If GetInt(strFirst, intFirst) And GetInt(strSecond, intSecond) Then
                        objIndexType.m_intIndex = intFirst - intSecond
                        Return True
                    End If
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' type is returned as read, and ParseData lowercases it. typeSize is returned only when it is
    ''' a positive integer; otherwise it is -1.
    ''' </summary>
    Private Shared Sub LoadDataType(ndData As XmlNode, ByRef strType As String, ByRef intTypeSize As Integer)

        intTypeSize = -1

        MyXmlFunctions.GetAttributeValue(ndData, "type", strType, False)
        Dim intTempTypeSize As Integer
        If MyXmlFunctions.GetIntAttribute(ndData, "typeSize", intTempTypeSize) Then
            If intTempTypeSize > 0 Then intTypeSize = intTempTypeSize
        End If

    End Sub

    ''' <summary>
    ''' Decodes one item whose byte span must equal intTypeSize. One byte is read as an ASCII digit
    ''' character and parsed, two or four bytes as a signed integer in BitConverter's machine byte
    ''' order, and other sizes fail. Example: the single byte &amp;H37 is the character 7 and gives
    ''' 7, while the 2-byte span &amp;H10, &amp;H00 gives 16 on a little-endian machine.
    ''' </summary>
    Private Shared Function LoadInt(ByRef bData() As Byte, ByVal intFirst As Integer, ByVal intLast As Integer, ByVal intTypeSize As Integer, ByRef intValue As Integer, ByRef strError As String) As Boolean

        strError = ""

        Dim l As Integer = intLast - intFirst + 1

        If l <> intTypeSize Then
            strError = "invalid type size"
            Return False
        End If

        If intTypeSize = 1 Then
            Dim strData As String = System.Text.Encoding.ASCII.GetString(bData, intFirst, 1)
            If Not GetInt(strData, intValue) Then
                strError = "invalid 'int' value: '" & strData & "'"
                Return False
            End If
        ElseIf intTypeSize = 2 Then
            intValue = System.BitConverter.ToInt16(bData, intFirst)
        ElseIf intTypeSize = 4 Then
            intValue = System.BitConverter.ToInt32(bData, intFirst)
        Else
            strError = "unsupported type size: '" & intTypeSize & "' for int data type"
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Returns the span as ASCII text when its length equals intTypeSize. A leading zero byte makes
    ''' the whole item an empty string even if later bytes are non-zero, and bytes above 127 decode
    ''' to ? under the ASCII encoding.
    ''' </summary>
    Private Shared Function LoadString(ByRef bData() As Byte, ByVal intFirst As Integer, ByVal intLast As Integer, ByVal intTypeSize As Integer, ByRef strValue As String, ByRef strError As String) As Boolean

        strError = ""
        strValue = ""

        Dim l As Integer = intLast - intFirst + 1
        If l <> intTypeSize Then
            strError = "invalid type size"
            Return False
        End If

        If bData(intFirst) = 0 Then
            'If the starting byte value is '0', just return an empty string...
            strValue = ""
        Else
            strValue = System.Text.Encoding.ASCII.GetString(bData, intFirst, intTypeSize)
        End If

        Return True

    End Function

    Private Shared Function LoadPrintedInformation(ByRef bData() As Byte, ByVal intFirst As Integer, ByVal intLast As Integer, ByRef strName As String, ByRef strAffiliation1 As String, ByRef strAffiliation2 As String, ByRef strExpirationDate As String, ByRef strCardSerial As String, ByRef strIssuerId As String, ByRef fAffiliation2Found As Boolean, ByRef strOrgAffiliation1 As String, ByRef strOrgAffiliation2 As String, ByRef strError As String, ByRef arrStrippedFields() As CStrippedField) As Boolean

        strError = ""
        strName = ""
        strAffiliation1 = ""
        strAffiliation2 = ""
        strExpirationDate = ""
        strCardSerial = ""
        strIssuerId = ""
        fAffiliation2Found = False
        strOrgAffiliation1 = ""
        strOrgAffiliation2 = ""
        arrStrippedFields = Nothing

        'Load only the printedinfo data into a local array...
        Dim bPrintedInfo(intLast - intFirst) As Byte
        Dim l As Integer
        Dim intPrintedData As Integer = -1
        For l = intFirst To intLast
            intPrintedData = intPrintedData + 1
            bPrintedInfo(intPrintedData) = bData(l)
        Next

        'Create a collection to store all of the stripped field objects...
        Dim colStripped As New Collection
        Dim objStripped As CStrippedField = Nothing

        Dim intIndex As Integer = 0
        Dim intTag1Index As Integer
        Dim intTag2Index As Integer

        'NAME
        If Not GetStringBetweenTags("Name", bPrintedInfo, intIndex, 1, 2, strName, intTag1Index, intTag2Index, objStripped) Then
            strError = "Unable to parse 'Name' from printed information"
            Return False
        Else
            If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            intIndex = intTag2Index
        End If

        'AFFILIATION LINE 1
        Dim intThisIndex As Integer
        intThisIndex = intIndex
        If Not GetStringBetweenTags("Affiliation line 1", bPrintedInfo, intIndex, 2, 3, strAffiliation1, intTag1Index, intTag2Index, objStripped) Then
            intIndex = intThisIndex
            If Not GetStringBetweenTags("Affiliation line 1", bPrintedInfo, intIndex, 2, 4, strAffiliation1, intTag1Index, intTag2Index, objStripped) Then
                strError = "Unable to parse 'Affiliation line 1' from printed information"
                Return False
            Else
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
                intIndex = intTag2Index
            End If
        Else
            If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            intIndex = intTag2Index
            'AFFILIATION LINE 2
            If Not GetStringBetweenTags("Affiliation line 2", bPrintedInfo, intIndex, 3, 4, strAffiliation2, intTag1Index, intTag2Index, objStripped) Then
                strError = "Unable to parse 'Affiliation line 2' from printed information"
                Return False
            Else
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
                intIndex = intTag2Index
                fAffiliation2Found = True
            End If
        End If

        'EXPIRATION DATE
        If Not GetStringBetweenTags("Expiration date", bPrintedInfo, intIndex, 4, 5, strExpirationDate, intTag1Index, intTag2Index, objStripped) Then
            strError = "Unable to parse 'Expiration date' from printed information"
            Return False
        Else
            If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            intIndex = intTag2Index
        End If

        'AGENCY CARD SERIAL NUMBER
        If Not GetStringBetweenTags("Agency Card Serial Number", bPrintedInfo, intIndex, 5, 6, strCardSerial, intTag1Index, intTag2Index, objStripped) Then
            strError = "Unable to parse 'Agency Card Serial Number' from printed information"
            Return False
        Else
            If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            intIndex = intTag2Index
        End If

        'ISSUER IDENTIFICATION
        intThisIndex = intIndex
        Dim fIssuerIdFound As Boolean = False
        If GetStringBetweenTags("Issuer Identification", bPrintedInfo, intIndex, 6, 7, strIssuerId, intTag1Index, intTag2Index, objStripped) Then
            If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            fIssuerIdFound = True
            intIndex = intTag2Index
            Dim intThisIndex2 As Integer = intIndex
            If GetStringBetweenTags("Organization Affiliation (Line 1)", bPrintedInfo, intIndex, 7, 8, strOrgAffiliation1, intTag1Index, intTag2Index, objStripped) Then
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
                intIndex = intTag2Index
                ' The result is not checked. When this search fails, GetStringBetweenTags leaves
                ' objStripped Nothing and the line empty, so nothing is added for it.
                GetStringBetweenTags("Organization Affiliation (Line 2)", bPrintedInfo, intIndex, 8, 254, strOrgAffiliation2, intTag1Index, intTag2Index, objStripped)
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            Else
                intIndex = intThisIndex2
                GetStringBetweenTags("Organization Affiliation (Line 1)", bPrintedInfo, intIndex, 7, 254, strOrgAffiliation1, intTag1Index, intTag2Index, objStripped)
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            End If
        Else
            intIndex = intThisIndex
            If GetStringBetweenTags("Issuer Identification", bPrintedInfo, intIndex, 6, 8, strIssuerId, intTag1Index, intTag2Index, objStripped) Then
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
                fIssuerIdFound = True
                intIndex = intTag2Index
                GetStringBetweenTags("Organization Affiliation (Line 2)", bPrintedInfo, intIndex, 8, 254, strOrgAffiliation2, intTag1Index, intTag2Index, objStripped)
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            End If
        End If
        ' Last resort: issuer identification ending at tag 254 with no organisation lines. If this
        ' also fails, the whole printed-information block is rejected.
        If Not fIssuerIdFound Then
            intIndex = intThisIndex
            If Not GetStringBetweenTags("Issuer Identification", bPrintedInfo, intIndex, 6, 254, strIssuerId, intTag1Index, intTag2Index, objStripped) Then
                strError = "Unable to parse 'Issuer Identification' from printed information"
                Return False
            Else
                If Not objStripped Is Nothing Then colStripped.Add(objStripped)
            End If
        End If
        ' The Collection is copied into a 0-based array so that ParseMessageData can merge it with
        ' other fields' records.
        If colStripped.Count > 0 Then
            ReDim arrStrippedFields(colStripped.Count - 1)
            Dim intCount As Integer = colStripped.Count
            For l = 1 To intCount
                arrStrippedFields(l - 1) = CType(colStripped(l), CStrippedField)
            Next
        End If
        colStripped = Nothing

        Return True

    End Function
    ''' <summary>
    ''' Pairs a printed-information field label with its text before and after control characters
    ''' were replaced.
    ''' </summary>
    Private Class CStrippedField
        Public m_strField As String
        Public m_strOrigValue As String
        Public m_strStrippedValue As String

        Public Sub New(ByVal strField As String, ByVal strOrigValue As String, ByVal strStrippedValue As String)

            m_strField = strField
            m_strOrigValue = strOrigValue
            m_strStrippedValue = strStrippedValue

        End Sub
    End Class
    ''' <summary>
    ''' Scans forward from intStartIndex for the first bTag1, then for the first bTag2 after it, and
    ''' returns as ASCII the bytes from two positions past bTag1 up to just before bTag2. Example:
    ''' tag1 at 10 and tag2 at 17 give bytes 12 to 16, five characters. Tags at 10 and 11, or at 10
    ''' and 12, give an empty value but still return True. objStripped is set only when stripping
    ''' changed the text.
    ''' </summary>
    Private Shared Function GetStringBetweenTags(ByVal strFieldName As String, ByRef bData() As Byte, ByVal intStartIndex As Integer, ByVal bTag1 As Byte, ByVal bTag2 As Byte, ByRef strValue As String, ByRef intTag1Index As Integer, ByRef intTag2Index As Integer, ByRef objStripped As CStrippedField) As Boolean

        strValue = ""
        intTag1Index = -1
        intTag2Index = -1
        objStripped = Nothing

        Dim l As Integer
        For l = intStartIndex To bData.Length - 1
            If intTag1Index < 0 Then
                If bData(l) = bTag1 Then intTag1Index = l
            Else
                If bData(l) = bTag2 Then
                    intTag2Index = l
                    Exit For
                End If
            End If
        Next

        If intTag1Index < 0 Or intTag2Index < 0 Then
            Return False
        End If
        Dim intFirst As Integer = intTag1Index + 2
        Dim intLast As Integer = intTag2Index - 1
        If intLast >= intFirst Then
            Dim intLen As Integer = (intLast + 1) - intFirst
            strValue = System.Text.Encoding.ASCII.GetString(bData, intFirst, intLen)
        End If

        'Remove any non-printable chars from the returned strValue...
        Dim strNewValue As String = StripNonPrintChars(strValue)
        If strNewValue <> strValue Then
            objStripped = New CStrippedField(strFieldName, strValue, strNewValue)
            strValue = strNewValue
        End If

        Return True

    End Function

    ''' <summary>
    ''' Replaces each character from 0x00 to 0x1F with a space, so the length stays the same; e.g. a
    ''' tab inside a value becomes a space. Characters above 0x1F are left unchanged.
    ''' </summary>
    Private Shared Function StripNonPrintChars(ByVal strOrig As String) As String

        If strOrig = "" Then Return ""

        Dim strNew As String = strOrig

        'Replace any non-printable characters from strVal with ' '...
        Dim strPattern As String = "[\x00-\x1F]"
        Dim myRegEx As New System.Text.RegularExpressions.Regex(strPattern)
        strNew = myRegEx.Replace(strNew, " ")

        Return strNew

    End Function
    ''' <summary>
    ''' Maps a field name, compared in lowercase, to a CHUID field and loads its bytes from 0-based
    ''' indexes. Unmapped names return True with fIsChuidBinary False. Mapped names set
    ''' fIsChuidBinary True before loading, so a False return still identifies the field.
    ''' </summary>
    Private Shared Function CheckChuidBinary(ByVal strFieldName As String, bData() As Byte, ByVal intStartIndex As Integer, ByVal intEndIndex As Integer, ByRef fIsChuidBinary As Boolean, ByRef eField As CChuidFuncs.enChuidField, ByRef bField() As Byte, ByRef strError As String) As Boolean

        fIsChuidBinary = False
        eField = CChuidFuncs.enChuidField.cfUNDEFINED
        bField = Nothing
        strError = ""

        strFieldName = LCase(strFieldName)
        Select Case strFieldName
            Case "fascn"
                eField = CChuidFuncs.enChuidField.cfFascn
            Case "orgcode"
                eField = CChuidFuncs.enChuidField.cfOrgId
            Case "duns"
                eField = CChuidFuncs.enChuidField.cfDuns
            Case "guid"
                eField = CChuidFuncs.enChuidField.cfGuid
            Case "expdate"
                eField = CChuidFuncs.enChuidField.cfExpireDate
            Case "authkeymap"
                eField = CChuidFuncs.enChuidField.cfAuthKeyMap
            Case "asymmetricsignature"
                eField = CChuidFuncs.enChuidField.cfAsymmetricSignature
            Case Else
                Return True
        End Select

        fIsChuidBinary = True
        Dim strEncodedValue As String = ""

        If Not LoadBinary(bData, intStartIndex, intEndIndex, strEncodedValue, strError, bField) Then
            strError = "LoadBinary failed for field '" & eField.ToString & "': " & strError
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Copies the 0-based inclusive range into a new array and returns it both as bytes and as
    ''' Base64 text. A negative start, or an end before the start, returns False with nothing
    ''' loaded.
    ''' </summary>
    Private Shared Function LoadBinary(ByRef bData() As Byte, ByVal intFirst As Integer, ByVal intLast As Integer, ByRef strEncodedValue As String, ByRef strError As String, Optional ByRef bBinaryData() As Byte = Nothing) As Boolean

        strError = ""
        strEncodedValue = ""
        bBinaryData = Nothing

        If intFirst < 0 Then
            strError = "invalid 'intFirst' index"
            Return False
        End If
        If intLast < intFirst Then
            strError = "invalid 'intLast' index"
            Return False
        End If
        If intLast >= bData.Length Then
            strError = "invalid 'intLast' index"
        End If

        Dim bTemp(intLast - intFirst) As Byte
        Dim l As Integer
        Dim intNew As Integer = -1
        For l = intFirst To intLast
            intNew = intNew + 1
            bTemp(intNew) = bData(l)
        Next
        strEncodedValue = Convert.ToBase64String(bTemp)
        bBinaryData = bTemp

        Return True

    End Function
    ''' <summary>
    ''' Creates or overwrites strFile and writes the first len bytes of bData; bData must hold at
    ''' least that many bytes or FileStream.Write throws.
    ''' </summary>
    Private Shared Sub WriteBinaryData(ByVal bData() As Byte, ByVal strFile As String)
        Dim fs As New IO.FileStream(strFile, IO.FileMode.Create)
        Dim len As Long = 1102
        fs.Write(bData, 0, len)
        fs.Close()
    End Sub

    ''' <summary>
    ''' Returns True only when every byte in the 0-based inclusive range is zero. A Nothing array,
    ''' or a range that is invalid or out of bounds, gives False.
    ''' </summary>
    Private Shared Function CheckNullValue(bData() As Byte, ByVal intFirst As Integer, ByVal intLast As Integer) As Boolean

        If (bData Is Nothing) Then
            Return False
        End If

        If intFirst >= 0 And intLast >= intFirst Then
            If intLast < bData.Length Then
                Dim fFound As Boolean = False
                Dim l As Integer
                For l = intFirst To intLast
                    Dim byteVal As Byte = CByte(0)
                    If bData(l) <> byteVal Then
                        fFound = True
                        Exit For
                    End If
                Next
                If Not fFound Then Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Decodes the range with LoadBCD, dropping its last character, and splits the result at FS
    ''' into at least six parts. The first part must begin with SS, parts two to five are taken as
    ''' they are, and the sixth part must contain ES with exactly 16 characters before it. Those 16
    ''' are split 10, 1, 4 and 1: PI is characters 1 to 10, OC is character 11, OI is characters 12
    ''' to 15 and POA is character 16.
    ''' </summary>
    Private Shared Function LoadFASCN(ByRef bData() As Byte, ByVal intFirst As Integer, ByVal intLast As Integer, ByRef strAgencyCode As String, ByRef strSystemCode As String, ByRef strCredentialNumber As String, ByRef strCS As String, ByRef strICI As String, ByRef strPI As String, ByRef strOC As String, ByRef strOI As String, ByRef strPOA As String, ByRef strError As String) As Boolean

        strAgencyCode = ""
        strSystemCode = ""
        strCredentialNumber = ""
        strCS = ""
        strICI = ""
        strPI = ""
        strOC = ""
        strOI = ""
        strPOA = ""

        'Returns the BCD value as a string...
        Dim strBCD As String = ""
        If Not LoadBCD(bData, intFirst, intLast, strBCD, strError, True) Then
            'strError has been set by LoadBCD...
            Return False
        End If

        'Now split the BCD value at its field separators...
        Dim arrValues As Object = Split(strBCD, "FS")

        'If the split array holds fewer than six values, return false...
        If UBound(arrValues) < 5 Then
            strError = "unrecognized BCD value: '" & strBCD & "'"
            Return False
        End If

        'Agency Code...
        strAgencyCode = arrValues(0)
        ' SS is removed from the front of the first part; e.g. SS0123 leaves 0123 as the agency
        ' code.
        If Left(strAgencyCode, 2) = "SS" Then
            strAgencyCode = Right(strAgencyCode, Len(strAgencyCode) - 2)
        Else
            strError = "'Start Sentinel' not found"
            Return False
        End If
        strSystemCode = arrValues(1)
        strCredentialNumber = arrValues(2)
        strCS = arrValues(3)
        strICI = arrValues(4)
        Dim strPI10_OC_OI_POA As String = arrValues(5)
        Dim intPos As Integer = InStr(strPI10_OC_OI_POA, "ES", CompareMethod.Text)
        If intPos = 0 Then
            strError = "'End Sentinel' not found"
            Return False
        End If
        ' Everything from ES onward is dropped before the 16-character length test.
        strPI10_OC_OI_POA = Left(strPI10_OC_OI_POA, intPos - 1)
        If Len(strPI10_OC_OI_POA) <> 16 Then
            strError = "Invalid value found for PI, OC, OI and POA string; 16 characters expected in value: '" & strPI10_OC_OI_POA & "'"
            Return False
        Else
            strPI = Left(strPI10_OC_OI_POA, 10)
            strOC = Mid(strPI10_OC_OI_POA, 11, 1)
            strOI = Mid(strPI10_OC_OI_POA, 12, 4)
            strPOA = Mid(strPI10_OC_OI_POA, 16)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Decodes a byte range as a stream of 5-bit characters, matching each against a lookup of the
    ''' digits 0 to 9 and the markers SS, FS and ES, and returns the characters joined. The bit
    ''' count must be a multiple of 5; e.g. 25 bytes give 200 bits and 40 characters. With
    ''' fIgnoreLastChar True the final character is not decoded, so 40 become 39. An unknown pattern
    ''' fails, and its bits are quoted in strError.
    ''' </summary>
    Private Shared Function LoadBCD(ByRef bData() As Byte, ByVal intFirst As Integer, ByVal intLast As Integer, ByRef strDecodedValue As String, ByRef strError As String, Optional ByVal fIgnoreLastChar As Boolean = True) As Boolean

        strDecodedValue = ""

        'Create the bit arrays used for decoding the LBCD data...
        Dim bits0 As Boolean() = New Boolean() {False, False, False, False, True}
        Dim bits1 As Boolean() = New Boolean() {True, False, False, False, False}
        Dim bits2 As Boolean() = New Boolean() {False, True, False, False, False}
        Dim bits3 As Boolean() = New Boolean() {True, True, False, False, True}
        Dim bits4 As Boolean() = New Boolean() {False, False, True, False, False}
        Dim bits5 As Boolean() = New Boolean() {True, False, True, False, True}
        Dim bits6 As Boolean() = New Boolean() {False, True, True, False, True}
        Dim bits7 As Boolean() = New Boolean() {True, True, True, False, False}
        Dim bits8 As Boolean() = New Boolean() {False, False, False, True, False}
        Dim bits9 As Boolean() = New Boolean() {True, False, False, True, True}
        Dim bitsS As Boolean() = New Boolean() {True, True, False, True, False}
        Dim bitsF As Boolean() = New Boolean() {True, False, True, True, False}
        Dim bitsE As Boolean() = New Boolean() {True, True, True, True, True}

        Dim arrTempBit As BitArray = Nothing
        Dim strKey As String = ""
        Dim intFor As Integer

        ' The lookup is rebuilt on every call from the patterns above; each key is the text
        ' emitted when that pattern is found.
        Dim obtHash As New Hashtable
        For intFor = 1 To 13
            Select Case intFor
                Case 1
                    arrTempBit = New BitArray(bits0)
                    strKey = "0"
                Case 2
                    arrTempBit = New BitArray(bits1)
                    strKey = "1"
                Case 3
                    arrTempBit = New BitArray(bits2)
                    strKey = "2"
                Case 4
                    arrTempBit = New BitArray(bits3)
                    strKey = "3"
                Case 5
                    arrTempBit = New BitArray(bits4)
                    strKey = "4"
                Case 6
                    arrTempBit = New BitArray(bits5)
                    strKey = "5"
                Case 7
                    arrTempBit = New BitArray(bits6)
                    strKey = "6"
                Case 8
                    arrTempBit = New BitArray(bits7)
                    strKey = "7"
                Case 9
                    arrTempBit = New BitArray(bits8)
                    strKey = "8"
                Case 10
                    arrTempBit = New BitArray(bits9)
                    strKey = "9"
                Case 11
                    arrTempBit = New BitArray(bitsS)
                    strKey = "SS"
                Case 12
                    arrTempBit = New BitArray(bitsF)
                    strKey = "FS"
                Case 13
                    arrTempBit = New BitArray(bitsE)
                    strKey = "ES"
            End Select
            obtHash.Add(strKey, arrTempBit)
        Next


        Dim intDataLen As Integer = intLast - intFirst + 1
        If intDataLen <= 0 Then
            strError = "invalid indexes"
            Return False
        End If
        Dim bTemp(intDataLen - 1) As Byte
        Dim l As Integer
        Dim intNew As Integer = -1
        For l = intFirst To intLast
            intNew = intNew + 1
            bTemp(intNew) = bData(l)
        Next

        Dim intTotalBit As Integer = bTemp.Length * 8
        Dim intTotalChar As Integer = CInt(intTotalBit / 5)
        If intTotalBit Mod 5 <> 0 Then
            strError = "invalid number of bits for BCD data; '" & intTotalBit & "' total bits were loaded, and this number of bits is not divisible by 5; (5 bits are required for each BCD character)"
            Return False
        End If

        Dim arrBit(bTemp.Length - 1) As BitArray
        For intFor = 0 To bTemp.Length - 1
            ' A BitArray built from a byte puts the least significant bit at index 0. ReverseBits
            ' flips that order, so the stream below runs from each byte's most significant bit;
            ' e.g. &H80 contributes a 1 followed by seven 0 bits.
            Dim myBit As Object = New BitArray(New Byte() {bTemp(intFor)})
            myBit = ReverseBits(myBit)
            arrBit(intFor) = CType(myBit, BitArray)
        Next
        Dim myAllBit As Object = New BitArray(intTotalBit)
        Dim intTmpAllBit As Integer = -1
        For intFor = 0 To bTemp.Length - 1
            Dim barrayTemp As BitArray = arrBit(intFor)
            For l = 0 To barrayTemp.Length - 1
                intTmpAllBit = intTmpAllBit + 1
                myAllBit(intTmpAllBit) = barrayTemp(l)
            Next
        Next

        Dim sb As New Text.StringBuilder
        intTmpAllBit = 0
        While intTmpAllBit < myAllBit.Length
            Dim strBCDValue As String = ""
            ' This test is true only for the final group, whose start plus 5 equals the bit count.
            ' That group is skipped when fIgnoreLastChar is True; e.g. in a 200-bit stream, the
            ' group starting at bit 195.
            If (intTmpAllBit + 5) >= myAllBit.Length Then
                If fIgnoreLastChar Then Exit While
            End If
            If Not GetBCDValue(intTmpAllBit, myAllBit, obtHash, strBCDValue) Then
                strError = "unable to get BCD value for bits: '" & GetBitValues(myAllBit, intTmpAllBit, 5) & "'"
                Return False
            End If
            sb.Append(strBCDValue)

            intTmpAllBit = intTmpAllBit + 5
        End While
        strDecodedValue = sb.ToString

        obtHash = Nothing

        Return True

    End Function
    ''' <summary>
    ''' Reads 4 bytes from the 0-based index intFirst as one 32-bit field, with bit n being bit n
    ''' Mod 8 of byte n \ 8. Bits 0-4 hold seconds divided by 2, bits 5-10 the minute, 11-15 the
    ''' hour, 16-20 the day, 21-24 the month and 25-31 the year. bData must hold 4 bytes from
    ''' intFirst.
    ''' </summary>
    Private Shared Sub Load4ByteTimestamp(ByRef bData() As Byte, ByVal intFirst As Integer, ByRef intYear As Integer, ByRef intMonth As Integer, ByRef intDay As Integer, ByRef intHour As Integer, ByRef intMinute As Integer, ByRef intSeconds As Integer)

        Dim bTimestamp(3) As Byte
        Dim l As Integer
        For l = 1 To 4
            bTimestamp(l - 1) = bData(intFirst + l - 1)
        Next

        intYear = GetIntFromBits(25, 31, bTimestamp)
        intMonth = GetIntFromBits(21, 24, bTimestamp)
        intDay = GetIntFromBits(16, 20, bTimestamp)
        intHour = GetIntFromBits(11, 15, bTimestamp)
        intMinute = GetIntFromBits(5, 10, bTimestamp)
        intSeconds = 2 * GetIntFromBits(0, 4, bTimestamp)

    End Sub

    ''' <summary>
    ''' Packs the six values into the layout Load4ByteTimestamp reads, filling bits upward from bit
    ''' 0 in this order: seconds / 2 (5 bits), minute (6), hour (5), day (5), month (4), year (7),
    ''' 32 bits in all. Each value keeps only its low bits, so a year survives unchanged only within
    ''' 0 to 127.
    ''' </summary>
    Private Shared Function Save4ByteTimestamp(ByVal intYear As Integer, ByVal intMonth As Integer, ByVal intDay As Integer, ByVal intHour As Integer, ByVal intMinute As Integer, ByVal intSeconds As Integer) As Byte()

        Dim barray4Bytes As New BitArray(32)
        Dim lng As Long
        For lng = 1 To 32
            barray4Bytes.Item(lng - 1) = False
        Next

        Dim barray As BitArray

        'Save the timestamp into the byte values...
        barray = GetBitsFromInt(CShort(intSeconds \ 2), 5)
        Dim lngIndex As Long = -1
        For lng = 0 To barray.Length - 1
            lngIndex = lngIndex + 1
            barray4Bytes.Item(lngIndex) = barray.Item(lng)
        Next
        barray = GetBitsFromInt(CShort(intMinute), 6)
        For lng = 0 To barray.Length - 1
            lngIndex = lngIndex + 1
            barray4Bytes.Item(lngIndex) = barray.Item(lng)
        Next
        barray = GetBitsFromInt(CShort(intHour), 5)
        For lng = 0 To barray.Length - 1
            lngIndex = lngIndex + 1
            barray4Bytes.Item(lngIndex) = barray.Item(lng)
        Next
        barray = GetBitsFromInt(CShort(intDay), 5)
        For lng = 0 To barray.Length - 1
            lngIndex = lngIndex + 1
            barray4Bytes.Item(lngIndex) = barray.Item(lng)
        Next
        barray = GetBitsFromInt(CShort(intMonth), 4)
        For lng = 0 To barray.Length - 1
            lngIndex = lngIndex + 1
            barray4Bytes.Item(lngIndex) = barray.Item(lng)
        Next
        barray = GetBitsFromInt(CShort(intYear), 7)
        For lng = 0 To barray.Length - 1
            lngIndex = lngIndex + 1
            barray4Bytes.Item(lngIndex) = barray.Item(lng)
        Next

        Dim bData(3) As Byte
        barray4Bytes.CopyTo(bData, 0)

        Return bData

    End Function

    ''' <summary>
    ''' Builds an XML description of 4 bytes: decimal and hexadecimal listings, one bit group per
    ''' byte, and the six timestamp fields as Load4ByteTimestamp reads them, each with a bits
    ''' attribute. Unlike Load4ByteTimestamp, the seconds value here is not doubled.
    ''' </summary>
    Private Shared Sub DoBitDebug(bData() As Byte, ByVal strFile As String)

        Dim sbBytes, sbHex As String
        sbBytes = ""
        sbHex = ""
        Dim colBits As New Collection
        Dim strAllBits As String = ""

        Dim i As Integer
        Dim l As Integer
        Dim intBin As Integer
        For i = 0 To 3
            l = i * 8
            intBin = l + 7
            If i = 0 Then
                sbBytes = bData(i)
                sbHex = Hex(bData(i))
            Else
                sbBytes = sbBytes & " " & bData(i)
                sbHex = sbHex & " " & Hex(bData(i))
            End If
            Dim strCurrentBits As String = ""
            GetIntFromBits(l, intBin, bData, strCurrentBits)
            colBits.Add(strCurrentBits)
        Next i
        Dim strCurrentBits2 As String = ""
        Dim colTimestampBits As New Collection
        Dim intY As Integer = GetIntFromBits(25, 31, bData, strCurrentBits2)
        colTimestampBits.Add(strCurrentBits2)
        Dim intMonth As Integer = GetIntFromBits(21, 24, bData, strCurrentBits2)
        colTimestampBits.Add(strCurrentBits2)
        Dim intDay As Integer = GetIntFromBits(16, 20, bData, strCurrentBits2)
        colTimestampBits.Add(strCurrentBits2)
        Dim intH As Integer = GetIntFromBits(11, 15, bData, strCurrentBits2)
        colTimestampBits.Add(strCurrentBits2)
        Dim intMin As Integer = GetIntFromBits(5, 10, bData, strCurrentBits2)
        colTimestampBits.Add(strCurrentBits2)
        Dim intSec As Integer = GetIntFromBits(0, 4, bData, strCurrentBits2)
        colTimestampBits.Add(strCurrentBits2)

        Dim doc As New XmlDocument
        Dim ndDebug As XmlNode = doc.CreateElement("timestampDebug")
        doc.AppendChild(ndDebug)
        Dim newNd As XmlNode = doc.CreateElement("ByteValues")
        newNd.InnerText = sbBytes
        ndDebug.AppendChild(newNd)
        newNd = doc.CreateElement("HexByteValues")
        newNd.InnerText = sbHex
        ndDebug.AppendChild(newNd)
        For i = 1 To colBits.Count
            newNd = doc.CreateElement("BitValues")
            newNd.InnerText = colBits.Item(i)
            ndDebug.AppendChild(newNd)
        Next i
        For i = 1 To colBits.Count
            strAllBits = strAllBits & colBits.Item(i)
        Next i
        newNd = doc.CreateElement("AllBitValues")
        newNd.InnerText = strAllBits
        ndDebug.AppendChild(newNd)
        newNd = doc.CreateElement("myTimestampValue")
        ndDebug.AppendChild(newNd)

        Dim strName As String = ""
        Dim strValue As String = ""
        Dim ndField As XmlNode
        For i = 1 To 6
            strCurrentBits2 = colTimestampBits.Item(i)
            Select Case i
                Case 1
                    strName = "year"
                    strValue = intY
                Case 2
                    strName = "month"
                    strValue = intMonth
                Case 3
                    strName = "day"
                    strValue = intDay
                Case 4
                    strName = "hour"
                    strValue = intH
                Case 5
                    strName = "minute"
                    strValue = intMin
                Case 6
                    strName = "seconds"
                    strValue = intSec
            End Select
            ndField = doc.CreateElement(strName)
            ndField.InnerText = strValue
            MyXmlFunctions.SaveAttribute(doc, ndField, "bits", strCurrentBits2)
            newNd.AppendChild(ndField)
        Next i
        doc = Nothing


    End Sub

    ''' <summary>
    ''' Sums the bits from intBitIndex1 to intBitIndex2, with intBitIndex1 as the least significant,
    ''' where bit n is bit n Mod 8 of byte n \ 8. Example: for bits 21 to 24 with only 21 and 23
    ''' set, the result is 1 + 4 = 5.
    ''' </summary>
    Private Shared Function GetIntFromBits(ByVal intBitIndex1 As Integer, ByVal intBitIndex2 As Integer, bData() As Byte, Optional ByRef strBinaryValue As String = "") As Integer

        Dim i As Integer
        Dim intValue As Integer = 0
        Dim intBin As Integer = -1
        strBinaryValue = ""
        Dim barray As New BitArray(bData)
        For i = intBitIndex1 To intBitIndex2
            intBin = intBin + 1
            If barray.Item(i) Then intValue = intValue + (2 ^ intBin)
        Next i

        Return intValue

    End Function
    ''' <summary>
    ''' Returns the low intBitCount bits of a 16-bit value, least significant first; positions
    ''' beyond the 16 available bits are False. Example: 13 with 4 bits gives 1, 0, 1, 1. A value
    ''' outside the Short range cannot be passed, because the conversion to Short throws
    ''' OverflowException.
    ''' </summary>
    Private Shared Function GetBitsFromInt(ByVal intValue As Short, ByVal intBitCount As Integer) As BitArray

        Dim bBytes As Byte() = BitConverter.GetBytes(intValue)
        Dim barray As New BitArray(bBytes)
        Dim barrayNew As New BitArray(intBitCount)
        Dim intBit As Integer
        For intBit = 1 To intBitCount
            If (intBit - 1) >= barray.Length Then
                barrayNew.Item(intBit - 1) = False
            Else
                barrayNew.Item(intBit - 1) = barray.Item(intBit - 1)
            End If
        Next
        Return barrayNew

    End Function

    ''' <summary>
    ''' Takes the 5 bits starting at intIndex and returns the key of the first table entry whose 5
    ''' bits all match, or False when none matches; intIndex + 4 must lie inside arr.
    ''' </summary>
    Private Shared Function GetBCDValue(ByVal intIndex As Integer, ByVal arr As BitArray, ByVal htBitValues As Hashtable, ByRef strValue As String) As Boolean

        strValue = ""

        'LBCD values are composed of sets of 5 bits; create a new BitArray object
        'to contain the BitArray to be tested...
        Dim bit(4) As Boolean
        Dim intBit As Integer
        For intBit = 0 To 4
            bit(intBit) = arr(intIndex + intBit)
        Next
        Dim arrayTest As New BitArray(bit)

        Dim strBCDChar As String
        Dim arrayBCDChar As BitArray
        For Each strBCDChar In htBitValues.Keys
            arrayBCDChar = CType(htBitValues(strBCDChar), BitArray)
            Dim fMatch As Boolean = True
            For intBit = 0 To 4
                If arrayBCDChar(intBit) = arrayTest(intBit) Then
                Else
                    fMatch = False
                    Exit For
                End If
            Next
            If fMatch Then
                strValue = strBCDChar
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Renders intCount bits from intIndex as 0 and 1 characters for error text, e.g. 10110.
    ''' </summary>
    Private Shared Function GetBitValues(ByVal arr As BitArray, ByVal intIndex As Integer, ByVal intCount As Integer) As String

        Dim sb As New Text.StringBuilder
        Dim intBit As Integer
        For intBit = intIndex To intIndex + intCount - 1
            If arr(intBit) Then
                sb.Append("1")
            Else
                sb.Append("0")
            End If
        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Returns a new array with the bit order reversed and leaves the input unchanged.
    ''' </summary>
    Private Shared Function ReverseBits(ByVal arr As BitArray) As BitArray

        Dim intBit As Integer
        Dim barrayNew As New BitArray(arr.Length)
        Dim l As Integer = -1
        For intBit = arr.Length - 1 To 0 Step -1
            l = l + 1
            barrayNew(l) = arr(intBit)
        Next

        Return barrayNew

    End Function
    ''' <summary>
    ''' Produces the four fixed pieces of every frame: a header of four &amp;HFF bytes, a footer of
    ''' &amp;HFE followed by three &amp;HFF bytes, and the message number and data length as 4-byte
    ''' Integers in BitConverter's machine byte order. Example: 3021 gives &amp;HCD, &amp;H0B, 0, 0
    ''' on a little-endian machine. intMessageLength must equal the number of data bytes the caller
    ''' places between the length field and the footer.
    ''' </summary>
    Public Shared Sub GetMessageParts(ByVal intMessageNumber As Integer, ByVal intMessageLength As Integer, ByRef bHeadChk() As Byte, ByRef bFootChk() As Byte, ByRef bMessageNumber() As Byte, ByRef bDataLen() As Byte)

        ReDim bHeadChk(3)
        Dim l As Long
        For l = 0 To 3
            bHeadChk(l) = &HFF
        Next
        ReDim bFootChk(3)
        For l = 0 To 3
            If l = 0 Then
                bFootChk(l) = &HFE
            Else
                bFootChk(l) = &HFF
            End If
        Next

        Dim val As Integer

        'Message #
        val = intMessageNumber
        bMessageNumber = BitConverter.GetBytes(val)

        'Add Data Length
        val = intMessageLength
        bDataLen = BitConverter.GetBytes(val)

    End Sub
    ''' <summary>
    ''' Copies bData into bArray starting at lngIndex and leaves lngIndex just past the copied
    ''' bytes, so consecutive calls lay the parts end to end; e.g. after the 4-byte header the index
    ''' is 4. An empty bData leaves the index unchanged, and bArray must have room or the copy
    ''' throws.
    ''' </summary>
    Private Shared Sub AddDataToArray(bData() As Byte, ByRef bArray() As Byte, ByRef lngIndex As Long)

        Dim i As Long
        For i = lngIndex To lngIndex + bData.Length - 1
            bArray(i) = bData(i - lngIndex)
        Next
        ' After the For loop, i is one past its last value, that is lngIndex + bData.Length.
        lngIndex = i

    End Sub

End Class
