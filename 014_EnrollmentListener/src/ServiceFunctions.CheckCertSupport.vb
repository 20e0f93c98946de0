' Helpers for a checkCert exchange with a TCP client and for enrollment responses. An incoming XML
' command whose root carries name="checkCert" has its Base64 text decoded into certificate bytes.
' A certificate message type is turned into a "result" element with a status attribute, and that
' element is written to the client with a Chr(1) terminator, with send failures logged. Private
' helpers decode Base64 certificate and image strings from person info into byte arrays and a
' Bitmap, and forward enrollment responses to m_objListener. The Boolean helpers report failure
' through a False return plus a ByRef error message.
Option Explicit On

Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Xml

Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Crypto.Encodings
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Numerics
Imports System.Drawing.Imaging
Imports System.Net.Sockets

Partial Friend Class ServiceFunctions

#Region " Send Command Results to UI Functions"

    ''' <summary>
    ''' A send failure is only logged through WriteThreadError with a new StringBuilder, and the
    ''' caller gets no result. By then SendXmlClientMessage has already closed the client.
    ''' </summary>
    Public Sub SendCheckCertCommandResult(sckClient As TcpClient, ndResult As XmlNode, strClientInfo As String)

        Dim strError As String = ""
        If Not SendXmlClientMessage(sckClient, ndResult, strError) Then
            Dim sbdError As New StringBuilder
            WriteThreadError(sbdError, "SendXmlClientMessage failed: " & strError, strClientInfo)
        End If

    End Sub

#End Region

#Region " Support CheckCert Command Functions"

    ''' <summary>
    ''' Reads the root node and requires its name attribute to match "checkcert" case-insensitively,
    ''' so "CheckCert" passes through LCase. It then decodes the root's text as Base64. On every
    ''' False path bCert is left as Nothing, because the decode only assigns it on success.
    ''' </summary>
    Public Function GetCheckCertCommandCert(doc As XmlDocument, ByRef bCert() As Byte, ByRef strError As String) As Boolean

        strError = ""
        bCert = Nothing

        Dim nd As XmlNode
        Dim strName As String

        'get the root node
        nd = MyXmlFunctions.GetRootNode(doc, False)
        If nd Is Nothing Then
            strError = "unable to get root node"
            Return False
        End If

        'get the 'name' attribute value
        strName = ""
        MyXmlFunctions.GetAttributeValue(nd, "name", strName, False)
        ' A missing attribute and an empty one are treated the same, since strName is preset to ""
        ' before the lookup.
        If strName = "" Then
            strError = "'name' attribute not found in xml node '" & nd.Name & "'"
            Return False
        End If

        'validate the 'name' value
        If LCase(strName) <> "checkcert" Then
            strError = "unrecognized name value found: '" & strName & "'; 'checkCert' expected"
            Return False
        End If

        'get the cert value
        If nd.InnerText = "" Then
            strError = "no cert data found"
            Return False
        Else
            Try
                ' InnerText joins the text of all descendants, so text nested in child elements is
                ' decoded too. Malformed Base64 throws, and the Catch turns that into an error
                ' message.
                bCert = Convert.FromBase64String(nd.InnerText)
            Catch ex As Exception
                strError = "Exception loading binary cert data: " & ex.Message
                Return False
            End Try
            If bCert Is Nothing Then
                strError = "Unexpected error; loaded cert data is null"
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds a detached "result" element in a new XmlDocument. mtCertError and mtUNDEFINED both
    ''' map to "fail". Any enum value not listed leaves strStatus as "", so the attribute is still
    ''' written but empty. The message goes in as text, so markup characters are escaped in
    ''' OuterXml.
    ''' </summary>
    Public Function GetCheckCertCommandResult(eMessageType As CCertFunctions.enCertMessageType, strMessage As String) As XmlNode

        Dim xmlDoc As New XmlDocument
        Dim nd As XmlNode = xmlDoc.CreateElement("result")
        Dim strStatus As String

        strStatus = ""
        Select Case eMessageType
            Case CCertFunctions.enCertMessageType.mtCertError
                strStatus = "fail"

            Case CCertFunctions.enCertMessageType.mtInvalidCert
                strStatus = "invalid"

            Case CCertFunctions.enCertMessageType.mtValidCert
                strStatus = "valid"

            Case CCertFunctions.enCertMessageType.mtUNDEFINED
                strStatus = "fail"

            Case CCertFunctions.enCertMessageType.mtCertWarning
                strStatus = "warning"

        End Select
        MyXmlFunctions.SaveAttr(nd, "certMessageType", strStatus)
        nd.InnerText = strMessage

        Return nd

    End Function

    Public Function SendXmlClientMessage(sckClient As TcpClient, ndMessage As XmlNode, ByRef strError As String) As Boolean

        Dim strMessage As String

        strError = ""

        If ndMessage Is Nothing Then
            strError = "message xml data is NULL"
            Return False
        End If

        ' Chr(1) marks the end of each message so the receiver can split the stream. The bytes
        ' depend on Encoding.Default, so the receiver must decode with the same encoding for any
        ' non-ASCII text.
        strMessage = ndMessage.OuterXml & Chr(1)
        Dim bMessage() As Byte = System.Text.Encoding.Default.GetBytes(strMessage)

        ' Err is checked after the write. A null client or a stream error both land there and the
        ' client is closed, so the caller must not reuse the socket after a False return.
        On Error Resume Next
        sckClient.GetStream.Write(bMessage, 0, bMessage.Length)
        If Err.Number <> 0 Then
            strError = "Error returned by GetStream().Write; #" & CStr(Err.Number) & ", " & Err.Description
            sckClient.Close()
            Return False
        End If
        On Error GoTo 0

        Return True

    End Function

    ''' <summary>
    ''' Suppressing errors means a failure in ns.Close does not stop sckClient.Close from running.
    ''' </summary>
    Private Sub CloseXmlClientSocket(ns As NetworkStream, sckClient As TcpClient)

        'close the stream and the client
        On Error Resume Next
        ns.Close()
        sckClient.Close()
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Returns False only if SendEnrollmentResponse throws. Note that the listener receives
    ''' fEnrolled before the two certificate statuses, which differs from this method's parameter
    ''' order.
    ''' </summary>
    Private Function SendEnrollmentForUIResponse(intClientId As Integer, objPerson As EnrollListener.IPersonInfo, ePivCertStatus As EnrollListener.CertificateStatus, eCardCertStatus As EnrollListener.CertificateStatus, fEnrolled As Boolean, strMsg As String, ByRef strError As String) As Boolean

        strError = ""

        Dim fSuccess As Boolean = True

        Try
            m_objListener.SendEnrollmentResponse(intClientId, objPerson, fEnrolled, ePivCertStatus, eCardCertStatus, strMsg)
        Catch ex As Exception
            strError = "SendEnrollmentResponse exception: " & ex.Message
            fSuccess = False
        End Try

        Return fSuccess

    End Function

    ''' <summary>
    ''' Each certificate is decoded only when its string is non-empty, and success needs at least
    ''' one of them. For example, a PIV certificate with a blank card certificate returns True with
    ''' bCardCert left as Nothing. Malformed Base64 in the card string returns False even though
    ''' bPivCert may already be filled.
    ''' </summary>
    Private Function GetAuthCertsFromPerson(objPerson As EnrollListener.IPersonInfo, ByRef bPivCert() As Byte, ByRef bCardCert() As Byte, ByRef strError As String) As Boolean

        strError = ""

        If objPerson Is Nothing Then
            strError = "IPersonInfo data is NULL"
            Return False
        End If

        bPivCert = Nothing
        bCardCert = Nothing

        If objPerson.PIVAuthCertificate <> "" Then
            Try
                bPivCert = Convert.FromBase64String(objPerson.PIVAuthCertificate)
            Catch ex As Exception
                strError = "Exception converting Base64Certificate to binary data for PIV cert: " & ex.Message
                Return False
            End Try
        End If

        If objPerson.CardAuthCertificate <> "" Then
            Try
                bCardCert = Convert.FromBase64String(objPerson.CardAuthCertificate)
            Catch ex As Exception
                strError = "Exception converting Base64Certificate to binary data for CARD cert: " & ex.Message
                Return False
            End Try
        End If

        If bPivCert Is Nothing And bCardCert Is Nothing Then
            strError = "PIV cert data and Card cert data are both NULL"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' fNoImage is True only when the image string is blank, which lets callers tell a missing
    ''' photo apart from a corrupt one. bmpImage receives the decoded picture for callers that pass
    ''' it.
    ''' </summary>
    Private Function GetPersonImageFromPerson(objPerson As EnrollListener.IPersonInfo, ByRef fNoImage As Boolean, ByRef bImage() As Byte, ByRef strError As String, Optional ByRef bmpImage As Bitmap = Nothing) As Boolean

        Dim msIn As MemoryStream

        strError = ""
        fNoImage = False
        bImage = Nothing
        bmpImage = Nothing

        If objPerson Is Nothing Then
            strError = "IPersonInfo data is NULL"
            Return False
        End If
        If objPerson.PersonImage = "" Then
            strError = "PersonImage data is blank"
            fNoImage = True
            Return False
        End If

        Try
            bImage = Convert.FromBase64String(objPerson.PersonImage)
        Catch ex As Exception
            strError = "Exception converting Base64 encoded PersonImage string to binary data: " & ex.Message
            Return False
        End Try
        If bImage Is Nothing Then
            strError = "NULL image data returned from Base64 encoded PersonImage string"
            Return False
        End If

        ' The MemoryStream is left open because a Bitmap built from a stream needs that stream for
        ' the image's lifetime.
        msIn = New MemoryStream(bImage)
        Try
            bmpImage = New Bitmap(msIn)
        Catch ex As Exception
            strError = "Exception loading PersonImage bitmap from binary data: " & ex.Message
            Return False
        End Try

        Return True

    End Function

#End Region

End Class
