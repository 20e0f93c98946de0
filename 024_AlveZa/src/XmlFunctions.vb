Imports System.Xml

' The XML helper that CConfig.SaveVelocityDbConfig calls beside the shared MyXmlFunctions.
Partial Friend Class MyXmlFunctions
    Public Shared Sub RemoveAttribute(ByVal nd As XmlNode, ByVal strName As String)
        If nd IsNot Nothing AndAlso nd.Attributes IsNot Nothing AndAlso nd.Attributes(strName) IsNot Nothing Then
            nd.Attributes.Remove(nd.Attributes(strName))
        End If
    End Sub
End Class
