' Packs a record of seven named fields into one byte buffer laid out as tag, length and value
' entries. Callers store each field's raw bytes, and optionally an error text, in CChuid through
' SetField. GetChuidData then walks a fixed slot order and asks GetFieldBytes for each field's
' tag, header and possibly shortened value. It wraps each result in CChuidBytes and packs them
' back to back with SetBytesInBuffer, ending with a fixed trailer. The shared helpers supply
' per-field limits, the required-field set and a big-endian length encoding, while the
' OLD_-prefixed members build a different layout of tag plus raw value with no length bytes.
Imports System.Net

Public Class CChuidFuncs

    Private Const CLASS_NAME As String = "CChuidFuncs"

    ''' <summary>
    ''' cfUNDEFINED (0) matches no field: GetMaxByteLength returns 0 for it, SetField ignores it and
    ''' GetFieldBytes rejects it.
    ''' </summary>
    Public Enum enChuidField
        cfUNDEFINED = 0
        cfFascn = 1
        cfOrgId = 2
        cfDuns = 3
        cfGuid = 4
        cfExpireDate = 5
        cfAuthKeyMap = 6
        cfAsymmetricSignature = 7
    End Enum

    ''' <summary>
    ''' Cuts bData in place to at most intMaxLength leading bytes and reports whether anything was
    ''' dropped. Null data or a negative limit leave it untouched, and a limit of 0 with non-empty
    ''' data yields an empty array. ReDim Preserve assigns a new array to the ByRef variable, so any
    ''' other reference to the original array still sees all of its bytes.
    ''' </summary>
    Private Shared Sub VerifyMaxByteLength(ByRef bData() As Byte,
                                           intMaxLength As Integer,
                                           ByRef fTruncated As Boolean)
        fTruncated = False
        If (bData Is Nothing) Or intMaxLength < 0 Then
            Exit Sub
        ElseIf bData.Length > intMaxLength Then
            ReDim Preserve bData(intMaxLength - 1)
            fTruncated = True
        End If
    End Sub

    ''' <summary>
    ''' Encodes a value length as bytes, most significant first. For example, 0 or less gives {0},
    ''' 25 gives {25} and 255 gives {255}. A length of 300 (0x012C) gives {0x01, 0x2C} when GetShort
    ''' returns True, or {0, 0, 0x01, 0x2C} through the Integer path otherwise.
    ''' </summary>
    Private Shared Function GetByteLengthBytes(intByteLength As Integer) As Byte()
        Dim arrBytes() As Byte = Nothing
        Dim shtValue As Short

        If intByteLength <= 0 Then
            ReDim arrBytes(0)
            arrBytes(0) = 0
            GetByteLengthBytes = arrBytes
        ElseIf intByteLength < 256 Then
            ReDim arrBytes(0)
            arrBytes(0) = CByte(intByteLength)
            GetByteLengthBytes = arrBytes
        Else

            ' HostToNetworkOrder swaps the bytes on little-endian hosts, and BitConverter.GetBytes
            ' writes in host order, so the pair always comes out most significant byte first.
            Dim shtNetwork As Short
            If GetShort(intByteLength, shtValue) Then
                Dim strError As String = ""
                Try
                    shtNetwork = IPAddress.HostToNetworkOrder(shtValue)
                Catch ex As Exception
                    strError = "HostToNetworkOrder exception: " & ex.Message
                End Try
                ' A conversion failure is passed to RaiseError together with the method and class
                ' names.
                If strError <> "" Then
                    RaiseError("GetByteLengthBytes", strError, CLASS_NAME)
                End If
                arrBytes = BitConverter.GetBytes(shtNetwork)
            Else
                ' The Integer overload yields four bytes, so on this path the length field is four
                ' bytes wide.
                arrBytes = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(intByteLength))
            End If

            GetByteLengthBytes = arrBytes
        End If
    End Function

    ''' <summary>
    ''' Gives the largest value size per field, which GetFieldBytes uses to truncate. The signature
    ''' entry works out to 2816 (256 * 10 + 256), but GetFieldBytes does not truncate the signature,
    ''' so that limit is not applied there.
    ''' </summary>
    Private Shared Function GetMaxByteLength(eType As enChuidField) As Integer
        Select Case eType
            Case enChuidField.cfAsymmetricSignature : Return 256 * 10 + 256
            Case enChuidField.cfAuthKeyMap : Return 512
            Case enChuidField.cfDuns : Return 9
            Case enChuidField.cfExpireDate : Return 8
            Case enChuidField.cfFascn : Return 25
            Case enChuidField.cfGuid : Return 16
            Case enChuidField.cfOrgId : Return 4
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Required fields (FASCN, GUID, expiry date, signature) must hold data: GetChuidData fails
    ''' when they are null and writes their values in full. Every other field is written as a tag
    ''' with a zero length.
    ''' </summary>
    Private Shared Function IsRequiredField(eType As enChuidField) As Boolean
        Select Case eType
            Case enChuidField.cfFascn,
                 enChuidField.cfGuid,
                 enChuidField.cfExpireDate,
                 enChuidField.cfAsymmetricSignature
                Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Copies bBytes into arrBuffer at intIndex and advances intIndex past them, so repeated calls
    ''' pack the parts back to back. A negative index or a null buffer fails with a message, and
    ''' null bytes succeed without moving the index. A write past the end fails before any byte is
    ''' copied: a buffer of 10 with index 8 and 3 bytes gives 11 &gt; 10. On failure intIndex is
    ''' left unchanged.
    ''' </summary>
    Private Shared Function SetBytesInBuffer(arrBuffer() As Byte,
                                             ByRef intIndex As Integer,
                                             bBytes() As Byte,
                                             ByRef strError As String) As Boolean
        Dim intNewIndex As Integer
        Dim intTemp As Integer

        ' bad params
        strError = ""
        If intIndex < 0 Then
            strError = "invalid index"
            Return False
        ElseIf (arrBuffer Is Nothing) Then
            strError = "buffer is NULL"
            Return False
        ElseIf bBytes Is Nothing Then
            Return True
        End If

        ' A new index equal to the buffer length is allowed, because the bytes then fill the
        ' buffer exactly.
        intNewIndex = intIndex + bBytes.Length
        If intNewIndex > arrBuffer.Length Then
            strError = "buffer too small"
            Return False
        End If

        For intTemp = 0 To bBytes.Length - 1
            arrBuffer(intIndex + intTemp) = bBytes(intTemp)
        Next

        intIndex = intNewIndex
        Return True
    End Function

    ''' <summary>
    ''' Holds one output element, a header (tag plus length bytes) followed by a value, either of
    ''' which may be null.
    ''' </summary>
    Public Class CChuidBytes

        Public m_bHeader() As Byte
        Public m_bData() As Byte

        Public Sub New(bHeader() As Byte,
                       bData() As Byte)
            m_bHeader = bHeader
            m_bData = bData
        End Sub

        ''' <summary>
        ''' Counts header and value together, so it matches the length of the array GetBytes
        ''' returns. GetChuidData relies on this when it sizes the output buffer.
        ''' </summary>
        Public Function ByteCount() As Integer
            ByteCount = 0
            If m_bHeader IsNot Nothing Then ByteCount = m_bHeader.Length
            If m_bData IsNot Nothing Then ByteCount = ByteCount + m_bData.Length
        End Function

        ''' <summary>
        ''' Concatenates header then value into a new array. When both are null or empty it returns
        ''' Nothing, which SetBytesInBuffer accepts as writing nothing.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Dim intHeader As Integer = 0
            Dim intData As Integer = 0
            Dim intTotal As Integer
            Dim arrBytes() As Byte = Nothing
            Dim intTemp As Integer

            ' header
            If m_bHeader IsNot Nothing Then intHeader = m_bHeader.Length
            If m_bData IsNot Nothing Then intData = m_bData.Length

            intTotal = intHeader + intData
            If intTotal > 0 Then

                ReDim arrBytes(intTotal - 1)

                ' add header
                If intHeader > 0 Then
                    For intTemp = 0 To intHeader - 1
                        arrBytes(intTemp) = m_bHeader(intTemp)
                    Next
                End If

                ' add data
                If intData > 0 Then
                    For intTemp = 0 To intData - 1
                        ' Value bytes start directly after the header, offset by intHeader.
                        arrBytes(intTemp + intHeader) = m_bData(intTemp)
                    Next
                End If

                ' return result
                GetBytes = arrBytes
            Else
                GetBytes = Nothing
            End If
        End Function

    End Class

    ''' <summary>
    ''' Element of the OLD_ layout: a single tag byte followed by the value, with no length bytes.
    ''' </summary>
    Public Class OLD_CChuidBytes

        Public m_bTag As Byte
        Public m_bData() As Byte

        Public Sub New(bTag As Byte,
                       bData() As Byte)
            m_bTag = bTag
            m_bData = bData
        End Sub

        Public Function ByteCount() As Integer
            ' Counts the value only, not the tag byte, so OLD_GetChuidData adds 1 per element to
            ' match the array GetBytes returns.
            If m_bData IsNot Nothing Then Return (m_bData.Length)
            Return 0
        End Function

        Public Function GetBytes() As Byte()
            Dim intTemp As Integer
            Dim arrBytes() As Byte

            If m_bData IsNot Nothing Then
                ' ReDim with the data length leaves one extra slot, and index 0 holds the tag.
                ' With null data GetBytes returns Nothing, so the tag is not emitted either.
                ReDim arrBytes(m_bData.Length)
                arrBytes(0) = m_bTag
                For intTemp = 0 To m_bData.Length - 1
                    arrBytes(intTemp + 1) = m_bData(intTemp)
                Next
                Return (arrBytes)
            End If
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Holds a stored value plus an error text recorded at SetField time; a non-empty error makes
    ''' the field fail in GetFieldBytes.
    ''' </summary>
    Public Class CChuidField

        Public m_bData() As Byte
        Public m_strError As String

        Public Sub New(bData() As Byte,
                       Optional strError As String = "")
            m_bData = bData
            m_strError = strError
        End Sub

        ''' <summary>
        ''' Sets fIsNull before the error check, so it is valid even when the method returns False.
        ''' On an error the stored text is copied out and the method returns False. VB compares
        ''' Nothing as equal to "", so a Nothing error text counts as no error.
        ''' </summary>
        Public Function ValidForData(ByRef fIsNull As Boolean,
                                      ByRef strError As String) As Boolean
            If m_bData Is Nothing Then
                fIsNull = True
            Else
                fIsNull = False
            End If
            If m_strError <> "" Then
                strError = m_strError
                Return False
            End If
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Holds the seven fields; a field never set stays Nothing, which GetFieldBytes treats as
    ''' having no data.
    ''' </summary>
    Public Class CChuid

        Public m_objFascn As CChuidField
        Public m_objOrgId As CChuidField
        Public m_objDuns As CChuidField
        Public m_objGuid As CChuidField
        Public m_objExpireDate As CChuidField
        Public m_objAuthKeyMap As CChuidField
        Public m_objAsymmetricSignature As CChuidField

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Replaces the stored field for eType with a new wrapper. The array reference is kept as
        ''' given, so later changes to the caller's array reach the output.
        ''' </summary>
        Public Sub SetField(eType As enChuidField,
                            bData() As Byte,
                            Optional strError As String = "")
            Dim objTemp As New CChuidField(bData, strError)
            Select Case eType
                Case enChuidField.cfAsymmetricSignature : m_objAsymmetricSignature = objTemp
                Case enChuidField.cfAuthKeyMap : m_objAuthKeyMap = objTemp
                Case enChuidField.cfDuns : m_objDuns = objTemp
                Case enChuidField.cfExpireDate : m_objExpireDate = objTemp
                Case enChuidField.cfFascn : m_objFascn = objTemp
                Case enChuidField.cfGuid : m_objGuid = objTemp
                Case enChuidField.cfOrgId : m_objOrgId = objTemp
            End Select
        End Sub

        ''' <summary>
        ''' Produces a field's value bytes and its header (tag byte plus encoded length), and
        ''' returns the tag through bTag. All outputs are reset first, so on an error they stay null
        ''' and strError is set. Non-signature values are cut to their limit, while the signature
        ''' loses its trailing zero bytes and gets 0x82 before its length bytes. For example, a
        ''' 25-byte FASCN gives the header {48, 25}, and a 300-byte signature gives {62, 0x82, 0x01,
        ''' 0x2C}.
        ''' </summary>
        Public Sub GetFieldBytes(eType As enChuidField,
                                 ByRef bData() As Byte,
                                 ByRef arrHeader() As Byte,
                                 ByRef fDataTruncated As Boolean,
                                 ByRef strError As String,
                                 Optional ByRef bTag As Byte = 0)
            Dim objChuidField As CChuidField = Nothing
            Dim fIsNull As Boolean
            Dim intMaxLength As Integer
            Dim arrLengthBytes() As Byte
            Dim intLength As Integer
            Dim intTemp As Integer

            Dim arrValueBytes() As Byte

            ' init outputs
            strError = ""
            bData = Nothing
            arrHeader = Nothing
            fDataTruncated = False

            ' init vars
            bTag = 0
            ' get field ref
            intMaxLength = GetMaxByteLength(eType)
            Select Case eType
                Case enChuidField.cfAsymmetricSignature : objChuidField = m_objAsymmetricSignature : bTag = 62
                Case enChuidField.cfAuthKeyMap : objChuidField = m_objAuthKeyMap : bTag = 61
                Case enChuidField.cfDuns : objChuidField = m_objDuns : bTag = 51
                Case enChuidField.cfExpireDate : objChuidField = m_objExpireDate : bTag = 53
                Case enChuidField.cfFascn : objChuidField = m_objFascn : bTag = 48
                Case enChuidField.cfGuid : objChuidField = m_objGuid : bTag = 52
                Case enChuidField.cfOrgId : objChuidField = m_objOrgId : bTag = 50
                Case Else
                    strError = "Unrecognized field type"
                    Exit Sub
            End Select


            ' A field that was never set is not an error: bData stays Nothing and the header
            ' encodes length 0.
            If objChuidField IsNot Nothing Then
                ' validate field
                If Not objChuidField.ValidForData(fIsNull, strError) Then
                    strError = "ValidForData failed: " & strError
                    Exit Sub
                End If
                ' copy value bytes if there are any
                If Not fIsNull Then bData = objChuidField.m_bData
            End If

            ' ensure max length
            If eType <> enChuidField.cfAsymmetricSignature Then VerifyMaxByteLength(bData, intMaxLength, fDataTruncated)

            ' strip trailing zeros if this is the signature value
            If eType = enChuidField.cfAsymmetricSignature Then StripTrailingZeros(bData)

            ' set length bytes
            intLength = 0
            ' By here a non-signature value has been truncated, or the signature stripped of
            ' trailing zeros. Both change only this reference, so the stored field keeps its full
            ' array. An all-zero signature has become Nothing and is encoded as length 0.
            If bData IsNot Nothing Then intLength = bData.Length
            arrLengthBytes = GetByteLengthBytes(intLength)


            ' Only the signature gets the 0x82 prefix; other fields use the bare length bytes,
            ' which are a single byte below 256.
            If eType = enChuidField.cfAsymmetricSignature Then
                'tag 0x82
                Dim arrTemp(arrLengthBytes.Length) As Byte
                arrTemp(0) = &H82I
                For intTemp = 0 To arrLengthBytes.Length - 1
                    arrTemp(intTemp + 1) = arrLengthBytes(intTemp)
                Next
                arrLengthBytes = arrTemp
                arrTemp = Nothing
            End If

            ' set length
            intLength = 1 + arrLengthBytes.Length
            ' The header holds the tag plus the length bytes, for example 1 + 3 = 4 bytes for a
            ' signature whose length needs two bytes.
            ReDim arrHeader(intLength - 1)

            ' add tag
            arrHeader(0) = bTag

            ' add length bytes
            For intTemp = 0 To arrLengthBytes.Length - 1
                arrHeader(intTemp + 1) = arrLengthBytes(intTemp)
            Next

        End Sub

        ''' <summary>
        ''' Removes trailing zero bytes in place. {1, 2, 0, 0} stops the backward scan at index 1
        ''' and becomes {1, 2}. {0, 0} scans past the start with no non-zero byte and becomes
        ''' Nothing. An empty array, or one with no trailing zero, is left as it is.
        ''' </summary>
        Private Sub StripTrailingZeros(ByRef bData() As Byte)
            Dim intTemp As Integer
            Dim fNonZeroByte As Boolean

            ' check inputs
            If bData Is Nothing Then Exit Sub

            ' get first non-zero byte starting a length of array (intTemp)
            fNonZeroByte = False
            ' After Exit For, intTemp is the last non-zero index; if the loop runs out it ends at
            ' -1.
            For intTemp = bData.Length - 1 To 0 Step -1
                If bData(intTemp) <> 0 Then
                    fNonZeroByte = True
                    Exit For
                End If
            Next

            ' have to have at least 1 byte
            If intTemp < (bData.Length - 1) Then
                If fNonZeroByte Then
                    ReDim Preserve bData(intTemp)
                Else
                    bData = Nothing
                End If
            End If

        End Sub

        ''' <summary>
        ''' Uses the same field lookup and tags as GetFieldBytes but returns the stored value
        ''' unchanged, with no truncation, zero stripping or header.
        ''' </summary>
        Public Sub OLD_GetFieldBytes(eType As enChuidField,
                                     ByRef bData() As Byte,
                                     ByRef bTag As Byte,
                                     ByRef strError As String)
            Dim objChuidField As CChuidField = Nothing
            Dim fIsNull As Boolean

            ' init outputs
            bData = Nothing
            bTag = 0
            strError = ""

            ' get field ref
            Select Case eType
                Case enChuidField.cfAsymmetricSignature : objChuidField = m_objAsymmetricSignature : bTag = 62
                Case enChuidField.cfAuthKeyMap : objChuidField = m_objAuthKeyMap : bTag = 61
                Case enChuidField.cfDuns : objChuidField = m_objDuns : bTag = 51
                Case enChuidField.cfExpireDate : objChuidField = m_objExpireDate : bTag = 53
                Case enChuidField.cfFascn : objChuidField = m_objFascn : bTag = 48
                Case enChuidField.cfGuid : objChuidField = m_objGuid : bTag = 52
                Case enChuidField.cfOrgId : objChuidField = m_objOrgId : bTag = 50
                Case Else
                    strError = "Unrecognized field type"
                    Exit Sub
            End Select

            If objChuidField IsNot Nothing Then
                ' validate field
                If Not objChuidField.ValidForData(fIsNull, strError) Then
                    strError = "ValidForData failed: " & strError
                    Exit Sub
                End If
                ' copy value bytes if there are any
                If Not fIsNull Then bData = objChuidField.m_bData
            End If

        End Sub

        ''' <summary>
        ''' Visits eight slots in fixed order: FASCN, a placeholder tagged 49, OrgId, DUNS, GUID,
        ''' expiry date, auth key map and signature. Required fields are written as header plus
        ''' value, and every other slot as a two-byte tag with zero length. The two-byte trailer is
        ''' appended at the end. For example, a 25-byte FASCN, 16-byte GUID, 8-byte date and
        ''' 300-byte signature give 27 + 2 + 2 + 2 + 18 + 10 + 2 + 304 + 2 = 369 bytes. On an error
        ''' the method returns False and bData stays Nothing.
        ''' </summary>
        Public Function GetChuidData(ByRef bData() As Byte,
                                     ByRef strError As String) As Boolean
            Dim colBytes As Collection
            Dim intTotalBytes As Integer
            Dim intTemp As Integer
            Dim fSkip As Boolean
            Dim eFieldType As enChuidField
            Dim bTag As Byte
            Dim bSkipTag As Byte
            Dim arrData() As Byte
            Dim objBytes As CChuidBytes
            Dim intNewReadIndex As Integer
            Dim intCurReadIndex As Integer
            Dim objTag As OLD_CChuidBytes
            Dim arrTag() As Byte
            Dim arrHeader() As Byte
            Dim fDataTruncated As Boolean

            ' verify inputs
            strError = ""
            bData = Nothing

            colBytes = New Collection
            intTotalBytes = 0

            ' build list of objects
            For intTemp = 1 To 8

                ' Per-slot state is reset on every pass, so a skip flag or tag from the previous
                ' slot does not carry over.
                fSkip = False
                bSkipTag = 0
                eFieldType = enChuidField.cfUNDEFINED

                Select Case intTemp
                    Case 1
                        eFieldType = enChuidField.cfFascn
                    Case 2
                        ' Slot 2 has no stored field; it is always written as tag 49 with zero
                        ' length.
                        eFieldType = enChuidField.cfUNDEFINED
                        fSkip = True
                        bSkipTag = 49
                    Case 3
                        eFieldType = enChuidField.cfOrgId
                    Case 4
                        eFieldType = enChuidField.cfDuns
                    Case 5
                        eFieldType = enChuidField.cfGuid
                    Case 6
                        eFieldType = enChuidField.cfExpireDate
                    Case 7
                        eFieldType = enChuidField.cfAuthKeyMap
                    Case 8
                        eFieldType = enChuidField.cfAsymmetricSignature
                End Select

                arrData = Nothing
                arrHeader = Nothing
                bTag = 0

                ' get field bytes - to ensure max length
                If Not fSkip Then
                    ' GetFieldBytes clears strError on success, so a non-empty string means this
                    ' field failed and the whole build stops. Over-long values arrive here already
                    ' truncated.
                    GetFieldBytes(eFieldType, arrData, arrHeader, fDataTruncated, strError, bTag)
                    If strError <> "" Then
                        strError = "GetFieldBytes failed for field '" & eFieldType.ToString & "': " & strError
                        Return False
                    End If
                End If

                ' get whether field is required
                Dim fIsRequired As Boolean = IsRequiredField(eFieldType)
                Dim fIsRequiredBAD As Boolean = False

                ' validate field
                If arrData Is Nothing Then
                    ' Matches the IsRequiredField set. A required field with no stored value, or a
                    ' signature reduced to nothing by zero stripping, fails the build.
                    Select Case eFieldType
                        Case enChuidField.cfFascn,
                             enChuidField.cfGuid,
                             enChuidField.cfExpireDate,
                             enChuidField.cfAsymmetricSignature
                            strError = "Field '" & eFieldType.ToString & "' has NULL data"
                            Return False
                    End Select
                End If

                If arrData IsNot Nothing Then
                    ' Optional fields that hold data are still written as their tag with zero
                    ' length and no value.
                    If fIsRequired Or fIsRequiredBAD Then
                        ' add to output (even if 0 length)
                        objBytes = New CChuidBytes(arrHeader, arrData)
                        intTotalBytes = intTotalBytes + objBytes.ByteCount()
                        colBytes.Add(objBytes)
                    Else
                        ' expand to 2 byte TAG + 2 byte length with value of 0
                        ReDim arrHeader(1)
                        arrHeader(0) = bTag
                        arrHeader(1) = 0
                        objBytes = New CChuidBytes(arrHeader, Nothing)
                        intTotalBytes = intTotalBytes + objBytes.ByteCount()
                        colBytes.Add(objBytes)
                    End If
                Else
                    ' For the placeholder slot bTag is still 0 from the reset, so the skip tag
                    ' supplies it. A null optional field keeps the tag GetFieldBytes returned.
                    If fSkip Then bTag = bSkipTag
                    ReDim arrHeader(1)
                    arrHeader(0) = bTag
                    arrHeader(1) = 0
                    objBytes = New CChuidBytes(arrHeader, Nothing)
                    intTotalBytes = intTotalBytes + objBytes.ByteCount()
                    colBytes.Add(objBytes)
                End If
            Next

            ' create output buffer
            If (colBytes.Count > 0) And (intTotalBytes > 0) Then

                ' get lrc
                arrTag = GetTrailingLrcTagBytes()
                ' Every slot adds at least two bytes, so the buffer is always built once the loop
                ' completes. The trailer is counted here so that the buffer is sized only once.
                intTotalBytes = intTotalBytes + arrTag.Length

                ReDim bData(intTotalBytes - 1)
                intCurReadIndex = 0
                ' Collection is 1-based, so the loop runs from 1 to Count in the order the slots
                ' were added.
                For intTemp = 1 To colBytes.Count
                    arrData = CType(colBytes(intTemp), CChuidBytes).GetBytes()
                    If Not SetBytesInBuffer(bData, intCurReadIndex, arrData, strError) Then
                        strError = "SetBytesInBuffer failed: " & strError
                        Return False
                    End If
                Next

                ' The packed elements must fill exactly the space before the trailer. A mismatch
                ' means ByteCount and GetBytes disagree.
                If intCurReadIndex <> intTotalBytes - arrTag.Length Then
                    strError = "unexpected error: invalid ending buffer index"
                    Return False
                End If

                ' add trailing lrc
                For intTemp = 0 To arrTag.Length - 1
                    ' The trailer fills the last arrTag.Length positions.
                    bData(intCurReadIndex + intTemp) = arrTag(intTemp)
                Next

            End If

            ' done
            Return True
        End Function

        ''' <summary>
        ''' Returns the fixed trailer appended by GetChuidData: tag 0xFE followed by a zero length
        ''' byte.
        ''' </summary>
        Private Function GetTrailingLrcTagBytes() As Byte()
            Return {&HFE, 0}
        End Function

        ''' <summary>
        ''' Builds the OLD_ layout: seven fields in order, each required field written as its tag
        ''' byte directly followed by the raw value. Optional fields are omitted, and a single 254
        ''' byte ends the buffer. Values are neither truncated nor stripped. For example, required
        ''' values of 25, 16, 8 and 300 bytes give 26 + 17 + 9 + 301 + 1 = 354 bytes.
        ''' </summary>
        Public Function OLD_GetChuidData(ByRef bData() As Byte, ByRef strError As String) As Boolean
            Dim colBytes As New Collection
            Dim intTotalBytes As Integer = 0
            Dim intTemp As Integer
            Dim eFieldType As enChuidField
            Dim objBytes As CChuidBytes
            Dim arrData() As Byte
            Dim intNewReadIndex As Integer
            Dim intCurReadIndex As Integer
            Dim bTag As Byte
            Dim objTag As OLD_CChuidBytes

            ' verify inputs
            strError = ""
            bData = Nothing

            ' build list of objects
            For intTemp = 1 To 7

                eFieldType = enChuidField.cfUNDEFINED

                Select Case intTemp
                    Case 1 : eFieldType = enChuidField.cfFascn
                    Case 2 : eFieldType = enChuidField.cfOrgId
                    Case 3 : eFieldType = enChuidField.cfDuns
                    Case 4 : eFieldType = enChuidField.cfGuid
                    Case 5 : eFieldType = enChuidField.cfExpireDate
                    Case 6 : eFieldType = enChuidField.cfAuthKeyMap
                    Case 7 : eFieldType = enChuidField.cfAsymmetricSignature
                End Select

                ' get field bytes - to ensure max length
                arrData = Nothing
                OLD_GetFieldBytes(eFieldType, arrData, bTag, strError)
                ' OLD_GetFieldBytes clears strError on success, so only a real failure stops the
                ' loop here.
                If strError <> "" Then
                    strError = "GetFieldBytes failed for field '" & eFieldType.ToString & "': " & strError
                    Return False
                End If

                ' get whether field is required
                Dim fIsRequired As Boolean = IsRequiredField(eFieldType)

                ' validate field
                If arrData Is Nothing Then
                    Select Case eFieldType
                        Case enChuidField.cfFascn,
                         enChuidField.cfGuid,
                         enChuidField.cfExpireDate,
                         enChuidField.cfAsymmetricSignature
                            strError = "Field '" & eFieldType.ToString & "' has NULL data"
                            Return False
                    End Select
                End If

                ' add to output
                If arrData IsNot Nothing Then
                    ' Optional fields are left out of this layout entirely, even when they hold
                    ' data.
                    If fIsRequired Then

                        objTag = New OLD_CChuidBytes(bTag, arrData)
                        ' ByteCount covers only the value, so the tag byte is counted separately
                        ' below to match GetBytes.
                        intTotalBytes = intTotalBytes + objTag.ByteCount

                        ' add data for tag
                        intTotalBytes = intTotalBytes + 1

                        ' add output (even if 0 length)
                        colBytes.Add(objTag)
                    End If
                End If
            Next

            ' create output buffer
            If (colBytes.Count > 0) And (intTotalBytes > 0) Then

                ' add trailing lrc
                intTotalBytes = intTotalBytes + 1

                ReDim bData(intTotalBytes - 1)
                intCurReadIndex = 0
                For intTemp = 1 To colBytes.Count
                    arrData = CType(colBytes(intTemp), OLD_CChuidBytes).GetBytes()
                    If Not SetBytesInBuffer(bData, intCurReadIndex, arrData, strError) Then
                        strError = "SetBytesInBuffer failed: " & strError
                        Return False
                    End If
                Next

                ' Everything except the final trailer byte must be filled; otherwise the counted
                ' sizes and the written sizes disagree.
                If intCurReadIndex <> intTotalBytes - 1 Then
                    strError = "unexpected error: invalid ending buffer index"
                    Return False
                End If

                ' add tailing lrc - byte 254 (&HFE)
                bData(bData.Length - 1) = 254

            End If

            ' done
            Return True
        End Function

    End Class

End Class
