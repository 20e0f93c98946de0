' Network and XML helpers built on the framework's DNS and XmlDocument APIs. MySockFunctions turns
' host names or dotted addresses into IPAddress values and lists or checks the local host's
' addresses; its local-address routines all look up the empty host name. MyXmlFunctions reads
' typed attribute values, where a missing or empty attribute counts as failure, and it also writes
' attributes, collects node text, and loads or pretty-prints documents. Most routines report
' failure through a Boolean result and ByRef outputs rather than exceptions.
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO

Module MySockFunctions
    ''' <summary>
    ''' Resolves text to one address: dotted text that parses is returned directly, and any other
    ''' text goes through a DNS lookup.
    ''' </summary>
    Public Function GetIP(ByVal strIP As String) As System.Net.IPAddress
        Dim strError As String = ""
        Dim ipParsed As System.Net.IPAddress = Nothing

        'A value given as an IP address is returned without a lookup
        If IsIPAddress(strIP) AndAlso System.Net.IPAddress.TryParse(strIP, ipParsed) Then
            Return ipParsed
        End If
        ' Lookup errors are captured in strError rather than thrown, so they can be reported
        ' through MyFunctions.RaiseError below.
        On Error Resume Next
        Dim IHE As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strIP)
        If Err.Number <> 0 Then
            strError = "GetHostEntry failed: #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0
        Dim fIsIP As Boolean = False
        If IsIPAddress(strIP) Then fIsIP = True
        If strError <> "" Then
            MyFunctions.RaiseError("GetIP", "GetHostEntry() failed: " & strError)
        End If
        ' This branch runs when the text has four dotted parts but TryParse rejected it. The
        ' address list is searched for an exact text match, and all candidates are collected for
        ' the error message. A plain host name takes the first address the lookup returned.
        If fIsIP Then
            Dim strAllIPs As New System.Text.StringBuilder
            For i As Integer = 0 To IHE.AddressList.Length - 1
                If i > 0 Then strAllIPs.Append(",")
                strAllIPs.Append(IHE.AddressList(i).ToString())
                If IHE.AddressList(i).ToString() = strIP Then
                    strAllIPs = Nothing
                    Return IHE.AddressList(i)
                End If
            Next
            MyFunctions.RaiseError("GetIP", "IP Address not found that matches '" & strIP & "'; the found addresses were: " & strAllIPs.ToString)
            strAllIPs = Nothing
        Else
            Return IHE.AddressList(0)
        End If
        ' Returned when the matching search finds nothing and RaiseError hands control back.
        Return Nothing
    End Function
    Public Function IsIPAddress(ByVal strValue As String) As Boolean
        If strValue <> "" Then
            Dim arr As Object = Split(strValue, ".")
            Dim nValue As Integer = 0
            If UBound(arr) = 3 Then
                If MyFunctions.GetInt(arr(0), nValue) And MyFunctions.GetInt(arr(1), nValue) And MyFunctions.GetInt(arr(2), nValue) And MyFunctions.GetInt(arr(3), nValue) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the first local address of family af as text. strIP has just been cleared, so the
    ''' lookup below is for the empty name, which the Dns class treats as the local host.
    ''' </summary>
    Public Function GetLocalIP(af As System.Net.Sockets.AddressFamily, ByRef strIP As String, ByRef strError As String) As Boolean
        strError = ""
        strIP = ""
        Dim arrIPs As System.Net.IPAddress() = Nothing
        On Error Resume Next
        arrIPs = System.Net.Dns.GetHostAddresses(strIP)
        If Err.Number <> 0 Then
            strError = "GetHostAddresses failed: #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0
        If arrIPs.Length > 0 Then
            For Each ip In arrIPs
                If ip.AddressFamily = af Then
                    strIP = ip.ToString
                    Return True
                End If
            Next
            strError = "IP not found for AddressFamily '" & af.ToString & "'"
            Return False
        Else
            strError = "No IPs found"
            Return False
        End If
    End Function
	''' <summary>
	''' Collects every local address of family af into a zero-based array. False means only that the
	''' lookup failed. If no address matches, or the lookup yields none, the result is True with
	''' fNoneFound set and arrIPs left Nothing.
	''' </summary>
	Public Function GetLocalIPs(af As System.Net.Sockets.AddressFamily, ByRef arrIPs As System.Net.IPAddress(), ByRef fNoneFound As Boolean, ByRef strError As String) As Boolean
		strError = ""
		arrIPs = Nothing
		fNoneFound = False
		Dim ipList As New Collection
		Dim arr2 As System.Net.IPAddress() = Nothing
		On Error Resume Next
		arr2 = System.Net.Dns.GetHostAddresses("")
		If Err.Number <> 0 Then
			strError = "GetHostAddresses failed: #" & Err.Number & ", " & Err.Description
			Return False
		End If
		On Error GoTo 0
		If arr2.Length > 0 Then
			For Each ip In arr2
				If ip.AddressFamily = af Then
					ipList.Add(ip)
				End If
			Next
			If ipList.Count = 0 Then
				fNoneFound = True
				Return True
			End If
			' The VB Collection is one-based, which is why element i is stored at index i - 1.
			ReDim arrIPs(0 To ipList.Count - 1)
			For i As Integer = 1 To ipList.Count
				arrIPs(i - 1) = ipList(i)
			Next
			Return True
		Else
			fNoneFound = True
			Return True
		End If
	End Function
	Public Function IsLocalIP(strIP As String, Optional ByRef strError As String = "") As Boolean
        strError = ""
        Dim strCheckIP As String = LCase(strIP)
        If strCheckIP = "127.0.0.1" Then
            Return True
        Else
            Dim htIPs As System.Collections.Hashtable = Nothing
            ' A failed lookup also returns False, so callers must check strError to tell "not
            ' local" apart from "could not check".
            If Not GetAllLocalIPs(htIPs, strError) Then
                Return False
            Else
                If htIPs.ContainsKey(strCheckIP) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds a table that maps each local address's lower-cased text to its IPAddress. Duplicates
    ''' are skipped so that Add does not throw on a repeated key.
    ''' </summary>
    Private Function GetAllLocalIPs(ByRef htIPs As System.Collections.Hashtable, ByRef strError As String) As Boolean
        strError = ""
        htIPs = New System.Collections.Hashtable
        Dim arrIPs As System.Net.IPAddress() = Nothing
        On Error Resume Next
        arrIPs = System.Net.Dns.GetHostAddresses("")
        If Err.Number <> 0 Then
            strError = "GetHostAddresses failed: #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0
        If arrIPs.Length > 0 Then
            For Each ip In arrIPs
                Dim strIP As String = LCase(ip.ToString)
                If Not htIPs.ContainsKey(strIP) Then
                    htIPs.Add(strIP, ip)
                End If
            Next
            Return True
        Else
            strError = "No IPs found"
            Return False
        End If
    End Function
End Module

Class MyXmlFunctions
    ''' <summary>
    ''' XmlElement.GetAttribute yields an empty string for a missing attribute, so missing and empty
    ''' values both return False with strValue set to "".
    ''' </summary>
    Public Shared Function GetAttributeValue(ByRef e As Xml.XmlElement, strName As String, ByRef strValue As String, Optional fLCaseValue As Boolean = False) As Boolean
        strValue = ""
        Dim vValue As Object = e.GetAttribute(strName)
        If vValue <> "" And vValue IsNot Nothing Then
            strValue = CType(vValue, String)
            If fLCaseValue Then
                strValue = LCase(strValue)
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Late-bound overload that accepts any object exposing GetAttribute. GetChildAttribute and
    ''' GetBoolAttribute pass XmlNode values through it, and the call resolves at run time against
    ''' the actual node type.
    ''' </summary>
    Public Shared Function GetAttributeValue(ByRef e As Object, strName As Object, ByRef strValue As String, Optional fLCaseValue As Boolean = False) As Boolean
        strValue = ""
        Dim vValue As Object = e.GetAttribute(strName)
        If vValue <> "" And vValue IsNot Nothing Then
            strValue = CType(vValue, String)
            If fLCaseValue Then
                strValue = LCase(strValue)
            End If
            Return True
        Else
            Return False
        End If
    End Function
    Public Shared Function GetChildAttribute(ByRef e As XmlElement, ByVal strChildName As String, ByVal strName As String, ByRef strValue As String) As Boolean
        strValue = ""
        ' strChildName is an XPath expression evaluated relative to e. Only the first matching
        ' node is read.
        Dim node As XmlNode = e.SelectSingleNode(strChildName)
        If node IsNot Nothing Then
            Return GetAttributeValue(node, strName, strValue)
        End If
        Return False
    End Function

    ''' <summary>
    ''' lngValue is assigned only on success, so on failure the caller's existing value, such as a
    ''' default, is kept.
    ''' </summary>
    Public Shared Function GetLongAttribute(ByRef e As Xml.XmlElement, strName As String, ByRef lngValue As Long) As Boolean
        Dim strValue As String = ""
        Dim lngNumValue As Long
        If GetAttributeValue(e, strName, strValue) Then
            If MyFunctions.GetLong(strValue, lngNumValue) Then
                lngValue = lngNumValue
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Finds the attribute's actual spelling by case-insensitive comparison. For example, asking
    ''' for "ID" on a node with attribute "id" returns True and sets strName to "id". This lets
    ''' callers then read the attribute by its exact name.
    ''' </summary>
    Public Shared Function GetAttributeName(ByVal nd As XmlNode, strNameAnyCase As String, ByRef strName As String) As Boolean
        strName = ""

        If strNameAnyCase = "" Or nd Is Nothing Then
            Return False
        End If
        strNameAnyCase = LCase(strNameAnyCase)
        For Each attr As System.Xml.XmlAttribute In nd.Attributes
            If LCase(attr.Name) = strNameAnyCase Then
                strName = attr.Name
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' fValue changes only when the attribute exists and MyFunctions.GetBool accepts its text.
    ''' </summary>
    Public Shared Function GetBoolAttribute(ByVal nd As XmlNode, strName As String, ByRef fValue As Boolean) As Boolean
        Dim strValue As String = ""
        Dim f As Boolean
        If GetAttributeValue(nd, strName, strValue) Then
            If MyFunctions.GetBool(strValue, f) Then
                fValue = f
                Return True
            End If
        End If
        Return False
    End Function

    Public Shared Function GetIntAttribute(ByRef e As Xml.XmlElement, strName As String, ByRef intValue As Integer) As Boolean
        Dim strValue As String = ""
        Dim nValue As Integer
        If GetAttributeValue(e, strName, strValue) Then
            If MyFunctions.GetInt(strValue, nValue) Then
                intValue = nValue
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' doc must be the document that owns nd, because the attribute is created by doc. If nd
    ''' already has an attribute with this name, Append replaces it.
    ''' </summary>
    Public Shared Sub SaveAttribute(doc As Xml.XmlDocument, nd As Xml.XmlNode, strName As String, strValue As String)
        Dim newAttr As Xml.XmlAttribute = doc.CreateAttribute(strName)
        newAttr.Value = strValue
        nd.Attributes.Append(newAttr)
    End Sub
    ''' <summary>
    ''' Same as SaveAttribute, but the attribute is created through nd's own OwnerDocument, so no
    ''' document has to be passed in.
    ''' </summary>
    Public Shared Sub SaveAttr(nd As Xml.XmlNode, strName As String, strValue As String)
        Dim newAttr As Xml.XmlAttribute = nd.OwnerDocument.CreateAttribute(strName)
        newAttr.Value = strValue
        nd.Attributes.Append(newAttr)
    End Sub


    ''' <summary>
    ''' Joins only the direct Text and CDATA children, separated by single spaces. For example,
    ''' &lt;a&gt;x&lt;b&gt;z&lt;/b&gt;y&lt;/a&gt; gives "x y": text inside nested elements and
    ''' Whitespace-type nodes are left out.
    ''' </summary>
    Public Shared Function GetNodeText(ByRef nd As XmlNode) As String
        Dim strText As String = ""
        If nd IsNot Nothing Then
            For Each n As XmlNode In nd.ChildNodes
                If n.NodeType = XmlNodeType.Text Or n.NodeType = XmlNodeType.CDATA Then
                    If strText <> "" Then
                        strText = strText & " " & n.Value
                    Else
                        strText = strText & n.Value
                    End If
                End If
            Next
        End If
        Return strText
    End Function
    ''' <summary>
    ''' Returns "" both when the XPath finds no child and when the child has no direct text.
    ''' </summary>
    Public Shared Function GetChildNodeText(ByRef e As XmlElement, strChildName As String) As String
        Dim node As XmlNode = e.SelectSingleNode(strChildName)
        If node IsNot Nothing Then
            Return GetNodeText(node)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Skips the declaration, comments and processing instructions before the root, and returns the
    ''' first element among the document's top-level nodes.
    ''' </summary>
    Public Shared Function GetRootNode(ByRef doc As Xml.XmlDocument) As XmlNode
        If doc Is Nothing Then Return Nothing

        Dim nd As System.Xml.XmlNode = doc.FirstChild
        While nd IsNot Nothing
            If nd.NodeType = XmlNodeType.Element Then Return nd
            nd = nd.NextSibling
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first child that is an element, skipping text and comment nodes, or Nothing.
    ''' </summary>
    Public Shared Function GetFirstChild(nd As XmlNode) As XmlNode
        If nd IsNot Nothing Then
            For Each x As XmlNode In nd.ChildNodes
                If x.NodeType = XmlNodeType.Element Then
                    Return x
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' strXml holds either markup or, when fIsXmlFile is set, a path given to XmlDocument.Load. On
    ''' any parse or read error, doc is set to Nothing and False is returned.
    ''' </summary>
    Public Shared Function LoadXmlDoc(strXml As String, ByRef doc As XmlDocument, Optional fIsXmlFile As Boolean = False) As Boolean
        doc = New XmlDocument
        On Error Resume Next
        If Not fIsXmlFile Then
            doc.LoadXml(strXml)
        Else
            doc.Load(strXml)
        End If
        If Err.Number <> 0 Then
            doc = Nothing
            Return False
        Else
            On Error GoTo 0
            Return True
        End If
    End Function
    Public Shared Function GetDocXml(ByRef doc As XmlDocument) As String
        If doc Is Nothing Then Return ""
        Return doc.OuterXml
    End Function
    ''' <summary>
    ''' Pretty-prints by parsing the text and writing it back with indentation. Empty input,
    ''' unparsable text and write errors all return "", so an empty result does not tell the caller
    ''' which case occurred.
    ''' </summary>
    Public Shared Function FormatXml(strXml As String) As String
        If strXml = "" Then Return ""
        Dim doc As XmlDocument = Nothing
        If Not LoadXmlDoc(strXml, doc, False) Then
            Return ""
        End If
        Try
            Dim sb As New System.Text.StringBuilder
            Dim sw As New System.IO.StringWriter(sb)
            Dim xtWriter As New XmlTextWriter(sw)
            xtWriter.Formatting = Formatting.Indented
            doc.WriteTo(xtWriter)
            ' The writer is closed before the builder is read so that all buffered output reaches
            ' sb.
            xtWriter.Close()
            sw.Close()
            doc = Nothing
            Return sb.ToString
        Catch ex As Exception
            doc = Nothing
            Return ""
        End Try
    End Function
End Class
