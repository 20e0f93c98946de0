''' <summary>
''' Holds the connection settings for a NORNETRO reader and the optional XML server it forwards to,
''' and builds a one-line status text from them. CReaderData owns at most one CXmlServer. When that
''' server is Nothing, XML forwarding is treated as not set up, and GetStatString reports it as NOT
''' CONFIGURED. Both classes expose public fields and offer MakeCopy to produce independent
''' duplicates.
''' </summary>
Friend Class CRUUFuncs
    Public Class CXmlServer
        Public m_strXmlIP As String = ""
        ''' <summary>
        ''' The value -1 marks a port that has not been supplied, but the constructor always
        ''' overwrites it.
        ''' </summary>
        Public m_intXmlPort As Integer = -1
        Public Sub New(strXmlIP As String, intXmlPort As Integer)
            m_strXmlIP = strXmlIP
            m_intXmlPort = intXmlPort
        End Sub
        Public Function MakeCopy() As CXmlServer
            Return New CXmlServer(m_strXmlIP, m_intXmlPort)
        End Function
    End Class

    Public Class CReaderData
        Public m_strIP As String = ""
        Public m_intPort As Integer = -1
        Public m_fCheckOcsp As Boolean = True
        Public m_fSend1938 As Boolean = True
        Public m_intTimeZoneOffset As Integer = 0
        Public m_objXmlServer As CXmlServer = Nothing
        Public m_strReaderName As String = ""

        ''' <summary>
        ''' The nested CXmlServer is duplicated through its own MakeCopy, so the copy never shares
        ''' that object with the source. A missing server stays Nothing in the copy.
        ''' </summary>
        Public Function MakeCopy() As CReaderData
            Dim objXmlServer As CXmlServer = Nothing
            If m_objXmlServer IsNot Nothing Then objXmlServer = m_objXmlServer.MakeCopy()
            Return New CReaderData(m_strIP, m_intPort, m_fCheckOcsp, m_fSend1938, m_intTimeZoneOffset, objXmlServer, m_strReaderName)
        End Function

        Public Sub New(strIP As String, intPort As Integer, fCheckOcsp As Boolean, fSend1938 As Boolean, intTimeZoneOffset As Integer, Optional objXmlServer As CXmlServer = Nothing, Optional strReaderName As String = "")
            m_strIP = strIP
            m_intPort = intPort
            m_objXmlServer = objXmlServer
            m_fCheckOcsp = fCheckOcsp
            m_fSend1938 = fSend1938
            m_intTimeZoneOffset = intTimeZoneOffset
            m_strReaderName = strReaderName
        End Sub


        Public Function GetStatString() As String
            Dim strOcsp As String
            If m_fCheckOcsp Then strOcsp = "ON" Else strOcsp = "OFF"

            Dim strXmlStatString As String
            If m_objXmlServer Is Nothing Then
                strXmlStatString = "NOT CONFIGURED"
            Else
                strXmlStatString = "Set for IP=" & m_objXmlServer.m_strXmlIP & ", Port=" & m_objXmlServer.m_intXmlPort
            End If

            Dim strOptional As String = ""
            ' The Send1938 note only appears in the text when OCSP checking is off. With OCSP on,
            ' the note is left out even if the flag is True.
            If m_fCheckOcsp = False AndAlso m_fSend1938 Then
                strOptional = ", Send 1938 Optional data flags is TRUE"
            End If
            Return "NORNETRO Reader: IP=" & m_strIP & ", Port=" & m_intPort & ", TimezoneOffset=" & m_intTimeZoneOffset & ", OCSP Checking is: " & strOcsp & strOptional & "; XML Server Forwarding is: " & strXmlStatString
        End Function

    End Class

End Class
