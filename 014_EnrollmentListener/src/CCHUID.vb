''' <summary>
''' Decodes a CHUID container, which is a run of tag-length-value elements, into properties.
''' ProcessCHUID walks the elements in order and calls getResponseLength to read each length header
''' and move the offset forward. It stores ASCII fields, raw byte fields and a hex GUID. The FASC-N
''' element is further split into digit fields by ParseFASCN, GetFASCNAttr and ReverseBits. During
''' the walk, AppendToSignature collects every element except the issuer signature, with its tag and
''' length bytes, into the array exposed as CHUIDSignature. Fields are never reset between calls, so
''' a property keeps an earlier call's value when new data lacks that element.
''' </summary>
Class CCHUID
    ''' <summary>
    ''' These three come from the container's own ASCII elements (tags 0x31, 0x32, 0x33), separate
    ''' from AgencyCode and OrganizationIdentifier, which ParseFASCN decodes from FASC-N digits.
    ''' </summary>
    Private _CHUIDAgencyCode As String = String.Empty
    Private _CHUIDOrganizationIdentifier As String = String.Empty
    Private _DUNS As String = String.Empty
    Private _AuthenticationKeyMap As Byte()
    Private _IssuerAsymmetricSignature As Byte()
    Private Const NAME_TAG As Byte = &H1
    Private Const EMPLOYEE_AFFILIATION_TAG As Byte = &H2
    Private Const DEPRECATED_AFFILIATION_TAG As Byte = &H3
    Private Const EXPIRATION_TAG As Byte = &H4
    Private Const AGENCY_CSN_TAG As Byte = &H5
    Private Const ISSUER_ID_TAG As Byte = &H6
    Private Const AFFILIATION1_TAG As Byte = &H7
    Private Const AFFILIATION2_TAG As Byte = &H8
    Private Const BERT_TLV_TAG As Byte = &H53
    ''' <summary>
    ''' ProcessCHUID matches only FASCN_TAG through CHUID_EXPIRATION_TAG,
    ''' AUTHENTICATION_KEY_MAP_TAG, ISSUER_A_SIGNATURE_TAG and ERROR_DETECTION_TAG by name; any
    ''' other tag byte falls to its Case Else.
    ''' </summary>
    Private Const FASCN_TAG As Byte = &H30
    Private Const AGENCY_CODE_TAG As Byte = &H31
    Private Const ORGANIZATION_ID_TAG As Byte = &H32
    Private Const DUNS_TAG As Byte = &H33
    Private Const GUID_TAG As Byte = &H34
    Private Const CHUID_EXPIRATION_TAG As Byte = &H35
    Private Const AUTHENTICATION_KEY_MAP_TAG As Byte = &H3D
    Private Const ISSUER_A_SIGNATURE_TAG As Byte = &H3E
    Private Const CERTIFICATE_TAG As Byte = &H70
    Private Const CERTIFICATE_INFO_TAG As Byte = &H71
    ''' <summary>
    ''' Used as a length marker in getResponseLength rather than as a tag: 0x82 means two length
    ''' bytes follow.
    ''' </summary>
    Private Const XTRA_LARGE_TAG As Byte = &H82
    Private Const FACIAL_IMAGE_TAG As Byte = &HBC
    Private Const ERROR_DETECTION_TAG As Byte = &HFE

    Property CHUIDCertificate() As Byte()
        Get
            Return _CHUIDCertificate
        End Get
        Set(ByVal value As Byte())
            _CHUIDCertificate = value
        End Set
    End Property
    Property AuthenticationKeyMap() As Byte()
        Get
            Return _AuthenticationKeyMap
        End Get
        Set(ByVal value As Byte())
            _AuthenticationKeyMap = value
        End Set
    End Property
    Property IssuerAsymmetricSignature() As Byte()
        Get
            Return _IssuerAsymmetricSignature
        End Get
        Set(ByVal value As Byte())
            _IssuerAsymmetricSignature = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the single byte that follows the 0xFE tag; 0 until such an element is read.
    ''' </summary>
    Private _ErrorDetectionCode As Byte = 0

    Property ErrorDetectionCode() As Byte
        Get
            Return _ErrorDetectionCode
        End Get
        Set(ByVal value As Byte)
            _ErrorDetectionCode = value
        End Set
    End Property
    ''' <summary>
    ''' AgencyCode through POAssociationCategory are filled only by ParseFASCN, as strings of
    ''' decimal digits or as single decoded digits stored in a Byte.
    ''' </summary>
    Private _AgencyCode As String = String.Empty

    Property AgencyCode() As String
        Get
            Return _AgencyCode
        End Get
        Set(ByVal value As String)
            _AgencyCode = value
        End Set
    End Property
    Private _SystemCode As String = String.Empty

    Property SystemCode() As String
        Get
            Return _SystemCode
        End Get
        Set(ByVal value As String)
            _SystemCode = value
        End Set
    End Property
    Private _CredentialNumber As String = String.Empty

    Property CredentialNumber() As String
        Get
            Return _CredentialNumber
        End Get
        Set(ByVal value As String)
            _CredentialNumber = value
        End Set
    End Property
    Private _CredentialSeries As Byte = 0

    Property CredentialSeries() As Byte
        Get
            Return _CredentialSeries
        End Get
        Set(ByVal value As Byte)
            _CredentialSeries = value
        End Set
    End Property
    Private _CredentialIssue As Byte = 0

    Property CredentialIssue() As Byte
        Get
            Return _CredentialIssue
        End Get
        Set(ByVal value As Byte)
            _CredentialIssue = value
        End Set
    End Property
    Private _PersonIdentifier As String = String.Empty

    ''' <summary>
    ''' Holds the 10-digit field taken from FASC-N bits 110 to 159.
    ''' </summary>
    Property PersonIdentifer() As String
        Get
            Return _PersonIdentifier
        End Get
        Set(ByVal value As String)
            _PersonIdentifier = value
        End Set
    End Property
    Private _OrganizationCategory As Byte = 0
    Property OrganizationCategory() As Byte
        Get
            Return _OrganizationCategory
        End Get
        Set(ByVal value As Byte)
            _OrganizationCategory = value
        End Set
    End Property
    Private _OrganizationIdentifier As String = String.Empty
    Property OrganizationIdentifier() As String
        Get
            Return _OrganizationIdentifier
        End Get
        Set(ByVal value As String)
            _OrganizationIdentifier = value
        End Set
    End Property
    Private _POAssociationCategory As Byte = 0
    Property POAssociationCategory() As Byte
        Get
            Return _POAssociationCategory
        End Get
        Set(ByVal value As Byte)
            _POAssociationCategory = value
        End Set
    End Property
    Private _GUID As String = String.Empty
    Property GUID() As String
        Get
            Return _GUID
        End Get
        Set(ByVal value As String)
            _GUID = value
        End Set
    End Property
    ''' <summary>
    ''' Uppercase hex of the raw FASC-N bytes, so 25 bytes give 50 characters.
    ''' </summary>
    Private _FASCNHex As String = String.Empty
    ''' <summary>
    ''' Bytes collected for signature checking: each element's tag, length header and value in input
    ''' order, minus the issuer signature element.
    ''' </summary>
    Private _CHUIDSignature As Byte()
    Private _CHUIDCertificate As Byte()
    Private _GUIDBytes As Byte()
    Private _Expiration As String = String.Empty
    Private _CHUIDBytes As Byte()
    Property Expiration() As String
        Get
            Return _Expiration
        End Get
        Set(ByVal value As String)
            _Expiration = value
        End Set
    End Property

    Property CHUIDSignature() As Byte()
        Get
            Return _CHUIDSignature
        End Get
        Set(ByVal value As Byte())
            _CHUIDSignature = value
        End Set
    End Property
    Property CHUIDAgencyCode() As String
        Get
            Return _CHUIDAgencyCode
        End Get
        Set(ByVal value As String)
            _CHUIDAgencyCode = value
        End Set
    End Property
    Property CHUIDOrganizationIdentifier() As String
        Get
            Return _CHUIDOrganizationIdentifier
        End Get
        Set(ByVal value As String)
            _CHUIDOrganizationIdentifier = value
        End Set
    End Property
    Property DUNS() As String
        Get
            Return _DUNS
        End Get
        Set(ByVal value As String)
            _DUNS = value
        End Set
    End Property
    Property CHUIDBytes() As Byte()
        Get
            Return _CHUIDBytes
        End Get
        Set(ByVal value As Byte())
            _CHUIDBytes = value
        End Set
    End Property
    Property GUIDBytes() As Byte()
        Get
            Return _GUIDBytes
        End Get
        Set(ByVal value As Byte())
            _GUIDBytes = value
        End Set
    End Property
    Property FASCNHexString() As String
        Get
            Return _FASCNHex
        End Get
        Set(ByVal value As String)
            _FASCNHex = value
        End Set
    End Property
    Public Sub CHUID()

    End Sub
    ''' <summary>
    ''' Requires at least 64 bytes and throws on any length header that runs past the end. A null
    ''' array fails on chuid.Length before the size check. Elements parsed before a throw have
    ''' already updated their properties, but CHUIDSignature is assigned only after the whole loop
    ''' completes.
    ''' </summary>
    Public Sub ProcessCHUID(ByVal chuid As Byte())
        If chuid.Length < 64 Then
            Throw New Exception("Invalid CHUID data received.")
        End If
        Dim bsig() As Byte = Nothing
        Dim TagLength As Integer = 0
        Dim i As Integer = 0
        Dim beforePosition As Integer = 0
        ' The loop body runs before the test, which is safe because the length check guarantees
        ' index 0 exists.
        Do
            ' Marks the tag byte, so the span appended to the signature data starts at the tag
            ' rather than at the value.
            beforePosition = i
            Select Case (chuid(i))
                Case FASCN_TAG
                    'FASC-N
                    i += 1
                    ' getResponseLength moves i from the length header to the first value byte.
                    ' TagLength + i - beforePosition is then tag plus header plus value. For 30 19
                    ' followed by 25 bytes at offset 0, i becomes 2, TagLength is 25 and 27 bytes
                    ' are appended.
                    TagLength = getResponseLength(chuid, i)
                    Dim fasc(TagLength - 1) As Byte
                    System.Buffer.BlockCopy(chuid, i, fasc, 0, TagLength)
                    'Process the data and append to signature data
                    Call AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)

                    FASCNHexString = UCase(getHexString(fasc))
                    ' ParseFASCN throws unless the element holds exactly 25 bytes (200 bits). By
                    ' then the element is already in bsig and FASCNHexString is set.
                    ParseFASCN(fasc, TagLength)
                    i += TagLength
                Case AGENCY_CODE_TAG
                    'Agency code
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    'Process the data and append to signature data
                    Call Me.AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)
                    Me.CHUIDAgencyCode = GetASCIIValue(chuid, i, TagLength)
                    i += TagLength
                Case ORGANIZATION_ID_TAG
                    'Organization identifier
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    'Process the data and append to signature data
                    Call Me.AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)
                    Me.CHUIDOrganizationIdentifier = GetASCIIValue(chuid, i, TagLength)
                    i += TagLength
                Case DUNS_TAG
                    'DUNS code
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    'Process the data and append to signature data
                    Call Me.AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)
                    Me.DUNS = GetASCIIValue(chuid, i, TagLength)
                    i += TagLength
                Case GUID_TAG
                    'GUID
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    'Process the data and append to signature data
                    Call Me.AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)
                    ' The one-element array is only a placeholder; GetASCIIAndBinaryValue replaces
                    ' it through its ByRef parameter with a copy of the value bytes.
                    Dim bytes(0) As Byte
                    Me.GUID = GetASCIIAndBinaryValue(chuid, i, bytes, TagLength)
                    Me.GUIDBytes = bytes
                    i += TagLength
                Case CHUID_EXPIRATION_TAG
                    'Expiration date
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    'Process the data and append to signature data
                    Call Me.AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)
                    Me.Expiration = GetASCIIValue(chuid, i, TagLength)
                    i += TagLength
                Case AUTHENTICATION_KEY_MAP_TAG
                    'authenticaiton key map
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    Call Me.AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)
                    Dim authKeyMap(TagLength - 1) As Byte
                    System.Buffer.BlockCopy(chuid, i, authKeyMap, 0, TagLength)
                    Me.AuthenticationKeyMap = authKeyMap
                    i += TagLength
                Case ISSUER_A_SIGNATURE_TAG
                    'issuers AUTHENTICATION
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    'DO NOT ADD TO SIGNATURE DATA
                    Dim issuserSig(TagLength - 1) As Byte
                    System.Buffer.BlockCopy(chuid, i, issuserSig, 0, TagLength)
                    Me.IssuerAsymmetricSignature = issuserSig
                    i += TagLength
                    'add error detection to signature data
                Case ERROR_DETECTION_TAG
                    'Error detection code
                    Call Me.AppendToSignature(chuid, bsig, i, 1)
                    ' No length header is read for this tag: the byte right after 0xFE is taken as
                    ' the code itself. For FE 00, ErrorDetectionCode becomes 0 and bsig gains FE
                    ' then 00.
                    i += 1
                    ' Guards the case where 0xFE is the last byte, which would leave no code byte
                    ' to read.
                    If i >= chuid.Length Then
                        Throw New Exception("Invalid CHUID data received.")
                    End If
                    Me.ErrorDetectionCode = chuid(i)
                    ' bsig is not Nothing here because AppendToSignature has just created or grown
                    ' it.
                    ReDim Preserve bsig(UBound(bsig) + 1)
                    bsig(UBound(bsig)) = Me.ErrorDetectionCode
                    i += 1
                Case Else
                    'add the rest to the signature data
                    i += 1
                    TagLength = Me.getResponseLength(chuid, i)
                    Call Me.AppendToSignature(chuid, bsig, beforePosition, TagLength + i - beforePosition)
                    i += TagLength
            End Select
        Loop While i < chuid.Length
        ' If the data ends right after a value, the loop exits cleanly; a trailing tag with no
        ' length byte throws from getResponseLength instead.
        Me.CHUIDSignature = bsig
    End Sub
    ''' <summary>
    ''' Reads a length header at offSet and advances offSet past it. 0x82 means the next two bytes
    ''' hold the length, high byte first: 82 01 2C gives 300 and advances 3. 0x81 means the next
    ''' byte holds the length and advances 2. Any other byte is itself the length and advances 1.
    ''' </summary>
    Private Function getResponseLength(ByVal chuid() As Byte, ByRef offSet As Integer) As Integer
        Dim iLen As Integer
        ' Also catches a tag that sits on the last byte, where ProcessCHUID has already stepped
        ' past the array's end.
        If offSet < 0 OrElse offSet >= chuid.Length Then
            Throw New Exception("Invalid CHUID data received.")
        End If
        If chuid(offSet) = XTRA_LARGE_TAG Then
            If offSet + 2 >= chuid.Length Then
                Throw New Exception("Invalid CHUID data received.")
            End If
            ' The two bytes are joined as hex text and parsed, which equals first*256 + second.
            Dim bLength As String = chuid(offSet + 1).ToString("X2") & chuid(offSet + 2).ToString("X2")
            offSet += 3
            iLen = Integer.Parse(bLength, System.Globalization.NumberStyles.HexNumber)
        ElseIf chuid(offSet) = &H81 Then
            If offSet + 1 >= chuid.Length Then
                Throw New Exception("Invalid CHUID data received.")
            End If
            iLen = chuid(offSet + 1)
            offSet += 2
        Else
            ' Parsing the byte's own two-digit hex gives back its value, e.g. 0x19 gives "19",
            ' which gives 25. So every byte other than 0x81 and 0x82, including 0x83 to 0xFF,
            ' counts as a literal length.
            Dim bLength As String = chuid(offSet).ToString("X2")
            offSet += 1
            iLen = Integer.Parse(bLength, System.Globalization.NumberStyles.HexNumber)
        End If
        ' The value must fit in the bytes left after the header; the callers' BlockCopy calls rely
        ' on this. A length of 0 passes.
        If iLen > chuid.Length - offSet Then
            Throw New Exception("Invalid CHUID data received.")
        End If
        Return iLen
    End Function
    ''' <summary>
    ''' Expands the bytes most significant bit first into a bit string, then reads fields at fixed
    ''' bit offsets, each 5 bits per digit. Bits 0–4, 25–29, 50–54, 85–89, 95–99, 105–109 and
    ''' 190–199 are not decoded.
    ''' </summary>
    Private Sub ParseFASCN(ByVal bData() As Byte, ByVal iLength As Integer)
        Dim sBinary As String = ""
        Dim [sByte] As String = ""
        For iCounter As Integer = 0 To iLength - 1
            [sByte] = Convert.ToString(bData(iCounter), 2)
            ' Convert.ToString drops leading zeros, so padding keeps each byte at 8 bits: 5
            ' becomes "101", then "00000101".
            [sByte] = [sByte].PadLeft(8, "0"c)
            sBinary += [sByte]
        Next
        ' Only iLength bytes are expanded, so the check passes only when iLength is 25.
        If sBinary.Length <> 200 Then
            Throw New Exception("Invalid FASC-N data received.")
        End If
        'Agency code
        Dim iOffset As Integer = 5
        Dim bSect As String = sBinary.Substring(iOffset, 20)
        Me.AgencyCode = GetFASCNAttr(bSect, 4)

        'System Code
        iOffset = 30
        bSect = sBinary.Substring(iOffset, 20)
        Me.SystemCode = GetFASCNAttr(bSect, 4)

        'Credential Number
        iOffset = 55
        bSect = sBinary.Substring(iOffset, 30)
        Me.CredentialNumber = GetFASCNAttr(bSect, 6)

        'Credential series
        iOffset = 90
        bSect = sBinary.Substring(iOffset, 5)
        ' The one-digit text parses as Byte; a group decoding to 10–15 still fits.
        Me.CredentialSeries = Byte.Parse(GetFASCNAttr(bSect, 1))

        'Indentifer credential issue
        iOffset = 100
        bSect = sBinary.Substring(iOffset, 5)
        Me.CredentialIssue = Byte.Parse(GetFASCNAttr(bSect, 1))

        'Person indentifer
        iOffset = 110
        bSect = sBinary.Substring(iOffset, 50)
        Me.PersonIdentifer = GetFASCNAttr(bSect, 10)

        'organization category
        iOffset = 160
        bSect = sBinary.Substring(iOffset, 5)
        Me.OrganizationCategory = Byte.Parse(GetFASCNAttr(bSect, 1))

        'organization identifer
        iOffset = 165
        bSect = sBinary.Substring(iOffset, 20)
        Me.OrganizationIdentifier = GetFASCNAttr(bSect, 4)

        'PO association category
        iOffset = 185
        bSect = sBinary.Substring(iOffset, 5)
        Me.POAssociationCategory = Byte.Parse(GetFASCNAttr(bSect, 1))
    End Sub

    ''' <summary>
    ''' Each 5-bit group gives one number: its first 4 bits are reversed and read as binary, and the
    ''' fifth bit is ignored. For example, "00101" gives "0010", then "0100", which is 4. A group
    ''' decoding above 9 adds two characters, so the result can be longer than iLengthBlock.
    ''' </summary>
    Private Function GetFASCNAttr(ByVal sBinary As String, ByVal iLengthBlock As Integer) As String
        Dim sValue As String = ""
        Dim bSect As String = ""
        For iCount As Integer = 0 To iLengthBlock - 1
            bSect = sBinary.Substring(iCount * 5, 4)
            bSect = ReverseBits(bSect)
            sValue += Convert.ToInt32(bSect, 2).ToString()
        Next
        Return sValue
    End Function
    ''' <summary>
    ''' Reverses any string character by character; for 4-bit groups, "1000" becomes "0001".
    ''' </summary>
    Private Function ReverseBits(ByVal sBinaryStr As String) As String
        Dim sReversed As String = ""
        For iCount As Integer = sBinaryStr.Length To 1 Step -1
            sReversed += sBinaryStr(iCount - 1)
        Next
        Return sReversed
    End Function
    ''' <summary>
    ''' Grows bSig by len and copies chuid(offSet .. offSet+len-1) into its last len slots. On
    ''' Nothing it creates len bytes, so the first call with 27 gives 27 bytes and a next call with
    ''' 18 gives 45, copied from index 27.
    ''' </summary>
    Private Sub AppendToSignature(ByVal chuid() As Byte, ByRef bSig() As Byte, ByVal offSet As Integer, ByVal len As Integer)
        If bSig Is Nothing Then
            ReDim bSig(len - 1)
        Else
            ReDim Preserve bSig(UBound(bSig) + len)
        End If
        Buffer.BlockCopy(chuid, offSet, bSig, bSig.Length - len, len)
    End Sub
    ''' <summary>
    ''' Bytes above 0x7F decode to "?" under .NET's ASCII encoding; a zero length gives an empty
    ''' string.
    ''' </summary>
    Private Function GetASCIIValue(ByVal btChuid() As Byte, ByVal iOffset As Integer, ByVal len As Integer) As String
        Dim btTemp(len - 1) As Byte
        System.Buffer.BlockCopy(btChuid, iOffset, btTemp, 0, len)
        Return System.Text.Encoding.ASCII.GetString(btTemp)
    End Function
    ''' <summary>
    ''' Returns the value as uppercase hex, so a 16-byte GUID gives 32 characters, and hands back
    ''' the raw bytes through bValue.
    ''' </summary>
    Private Function GetASCIIAndBinaryValue(ByVal chuid() As Byte, ByVal iOffset As Integer, ByRef bValue() As Byte, ByVal len As Integer) As String
        Dim tempBytes(len - 1) As Byte
        System.Buffer.BlockCopy(chuid, iOffset, tempBytes, 0, len)
        bValue = tempBytes
        Return Me.getHexString(tempBytes)
    End Function

    ''' <summary>
    ''' Two uppercase hex digits per byte with no separators; an empty array gives "".
    ''' </summary>
    Public Function getHexString(ByVal arr As Byte()) As String
        Dim hexval As New System.Text.StringBuilder(arr.Length * 2)
        For Each bt As Byte In arr
            hexval.AppendFormat("{0:X2}", bt)
        Next
        Return hexval.ToString
    End Function 'getHexString

End Class
