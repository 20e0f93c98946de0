' Shared helpers for reading and writing System.Xml documents: case-insensitive child and
' attribute lookups, attribute reads converted to Long, Integer or Boolean, text gathered from a
' node's text and CDATA children, root element lookup, loading from a string or file, and indented
' output. The typed readers go through GetAttributeValue and then GetLong, GetInt or GetBool, and
' they leave the caller's variable untouched when either step fails. FormatXml reuses LoadXmlDoc,
' so a parse failure gives a Nothing document in both.
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Text

Friend Class MyXmlFunctions

    ''' <summary>
    ''' Matches element names case-insensitively among direct children only and returns the first
    ''' match. Non-element children such as text or comments are skipped, and a Nothing parent
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetChildNode(ByVal ndParent As XmlNode, ByVal strName As String) As XmlNode
        Dim nd As XmlNode

        strName = LCase(strName)
        If ndParent Is Nothing = False Then
            For Each nd In ndParent.ChildNodes()
                If nd.NodeType = XmlNodeType.Element Then
                    If strName = LCase(nd.Name) Then
                        Return nd
                    End If
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A missing attribute and a present but empty one both give False, since GetAttribute returns
    ''' an empty string for a missing name. fLCaseValue lower-cases the returned value, not the name
    ''' used for the lookup.
    ''' </summary>
    Public Shared Function GetAttributeValue(ByRef e As XmlElement, ByVal strName As String, ByRef strValue As String, Optional ByVal fLCaseValue As Boolean = False) As Boolean
        'Initialize
        strValue = ""
        Dim objTemp As Object = e.GetAttribute(strName)
        If objTemp <> "" And (Not objTemp Is Nothing) Then
            strValue = objTemp
            If fLCaseValue = True Then strValue = LCase(strValue)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This late-bound overload is chosen when the argument is typed as XmlNode or Object, as in
    ''' GetChildAttribute and GetBoolAttribute. The runtime object must expose GetAttribute, so a
    ''' non-element node fails at run time.
    ''' </summary>
    Public Shared Function GetAttributeValue(ByRef e As Object, ByVal strName As Object, ByRef strValue As String, Optional ByVal fLCaseValue As Boolean = False) As Boolean

        'Initialize
        strValue = ""
        Dim objTemp As Object = e.GetAttribute(strName)
        If objTemp <> "" And (Not objTemp Is Nothing) Then
            strValue = objTemp
            If fLCaseValue = True Then strValue = LCase(strValue)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' strChildName is an XPath expression evaluated relative to e, so unlike GetChildNode the
    ''' match is case-sensitive and can reach below direct children.
    ''' </summary>
    Public Shared Function GetChildAttribute(ByRef e As XmlElement, ByVal strChildName As String, ByVal strName As String, ByRef strValue As String) As Boolean
        'Initialize
        strValue = ""
        Dim ndChild As XmlNode = e.SelectSingleNode(strChildName)
        If ndChild Is Nothing = False Then
            Return GetAttributeValue(ndChild, strName, strValue)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' lngValue changes only when the attribute exists, is non-empty and passes GetLong. Otherwise
    ''' it keeps its prior value and the function returns False.
    ''' </summary>
    Public Shared Function GetLongAttribute(ByRef e As XmlElement, ByVal strName As String, ByRef lngValue As Long) As Boolean
        Dim lngTemp As Long
        Dim strTemp As String
        strTemp = ""
        If GetAttributeValue(e, strName, strTemp) = True Then
            If GetLong(strTemp, lngTemp) = True Then
                lngValue = lngTemp
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the attribute name in its stored casing for later case-sensitive lookups. For
    ''' strNameAnyCase 'ID' and an attribute named 'Id', strName becomes 'Id'.
    ''' </summary>
    Public Shared Function GetAttributeName(ByVal nd As XmlNode, ByVal strNameAnyCase As String, ByRef strName As String) As Boolean
        Dim att As XmlAttribute
        strName = ""
        If strNameAnyCase = "" Or nd Is Nothing Then
            Return False
        End If
        strNameAnyCase = LCase(strNameAnyCase)
        For Each att In nd.Attributes
            If LCase(att.Name) = strNameAnyCase Then
                strName = att.Name
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetLongAttribute, with GetBool deciding which strings count as
    ''' Boolean values.
    ''' </summary>
    Public Shared Function GetBoolAttribute(ByVal nd As XmlNode, ByVal strName As String, ByRef fValue As Boolean) As Boolean
        Dim fTemp As Boolean
        Dim strTemp As String

        strTemp = ""
        If GetAttributeValue(nd, strName, strTemp) = True Then
            If GetBool(strTemp, fTemp) = True Then
                fValue = fTemp
                Return True
            End If
        End If
        Return False
    End Function

    Public Shared Function GetIntAttribute(ByRef e As XmlElement, ByVal strName As String, ByRef intValue As Integer) As Boolean
        Dim intTemp As Integer
        Dim strTemp As String
        strTemp = ""
        If GetAttributeValue(e, strName, strTemp) = True Then
            If GetInt(strTemp, intTemp) = True Then
                intValue = intTemp
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Append replaces any attribute of the same name already on the node, so saving twice keeps
    ''' the last value. The attribute is created from doc, which must be the document that owns nd.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal doc As XmlDocument, ByVal nd As XmlNode, ByVal strName As String, ByVal strValue As String)
        Dim aNode As XmlAttribute

        aNode = doc.CreateAttribute(strName)
        aNode.Value = strValue
        nd.Attributes.Append(aNode)

    End Sub

    ''' <summary>
    ''' Works like SaveAttribute but takes the document from nd.OwnerDocument.
    ''' </summary>
    Public Shared Sub SaveAttr(ByVal nd As XmlNode, ByVal strName As String, ByVal strValue As String)
        Dim attr As XmlAttribute

        attr = nd.OwnerDocument.CreateAttribute(strName)
        attr.Value = strValue
        nd.Attributes.Append(attr)
    End Sub

    ''' <summary>
    ''' Only direct text and CDATA children are joined, and text inside child elements is ignored.
    ''' For text 'a' followed by CDATA 'b', the result is 'a b'.
    ''' </summary>
    Public Shared Function GetNodeText(ByRef nd As XmlNode) As String
        Dim strXml As String
        Dim child As XmlNode

        strXml = ""
        If nd Is Nothing = False Then
            For Each child In nd.ChildNodes()
                If child.NodeType = XmlNodeType.Text Or child.NodeType = XmlNodeType.CDATA Then

                    'A single space is added between the XML text of 2 or more text elements
                    '  for the same node.  Whether or not a space should actually be between
                    '  the values MUST be specified in the original data.
                    If strXml <> "" Then
                        strXml &= " " & child.Value
                    Else
                        strXml &= child.Value
                    End If
                End If
            Next
        End If
        Return strXml
    End Function

    ''' <summary>
    ''' Returns an empty string both when no node matches the XPath and when the matched node has no
    ''' direct text.
    ''' </summary>
    Public Shared Function GetChildNodeText(ByRef e As XmlElement, ByVal strChildName As String) As String
        Dim ndChild As XmlNode

        ndChild = e.SelectSingleNode(strChildName)
        If ndChild Is Nothing = False Then
            Return GetNodeText(ndChild)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Walks the document's top-level children past declarations, comments and similar nodes to the
    ''' first element. With fRaiseErrors off, a Nothing document or one without an element returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetRootNode(ByRef doc As XmlDocument, Optional ByVal fRaiseErrors As Boolean = False) As XmlNode
        Dim ndRoot As XmlNode = Nothing

        If doc Is Nothing Then
            If fRaiseErrors Then
                RaiseError("GetRootNode", "xml doc must be instantiated")
            Else
                Return Nothing
            End If
        End If

        ndRoot = doc.FirstChild()
        Do While ndRoot Is Nothing = False

            If ndRoot.NodeType = XmlNodeType.Element Then
                Return ndRoot
            End If

            ndRoot = ndRoot.NextSibling()
        Loop

        If fRaiseErrors Then
            RaiseError("GetRootNode", "Unable to find root node")
        Else
            Return Nothing
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads a strXml string into an XmlDocument object
    ''' </summary>
    Public Shared Function LoadXmlDoc(ByVal strXml As String, ByRef doc As XmlDocument, Optional ByVal fIsXmlFile As Boolean = False) As Boolean
        ' doc is replaced by a new document first, and fIsXmlFile makes strXml a path or URI
        ' passed to Load instead of markup. On any load error, doc is set to Nothing and the
        ' function returns False, so callers should test the result before using doc.
        doc = New XmlDocument
        On Error Resume Next

        'Loads structure from strXml as a string
        If fIsXmlFile = False Then
            doc.LoadXml(strXml)
        Else
            doc.Load(strXml)
        End If

        If Err.Number <> 0 Then
            doc = Nothing
            Return False
        End If
        On Error GoTo 0

        Return True
    End Function

    ''' <summary>
    ''' An empty string stands for a Nothing document.
    ''' </summary>
    Public Shared Function GetDocXml(ByRef doc As XmlDocument) As String
        If doc Is Nothing Then
            Return ""
        Else
            Return doc.OuterXml
        End If
    End Function

    ''' <summary>
    ''' Re-parses the text and writes it back with indentation. Empty input, text that does not
    ''' parse, and a write error all give an empty string.
    ''' </summary>
    Public Shared Function FormatXml(ByVal strXml As String) As String

        Dim xmlDoc As XmlDocument
        Dim sb As StringBuilder
        Dim sw As StringWriter = Nothing
        Dim xtw As XmlTextWriter = Nothing

        If strXml = "" Then
            Return ""
        End If

        xmlDoc = Nothing
        If LoadXmlDoc(strXml, xmlDoc) = False Then
            Return ""
        End If

        Try
            sb = New StringBuilder
            sw = New StringWriter(sb)
            xtw = New XmlTextWriter(sw)
            xtw.Formatting = Formatting.Indented
            xmlDoc.WriteTo(xtw)

            ' Closing the writers flushes buffered output into sb, so this must come before
            ' sb.ToString().
            xtw.Close()
            sw.Close()

            xmlDoc = Nothing
            Return sb.ToString()

        Catch ex As Exception

            xmlDoc = Nothing
            Return ""
        End Try
    End Function

End Class
