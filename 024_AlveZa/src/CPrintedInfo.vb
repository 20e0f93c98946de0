' Holds the printed text fields of a card, read from a 'printedInfo' XML element. LoadFromXml is
' the only method that fills them.
Imports System.Xml


Friend Class CPrintedInfo
    Public m_strName As String = ""
    Public m_strAffiliationLine1 As String = ""
    Public m_strAffiliationLine2 As String = ""
    Public m_strExpirationDate As String = ""
    Public m_strAgencyCardSerialNumber As String = ""
    Public m_strIssuerId As String = ""

    Private Sub InitVars()
        m_strName = ""
        m_strAffiliationLine1 = ""
        m_strAffiliationLine2 = ""
        m_strExpirationDate = ""
        m_strAgencyCardSerialNumber = ""
        m_strIssuerId = ""
    End Sub

    ''' <summary>
    ''' Resets every field first, so values from an earlier call never survive a new load. ndInfo
    ''' passes the found 'printedInfo' node back to the caller, or Nothing when it is absent. Only
    ''' element children are read: unknown names are ignored, and a repeated name keeps its last
    ''' value. Values are trimmed, and only 'name' is required. For example,
    ''' &lt;printedInfo&gt;&lt;name&gt;  X  &lt;/name&gt;&lt;/printedInfo&gt; sets m_strName to "X",
    ''' leaves the other fields empty and returns True.
    ''' </summary>
    Public Function LoadFromXml(ByVal ndRoot As XmlNode, ByRef ndInfo As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Call InitVars()

        ndInfo = ndRoot.SelectSingleNode("printedInfo")
        If ndInfo Is Nothing Then
            strError = "'printedInfo' not found"
            Return False
        End If

        For Each ndChild As XmlNode In ndInfo.ChildNodes
            If ndChild.NodeType = XmlNodeType.Element Then
                Select Case ndChild.Name
                    Case "name"
                        m_strName = Trim(ndChild.InnerText)
                    Case "affiliationLine1"
                        m_strAffiliationLine1 = Trim(ndChild.InnerText)
                    Case "affiliationLine2"
                        m_strAffiliationLine2 = Trim(ndChild.InnerText)
                    Case "expirationDate"
                        m_strExpirationDate = Trim(ndChild.InnerText)
                    Case "agencyCardSerialNumber"
                        m_strAgencyCardSerialNumber = Trim(ndChild.InnerText)
                    Case "issuerId"
                        m_strIssuerId = Trim(ndChild.InnerText)
                End Select
            End If
        Next

        If m_strName = "" Then
            strError = "'name' not found"
            Return False
        End If

        Return True
    End Function
End Class
