' Reads and writes XML attributes and text, and loads and pretty-prints documents. The typed
' attribute readers all go through GetAttributeValue and then the converters in MyFunctions,
' returning False and leaving the ByRef target unchanged when the attribute is absent, empty or
' unconvertible. Node-based callers reach the late-bound Object overload of GetAttributeValue,
' because an XmlNode cannot bind to the ByRef XmlElement version. FormatXml relies on LoadXmlDoc
' for parsing, and LoadXmlDoc turns any parse failure into a False result and a Nothing document.
Imports System.Xml

Public Class MyXmlFunctions
    Public Shared Function GetAttributeValue(ByRef e As XmlElement, ByVal strName As String, ByRef strValue As String, Optional ByVal fLCaseValue As Boolean = False) As Boolean
        Dim a As Object
        GetAttributeValue = False

        strValue = ""
        ' GetAttribute returns "" for a missing attribute, so a missing attribute and an empty one
        ' both give False with strValue "".
        a = e.GetAttribute(strName)

        If (a <> "") And Not a Is Nothing Then
            strValue = a
            If fLCaseValue Then
                strValue = LCase(strValue)
            End If
            GetAttributeValue = True
        End If

    End Function
    Public Shared Function GetAttributeValue(ByRef e As Object, ByVal strName As Object, ByRef strValue As String, Optional ByVal fLCaseValue As Boolean = False) As Boolean
        Dim a As Object
        GetAttributeValue = False
        strValue = ""
        ' Late-bound: GetAttribute is looked up on the runtime object, which is how the XmlNode
        ' values passed by GetChildAttribute and GetBoolAttribute are served.
        a = e.GetAttribute(strName)
        If (a <> "") And Not a Is Nothing Then
            strValue = a
            If fLCaseValue Then
                strValue = LCase(strValue)
            End If
            GetAttributeValue = True
        End If

    End Function
    Public Shared Function GetChildAttribute(ByRef e As XmlElement, ByVal strChildName As String, ByVal strName As String, ByRef strValue As String) As Boolean
        Dim nd As XmlNode
        GetChildAttribute = False
        strValue = ""
        ' strChildName is an XPath relative to e, and only the first match is read.
        nd = e.SelectSingleNode(strChildName)
        If Not nd Is Nothing Then
            Return GetAttributeValue(nd, strName, strValue, False)
        End If
        Return False
    End Function
    Public Shared Function GetLongAttribute(ByRef e As XmlElement, ByVal strName As String, ByRef lngValue As Long) As Boolean
        Dim n As Long
        Dim str As String = ""
        ' An attribute such as "abc" fails the conversion, so the result is False and lngValue is
        ' not assigned.
        If GetAttributeValue(e, strName, str) Then
            If MyFunctions.GetLong(str, n) Then
                lngValue = n
                Return True
            End If
        End If
        Return False
    End Function
    Public Shared Function GetBoolAttribute(ByVal nd As XmlNode, ByVal strName As String, ByRef fValue As Boolean) As Boolean
        Dim f As Boolean
        Dim str As String = ""
        If GetAttributeValue(nd, strName, str) Then
            ' Accepts the same words as MyFunctions.GetBool, such as "yes" or "F".
            If MyFunctions.GetBool(str, f) Then
                fValue = f
                Return True
            End If
        End If
        Return False
    End Function
    Public Shared Function GetIntAttribute(ByRef e As XmlElement, ByVal strName As String, ByRef intValue As Integer) As Boolean
        Dim n As Integer
        Dim str As String = ""
        If GetAttributeValue(e, strName, str) Then
            If MyFunctions.GetInt(str, n) Then
                intValue = n
                Return True
            End If
        End If
        Return False
    End Function
    Public Shared Sub SaveAttribute(doc As XmlDocument, nd As XmlNode, ByVal strName As String, ByVal strValue As String)
        Dim attr As XmlAttribute
        attr = doc.CreateAttribute(strName)
        attr.Value = strValue
        ' XmlAttributeCollection.Append replaces an existing attribute of the same name, so saving
        ' twice updates the value rather than duplicating it.
        nd.Attributes.Append(attr)
    End Sub
    Public Shared Sub SaveAttr(nd As XmlNode, ByVal strName As String, ByVal strValue As String)

        Dim attr As XmlAttribute
        ' Uses the node's own document to create the attribute, so callers do not need to pass the
        ' XmlDocument as SaveAttribute requires.
        attr = nd.OwnerDocument.CreateAttribute(strName)
        attr.Value = strValue
        nd.Attributes.Append(attr)
    End Sub
    Public Shared Function GetNodeText(ByRef nd As XmlNode) As String
        Dim chnd As XmlNode
        Dim str As String = ""
        If Not nd Is Nothing Then
            ' Only direct text and CDATA children are read, joined by single spaces. Text inside
            ' child elements is ignored, so <a>x<b>y</b>z</a> gives "x z".
            For Each chnd In nd.ChildNodes
                If chnd.NodeType = XmlNodeType.Text Or chnd.NodeType = XmlNodeType.CDATA Then
                    If str <> "" Then
                        str = str & " " & chnd.Value
                    Else
                        str = str & chnd.Value
                    End If
                End If
            Next
        End If
        Return str

    End Function
    Public Shared Function GetChildNodeText(ByRef e As XmlElement, ByVal strChildName As String) As String
        Dim nd As XmlNode
        nd = e.SelectSingleNode(strChildName)
        If Not nd Is Nothing Then
            Return GetNodeText(nd)
        End If
        Return ""
    End Function
    Public Shared Function GetRootNode(ByRef doc As XmlDocument) As XmlNode
        Dim nd As XmlNode

        If doc Is Nothing Then MyFunctions.RaiseError("GetRootNode", "xml doc must be instantiated")
        nd = doc.FirstChild
        ' Skips leading nodes such as the XML declaration and comments until the first element,
        ' which is the document element.
        Do While Not nd Is Nothing
            If nd.NodeType = XmlNodeType.Element Then
                GetRootNode = nd
                Exit Function
            End If
            nd = nd.NextSibling
        Loop
        MyFunctions.RaiseError("GetRootNode", "Unable to find root node")
        Return Nothing
    End Function
    Public Shared Function LoadXmlDoc(ByVal strXml As String, ByRef doc As XmlDocument, Optional ByVal fIsXmlFile As Boolean = False) As Boolean
        doc = New XmlDocument
        ' With no resolver set, external DTDs and entities referenced by the input are not
        ' fetched.
        doc.XmlResolver = Nothing
        On Error Resume Next
        ' When fIsXmlFile is True, strXml is treated as a file path or URL to load rather than as
        ' markup.
        If Not fIsXmlFile Then
            doc.LoadXml(strXml)
        Else
            doc.Load(strXml)
        End If
        If Err.Number Then
            ' The ByRef doc is replaced on every call, and it is set to Nothing when parsing
            ' fails.
            doc = Nothing
            Return False
        End If
        On Error GoTo 0
        Return True
    End Function
    Public Shared Function GetDocXml(ByRef doc As XmlDocument) As String
        If doc Is Nothing Then Return ""
        Return doc.OuterXml
    End Function
    Public Shared Function FormatXml(ByVal strXml As String) As String
        Dim doc As XmlDocument = Nothing
        Dim sb As System.Text.StringBuilder
        Dim sw As System.IO.StringWriter
        Dim xtw As Xml.XmlTextWriter
        Dim str As String
        If strXml = "" Then Return ""

        If Not LoadXmlDoc(strXml, doc) Then
            Return ""
        End If

        Try
            sb = New System.Text.StringBuilder
            sw = New System.IO.StringWriter(sb)
            xtw = New Xml.XmlTextWriter(sw)
            ' Indented formatting writes each element on its own line. The function returns "" for
            ' empty input, unparseable XML or a failure while writing.
            xtw.Formatting = Xml.Formatting.Indented
            doc.WriteTo(xtw)
            xtw.Close()
            sw.Close()
            doc = Nothing
            str = sb.ToString
        Catch ex As Exception
            doc = Nothing
            str = ""
        End Try
        Return str
    End Function
End Class
