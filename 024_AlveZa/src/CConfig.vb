' Reads and writes configuration that ties credential-number fields and a UUID to numbered
' user-defined fields (UDFs), along with database connection settings kept in XML. CFascnUDF and
' CUuidUDF hold one field-to-UDF mapping each. LoadFascnUdfNode and LoadUuidUdfNode turn XML nodes
' into those mappings. GetUdfsInIntegerOrder then orders the mappings by UDF number.
' LoadVelocityDbConfig and SaveVelocityDbConfig are a matched pair: Save stores the password
' through EncryptString, and Load reverses it through EncryptString's decrypt path, which drives a
' late-bound COM object.
Imports System.Text

Public Class CConfig

    ''' <summary>
    ''' ffUNDEFINED is 0 so that an unset field stays distinct from every real field. The two
    ''' certificate entries have no XML name in GetConfigXmlFieldName or LoadFascnUdfNode, so they
    ''' cannot be loaded from a config node.
    ''' </summary>
    Public Enum enFascnFields
        ffUNDEFINED = 0
        ffAgencyCode
        ffSystemCode
        ffCredentialNumber
        ffCredentialSeries
        ffCredentialCode
        ffPersonId
        ffOrgCategory
        ffOrgId
        ffPersonOrgAssoc
        ffCert1CN
        ffCert2CN
    End Enum

    ''' <summary>
    ''' Serves as both the display name of a CUuidUDF and the element name that LoadUuidUdfNode
    ''' accepts, matched without regard to case.
    ''' </summary>
    Public Const UUID_UDF_FIELD As String = "uuid"

    ''' <summary>
    ''' Links one credential field to the UDF number that stores it. A UDF number of -1 means no
    ''' number has been assigned yet, and m_strValue carries the field's value once it has been
    ''' filled in.
    ''' </summary>
    Public Class CFascnUDF
        Public m_eField As enFascnFields = enFascnFields.ffUNDEFINED
        Public m_lngUdf As Long = -1
        Public m_strValue As String = ""
        Public m_ignore As Boolean = False

        Public Sub New(ByVal eField As enFascnFields, ByVal lngUdf As Long)
            m_eField = eField
            m_lngUdf = lngUdf

        End Sub

        Public ReadOnly Property FieldName() As String
            Get

                Return GetFieldName(m_eField)
            End Get
        End Property

        ''' <summary>
        ''' Strips a leading "ff" from the enum name, matched case-insensitively at position 1. For
        ''' example, ffAgencyCode gives "AgencyCode" and ffUNDEFINED gives "UNDEFINED".
        ''' </summary>
        Public Shared Function GetFieldName(ByVal eField As enFascnFields) As String
            Dim strName As String

            strName = eField.ToString

            If (InStr(strName, "ff", CompareMethod.Text) = 1) Then
                strName = Right(strName, Len(strName) - 2)
            End If

            Return strName
        End Function

        ''' <summary>
        ''' Gives the camel-case XML element name, which is the same spelling LoadFascnUdfNode
        ''' matches in lower case. UNDEFINED and both certificate fields fall to Case Else and
        ''' return "".
        ''' </summary>
        Public Shared Function GetConfigXmlFieldName(ByVal eField As enFascnFields) As String

            Select Case eField
                Case enFascnFields.ffAgencyCode
                    Return "agencyCode"

                Case enFascnFields.ffCredentialCode
                    Return "credentialCode"

                Case enFascnFields.ffCredentialNumber
                    Return "credentialNumber"

                Case enFascnFields.ffCredentialSeries
                    Return "credentialSeries"

                Case enFascnFields.ffOrgCategory
                    Return "orgCategory"

                Case enFascnFields.ffOrgId
                    Return "orgId"

                Case enFascnFields.ffPersonId
                    Return "personId"

                Case enFascnFields.ffPersonOrgAssoc
                    Return "personOrgAssoc"

                Case enFascnFields.ffSystemCode
                    Return "systemCode"

                Case Else

                    Return ""
            End Select

        End Function

        ''' <summary>
        ''' Builds new CFascnUDF objects rather than sharing references, so changing a copy leaves
        ''' the source untouched. The field and UDF number are always copied, the value only when
        ''' fCopyValues is True, and m_ignore is never copied, so it stays False. An empty input
        ''' gives an empty array, while Nothing gives Nothing.
        ''' </summary>
        Public Shared Function CopyUdfs(ByVal arrUdfs() As CFascnUDF, Optional ByVal fCopyValues As Boolean = False) As CFascnUDF()
            Dim arrNewUdfs() As CFascnUDF
            Dim objNewUdf As CFascnUDF
            Dim i As Integer

            If arrUdfs Is Nothing Then
                Return Nothing
            End If

            ReDim arrNewUdfs(arrUdfs.Length - 1)

            For i = 0 To (arrUdfs.Length - 1)
                objNewUdf = New CFascnUDF(arrUdfs(i).m_eField, arrUdfs(i).m_lngUdf)
                If fCopyValues Then
                    objNewUdf.m_strValue = arrUdfs(i).m_strValue
                End If

                arrNewUdfs(i) = objNewUdf
            Next

            Return arrNewUdfs

        End Function

    End Class

    Public Class CUuidUDF
        Public m_lngUdf As Long = -1
        Public m_strValue As String = ""

        Public Sub New(ByVal lngUdf As Long)
            m_lngUdf = lngUdf

        End Sub

        Public ReadOnly Property FieldName() As String
            Get

                Return UUID_UDF_FIELD
            End Get
        End Property

        ''' <summary>
        ''' Works like CopyUdfs but for the single UUID mapping: the UDF number is always copied,
        ''' the value only on request, and Nothing in gives Nothing out.
        ''' </summary>
        Public Shared Function CopyUdf(ByVal objUdf As CUuidUDF, Optional ByVal fCopyValue As Boolean = False) As CUuidUDF
            Dim objNew As CUuidUDF

            If objUdf Is Nothing Then
                Return Nothing
            End If

            objNew = New CUuidUDF(objUdf.m_lngUdf)
            If fCopyValue Then
                objNew.m_strValue = objUdf.m_strValue
            End If

            Return objNew

        End Function

    End Class

    ''' <summary>
    ''' Returns the same CFascnUDF references in ascending order of UDF number. Each number must fit
    ''' in an Integer and appear only once, otherwise it returns False with strError set and
    ''' arrNewUdfs left as Nothing. For example, UDFs numbered 12, 3 and 7 come back ordered 3, 7,
    ''' 12. Input of Nothing returns True with Nothing out.
    ''' </summary>
    Public Shared Function GetUdfsInIntegerOrder(ByVal arrUdfs() As CFascnUDF, ByRef arrNewUdfs() As CFascnUDF, ByRef strError As String) As Boolean
        Dim htUdfs As Hashtable
        Dim arrUdfNumbers() As Integer
        Dim objUdf As CFascnUDF
        Dim intUdfNumber As Integer
        Dim i As Integer
        Dim intMapUdf As Integer
        Dim objNewUdf As CConfig.CFascnUDF

        strError = ""
        arrNewUdfs = Nothing

        If arrUdfs Is Nothing Then
            Return True
        End If

        htUdfs = New Hashtable
        ReDim arrUdfNumbers(arrUdfs.Length - 1)

        ' Create a hashtable based on the integer versions of the UDF numbers, with values of CFascnUDF references.
        For i = 0 To (arrUdfs.Length - 1)
            objUdf = arrUdfs(i)
            If Not GetInt(objUdf.m_lngUdf, intUdfNumber) Then
                strError = "Error converting long udf number '" & objUdf.m_lngUdf & "' to integer value"
                Return False
            End If
            If htUdfs.ContainsKey(intUdfNumber) Then
                strError = "Error, UDF number '" & intUdfNumber & "' has been set for multiple FASCN udfs"
                Return False
            End If
            htUdfs.Add(intUdfNumber, objUdf)
            arrUdfNumbers(i) = intUdfNumber
        Next

        ' Sort integer udf numbers.
        Array.Sort(arrUdfNumbers, New MyGlobals.CIntComparer())

        ReDim arrNewUdfs(arrUdfNumbers.Length - 1)

        ' Validate sorted array length.
        If (arrNewUdfs.Length <> arrUdfs.Length) Then
            strError = "Unexpected error; sorted UDF count '" & arrNewUdfs.Length & "' does not match orig UDF count '" & arrUdfs.Length & "'"
            Return False
        End If

        ' Create new array of UDFs sorted by integer UDF number.
        For i = 0 To (arrNewUdfs.Length - 1)
            intMapUdf = arrUdfNumbers(i)
            If Not htUdfs.ContainsKey(intMapUdf) Then
                strError = "Unexpected error; sorted UDF number '" & intMapUdf & "' not found!"
                Return False
            End If

            objNewUdf = htUdfs(intMapUdf)
            arrNewUdfs(i) = objNewUdf
            htUdfs.Remove(intMapUdf)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Parses a comma-separated list of Long values. It skips blank items, keeps only the first
    ''' occurrence of each value, and preserves input order. For example, " 5, 3,,5 " gives {5, 3}.
    ''' Input that is empty or holds only commas gives fBlankData True with arrNumbers as Nothing.
    ''' The first non-numeric item returns False, and arrNumbers stays Nothing.
    ''' </summary>
    Public Shared Function LoadMessageNumbers(ByVal strValue As String, ByRef arrNumbers() As Long, ByRef fBlankData As Boolean, ByRef strError As String) As Boolean
        Dim arrParts As Object
        Dim colNumbers As Collection
        Dim i As Long
        Dim strPart As String
        Dim lngNumber As Long
        Dim htAdded As Hashtable

        strError = ""
        arrNumbers = Nothing
        fBlankData = False

        strValue = Trim(strValue)

        If strValue = "" Then
            fBlankData = True
            Return True
        End If

        arrParts = Split(strValue, ",")
        colNumbers = New Collection
        htAdded = New Hashtable

        For i = 0 To UBound(arrParts)
            strPart = Trim(arrParts(i))
            If strPart = "" Then
                Continue For
            End If

            If Not GetLong(strPart, lngNumber) Then
                strError = "Invalid value '" & strPart & "'"
                Return False
            End If

            If htAdded.ContainsKey(lngNumber) Then
                Continue For
            End If

            colNumbers.Add(lngNumber)
            htAdded.Add(lngNumber, lngNumber)
        Next

        If colNumbers.Count = 0 Then
            fBlankData = True
        Else
            ' A VB Collection is 1-based, so item i goes into array slot i - 1.
            ReDim arrNumbers(colNumbers.Count - 1)
            For i = 1 To colNumbers.Count
                arrNumbers(i - 1) = colNumbers.Item(i)
            Next
        End If

        colNumbers = Nothing
        htAdded = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Succeeds only when the node has a positive "udf" attribute and its name, lower-cased,
    ''' matches one of the nine XML field names. For any other name it returns False, even when the
    ''' UDF number is valid.
    ''' </summary>
    Public Shared Function LoadFascnUdfNode(ByVal nd As System.Xml.XmlNode, ByRef eField As enFascnFields, ByRef lngUdf As Long) As Boolean
        Dim strNodeName As String

        eField = enFascnFields.ffUNDEFINED
        lngUdf = -1

        If GetLongAttribute(nd, "udf", lngUdf) AndAlso (lngUdf > 0) Then
            ' Value SHOULD be a valid UDF number.
            strNodeName = LCase(nd.Name)

            Select Case strNodeName
                Case "agencycode"
                    eField = enFascnFields.ffAgencyCode

                Case "credentialcode"
                    eField = enFascnFields.ffCredentialCode

                Case "credentialnumber"
                    eField = enFascnFields.ffCredentialNumber

                Case "credentialseries"
                    eField = enFascnFields.ffCredentialSeries

                Case "orgcategory"
                    eField = enFascnFields.ffOrgCategory

                Case "orgid"
                    eField = enFascnFields.ffOrgId

                Case "personid"
                    eField = enFascnFields.ffPersonId

                Case "personorgassoc"
                    eField = enFascnFields.ffPersonOrgAssoc

                Case "systemcode"
                    eField = enFascnFields.ffSystemCode

                Case Else
                    Return False
            End Select

            Return True
        End If

        Return False

    End Function

    Public Shared Function LoadUuidUdfNode(ByVal nd As System.Xml.XmlNode, ByRef lngUdf As Long) As Boolean

        lngUdf = -1

        ' The name test lower-cases both sides, so "UUID" and "Uuid" are both accepted, and the
        ' UDF number must be greater than zero.
        If (GetLongAttribute(nd, "udf", lngUdf)) AndAlso (lngUdf > 0) AndAlso (LCase(nd.Name) = LCase(UUID_UDF_FIELD)) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reads four optional child elements in a fixed order, and a missing element leaves its output
    ''' as "". All outputs are cleared first, so callers see "" for anything that was not read. A
    ''' missing root returns with strError empty.
    ''' </summary>
    Public Shared Sub LoadVelocityDbConfig(ByVal ndConfigRoot As System.Xml.XmlNode, ByRef strDb As String, ByRef strSqlServer As String, ByRef strAppRole As String, ByRef strAppRolePassword As String, ByRef strError As String)
        Dim fEncrypted As Boolean
        Dim ndChild As System.Xml.XmlNode
        Dim strXmlChildName As String
        Dim strXmlChildValue As String
        Dim fEncryptedAttrib As Boolean
        Dim i As Long

        strDb = ""
        strSqlServer = ""
        strAppRole = ""
        strAppRolePassword = ""
        strError = ""

        If ndConfigRoot Is Nothing Then
            Exit Sub
        End If

        ' The index i picks the element name here and picks the output variable in the Select
        ' below, so the two Select blocks must stay in step.
        For i = 1 To 4
            strXmlChildName = ""
            fEncryptedAttrib = False

            Select Case i
                Case 1
                    strXmlChildName = "database"

                Case 2
                    strXmlChildName = "sqlServer"

                Case 3
                    strXmlChildName = "appRole"

                Case 4
                    strXmlChildName = "appRolePassword"
                    fEncryptedAttrib = True
            End Select

            ndChild = GetChildNode(ndConfigRoot, strXmlChildName)
            If ndChild Is Nothing Then
                Continue For
            End If

            strXmlChildValue = ndChild.InnerText

            ' Only the password is post-processed. A missing or unparsable "encrypted" attribute
            ' counts as False, and such a value goes through EncryptString's decrypt path. That
            ' matches SaveVelocityDbConfig, which writes the password encrypted and removes the
            ' attribute. A value marked encrypted="true", or an empty value, is returned as
            ' stored.
            If fEncryptedAttrib Then
                If Not GetBoolAttribute(ndChild, "encrypted", fEncrypted) Then
                    fEncrypted = False
                End If

                If Not fEncrypted AndAlso strXmlChildValue <> "" Then
                    ' Clear text stored in config file, need to encrypt.
                    strXmlChildValue = EncryptString(strXmlChildValue, strError, True)
                    If strError <> "" Then
                        strError = "Error decrypting string value for var '" & strXmlChildName & "': " & strError
                        Exit Sub
                    End If
                End If
            End If

            Select Case i
                Case 1
                    strDb = strXmlChildValue

                Case 2
                    strSqlServer = strXmlChildValue

                Case 3
                    strAppRole = strXmlChildValue

                Case 4
                    strAppRolePassword = strXmlChildValue

                Case Else
                    Continue For
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Writes all four values in the same order as LoadVelocityDbConfig, creating any missing child
    ''' element under the root. The password is always encrypted, even when it is empty. If
    ''' encryption fails, the call returns False after the first three elements have already been
    ''' written.
    ''' </summary>
    Public Shared Function SaveVelocityDbConfig(ByVal ndConfigRoot As System.Xml.XmlNode, ByVal strDb As String, ByVal strSqlServer As String, ByVal strAppRole As String, ByVal strAppRolePassword As String, ByRef strError As String) As Boolean
        Dim child As System.Xml.XmlNode
        Dim chldName As String
        Dim strVal As String
        Dim fEncrypted As Boolean
        Dim strNewVal As String
        Dim i As Integer

        strError = ""

        For i = 1 To 4
            chldName = ""
            strVal = ""
            fEncrypted = False

            Select Case i
                Case 1
                    chldName = "database"
                    strVal = strDb

                Case 2
                    chldName = "sqlServer"
                    strVal = strSqlServer

                Case 3
                    chldName = "appRole"
                    strVal = strAppRole

                Case 4
                    chldName = "appRolePassword"
                    strVal = strAppRolePassword
                    fEncrypted = True
            End Select

            child = GetChildNode(ndConfigRoot, chldName)
            If child Is Nothing Then
                child = ndConfigRoot.OwnerDocument.CreateElement(chldName)
                ndConfigRoot.AppendChild(child)

            End If

            If Not fEncrypted Then
                child.InnerText = strVal
            Else
                ' Removing the attribute lets the loader treat the stored text as encrypted output
                ' that it must pass through the decrypt path.
                RemoveAttribute(child, "encrypted")

                strNewVal = EncryptString(strVal, strError)
                If strError <> "" Then
                    strError = "Error encrypting '" & chldName & "' value: " & strError
                    Return False
                End If

                child.InnerText = strNewVal
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Compares the trimmed inputs with fixed literals. When fCheckAgencyCodeOnly is True, only the
    ''' agency code is tested. Otherwise all three codes must match, and the non-short-circuit And
    ''' has no effect here because every operand is a plain string comparison.
    ''' </summary>
    Public Shared Function IsPivIUser(ByVal fCheckAgencyCodeOnly As Boolean, ByVal strAgencyCode As String, ByVal strSystemCode As String, ByVal strCredentialNumber As String) As Boolean

        strAgencyCode = Trim(strAgencyCode)
        strSystemCode = Trim(strSystemCode)
        strCredentialNumber = Trim(strCredentialNumber)

        If fCheckAgencyCodeOnly Then
            If strAgencyCode = "9999" Then
                Return True
            End If
        Else
            If (strAgencyCode = "9999") And (strSystemCode = "9999") And (strCredentialNumber = "999999") Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Formats each byte as two lower-case hex digits with no separators, padding single digits
    ''' with a leading zero. For example, {10, 255} gives "0aff". Nothing or an empty array gives
    ''' "".
    ''' </summary>
    Public Shared Function GetHexString(ByVal bData() As Byte) As String
        Dim ctBytePos As Integer
        Dim strHex As String
        Dim sb As StringBuilder

        sb = New StringBuilder()

        If Not bData Is Nothing Then
            For ctBytePos = 0 To (bData.Length - 1)
                strHex = Convert.ToString(bData(ctBytePos), 16)
                If (Len(strHex) = 1) Then
                    strHex = "0" & strHex
                End If
                sb.Append(strHex)
            Next
        End If

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Creates the COM object by ProgID with late binding, and with an empty server name it is
    ''' created locally. The method then calls its encrypt or decrypt method. On any failure it
    ''' returns the original string unchanged and sets strError, so callers must test strError
    ''' rather than the result.
    ''' </summary>
    Public Shared Function EncryptString(strValue As String, ByRef strError As String, Optional fDecrypt As Boolean = False) As String
        Dim objVelocity As Object
        Dim strNewVal As String
        Dim oldStrValue As Object

        strError = ""
        strNewVal = ""
        oldStrValue = strValue

        ' Resume Next turns COM creation and call failures into Err values that the checks below
        ' read, instead of raising exceptions.
        On Error Resume Next

        objVelocity = CreateObject("CommonVMO.Velocity", "")
        If Err.Number <> 0 Then
            strError = "Error creating CommonVMO.Velocity object; Error #" & Err.Number & ", " & Err.Description
            Return strValue
        End If

        If fDecrypt Then
            strNewVal = objVelocity.DecryptApplicationRole(oldStrValue)
        Else
            strNewVal = objVelocity.EncryptApplicationRole(oldStrValue)
        End If

        ' One check covers whichever method was called, and the text of the message records which
        ' direction failed.
        If Err.Number <> 0 Then
            If fDecrypt Then
                strError = "Error returned from DecryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            Else
                strError = "Error returned from EncryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            End If

            objVelocity = Nothing
            Return strValue
        End If

        ' Restores normal error handling before the successful return.
        On Error GoTo 0

        Return strNewVal

    End Function

End Class
