' Keeps program-wide state in public module fields that any code can read or change without
' qualification, plus a small XML attribute helper.
Option Strict Off
Option Explicit On
Imports System.Reflection

Module MainModule

    Public rgpcaEnrollmentDefinitions As EnrollmentDefinitions
    Public rgpcaNornetroDefinitions As NornetroUpdateDefinitions
    Public rgpcaTouchSecureDefinitions As TouchSecureUpdateDefinitions
    Public Fig As Boolean
    Public s_domain As String
    Public servername As String
    Public First_time As Boolean
    Public helppage As String

    Public Const strEMPTY As String = ""
    Public Const ERROR_SUCCESS As Integer = 0

    ''' <summary>Removes the named attribute from nd, if it has one.</summary>
    Public Sub RemoveAttribute(ByVal nd As System.Xml.XmlNode, ByVal strName As String)
        ' AndAlso stops at the first Nothing, so a null node or one without attributes is left
        ' untouched.
        If nd IsNot Nothing AndAlso nd.Attributes IsNot Nothing AndAlso nd.Attributes(strName) IsNot Nothing Then
            nd.Attributes.Remove(nd.Attributes(strName))
        End If
    End Sub
End Module
