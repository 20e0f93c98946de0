' Validates a certificate byte array by passing it to a late-bound COM component created from a
' ProgID, then copies the component's name, message and message-type outputs into the caller's
' strings. A creation failure, an exception from the call or a non-empty error string from the
' component returns False with strError set.
Imports CertValidator.MyFunctions

Public Class CCorestreetValidator

    Public Shared Function CheckCert(bCert() As Byte, ByRef strCertName As String, ByRef strCertMsg As String, ByRef strCertMsgType As String, ByRef strError As String) As Boolean
        Dim objVal As Object = Nothing
        Dim objCert As Object = bCert
        Dim strCorestreetName As Object = Nothing
        Dim CorestreetError As Object = Nothing
        Dim XMsg As Object = Nothing
        Dim XType As Object = Nothing

        ' All outputs are cleared first, so on every False return they are empty and only strError
        ' carries text.
        strCertName = ""
        strCertMsg = ""
        strCertMsgType = ""
        strError = ""

        If bCert Is Nothing Then
            strError = "cert data is NULL"
            Return False
        End If

        If Not MyCreateObject("PSGCorestreet.Cert", objVal, strError) Then
            Return False
        End If

        Try
            objVal.CheckCert(objCert, strCorestreetName, XMsg, XType, CorestreetError)
        Catch ex As Exception
            strError = "CheckCert exception: " & ex.Message
            objVal = Nothing
            Return False
        End Try
        objVal = Nothing

        If CorestreetError <> "" Then
            strError = "CheckCert failed with error: " & CorestreetError
            Return False
        Else
            strCertName = strCorestreetName
            strCertMsg = XMsg
            strCertMsgType = XType
            Return True
        End If

    End Function

End Class
