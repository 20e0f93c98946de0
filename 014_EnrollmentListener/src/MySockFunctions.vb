' Resolves host names or dotted addresses to IP addresses and sends a text request over TCP,
' optionally waiting for a reply. SendXmlMsg resolves the target through GetHostEntry, appends a
' Chr(1) terminator to the request, writes it, and then passes the open stream to
' GetServerResponse. GetServerResponse reads until CheckEndOfMessage finds the same terminator or
' the ten-second idle limit passes. The lookup functions report resolution failures through
' RaiseError, while SendXmlMsg turns each failure into a False result with text in strError.
' IsIPAddress is the shared test for a four-part dotted value used by both lookups.
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module MySockFunctions
    ''' <summary>
    ''' Returns the parsed address directly when the input both looks dotted and parses as an IP,
    ''' otherwise resolves it through DNS. If the input still looks dotted after the lookup, the
    ''' resolved list must contain an entry whose text equals the input exactly. For a host name,
    ''' the first resolved address is returned.
    ''' </summary>
    Public Function GetIP(ByVal strIP As String) As System.Net.IPAddress

        Dim strMsg As String
        Dim ipHE As System.Net.IPHostEntry
        Dim fIsIP As Boolean
        Dim intIP As Integer
        Dim sb As System.Text.StringBuilder
        Dim ipParsed As System.Net.IPAddress = Nothing

        'A value given as an IP address is returned without a lookup
        If IsIPAddress(strIP) AndAlso System.Net.IPAddress.TryParse(strIP, ipParsed) Then
            Return ipParsed
        End If

        ' Lookup errors are trapped and turned into a message, so the failure is reported through
        ' RaiseError under the name GetIP rather than as a raw exception.
        strMsg = ""
        On Error Resume Next
        ipHE = System.Net.Dns.GetHostEntry(strIP)
        If Err.Number Then
            strMsg = "GetHostEntry failed: #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        'Determine if the passed value is an IP
        fIsIP = False
        If IsIPAddress(strIP) Then fIsIP = True

        If strMsg <> "" Then
            RaiseError("GetIP", "GetHostEntry() failed: " & strMsg)
        End If

        If fIsIP Then
            sb = New System.Text.StringBuilder

            'Validate whether the passed value is found in the IP address list
            For intIP = 0 To ipHE.AddressList.Length() - 1
                If intIP > 0 Then sb.Append(",")
                sb.Append(ipHE.AddressList(intIP).ToString())
                If ipHE.AddressList(intIP).ToString() = strIP Then
                    sb = Nothing
                    Return ipHE.AddressList(intIP)
                End If
            Next
            RaiseError("GetIP", "IP Address not found that matches '" & strIP & "'; the found addresses were: " & sb.ToString())
            sb = Nothing
        Else
            Return ipHE.AddressList(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves through DNS with no dotted-address check and returns the first entry of the address
    ''' list.
    ''' </summary>
    Public Function OLD_GetIP(ByVal strIP As String) As System.Net.IPAddress
        Dim strMsg As String
        Dim ipHE As System.Net.IPHostEntry

        strMsg = ""
        On Error Resume Next
        ipHE = System.Net.Dns.GetHostEntry(strIP)
        If Err.Number Then
            strMsg = "GetHostEntry failed: #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If strMsg <> "" Then
            RaiseError("GetIP", "GetHostEntry() failed: " & strMsg)
        End If

        Return ipHE.AddressList(0)

    End Function

    Private Function IsIPAddress(ByVal strValue As String) As Boolean
        Dim strParts As Object
        Dim intPart As Integer

        If strValue <> "" Then
            strParts = Split(strValue, ".")
            If (UBound(strParts) = 3) _
                AndAlso (GetInt(strParts(0), intPart) And GetInt(strParts(1), intPart) And GetInt(strParts(2), intPart) And GetInt(strParts(3), intPart)) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the first resolved address as text, and returns the host name that DNS reports
    ''' through strHostName. A dotted input comes back unchanged with strHostName left empty, and an
    ''' empty address list yields an empty string.
    ''' </summary>
    Public Function GetHostEntry(ByVal strUrl As String, Optional ByRef strHostName As String = "") As String
        Dim ipHE As System.Net.IPHostEntry
        Dim ipAddr As System.Net.IPAddress
        Dim strMsg As String

        strHostName = ""

        'If its already an IP address, just return it
        If IsIPAddress(strUrl) Then
            Return strUrl
        End If

        'Remove http:// if its at the beginning of the string
        If InStr(strUrl, "http://", CompareMethod.Text) = 1 Then
            strUrl = Right(strUrl, Len(strUrl) - 7)
        End If

        strMsg = ""
        On Error Resume Next
        ipHE = System.Net.Dns.GetHostEntry(strUrl)
        If Err.Number Then
            strMsg = "GetHostEntry failed; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If strMsg <> "" Then
            RaiseError("GetHostEntry", strMsg)
        End If

        strHostName = ipHE.HostName
        For Each ipAddr In ipHE.AddressList
            Return ipAddr.ToString()
        Next

        Return ""
    End Function


    ''' <summary>
    ''' Returns True when the request was written and, if fWaitForResponse is set, a terminated
    ''' reply was read. All ByRef outputs are reset first, so a False result is explained by
    ''' strError. fMessageSent separates failures before the write from failures while waiting, and
    ''' fConnectionRefused flags a refused connection. strRequest is ByRef, so the caller's string
    ''' keeps the added terminator.
    ''' </summary>
    Public Function SendXmlMsg(ByVal strXmlIP As String, ByVal intXmlPort As Integer, ByRef strRequest As String, ByRef strResponse As String, ByRef fMessageSent As Boolean, ByRef strError As String, Optional ByRef fConnectionRefused As Boolean = False, Optional fWaitForResponse As Boolean = True) As Boolean

        Dim strIP As String
        Dim strHostName As String
        Dim bytMsg() As Byte
        Dim cl As System.Net.Sockets.TcpClient
        Dim ns As System.Net.Sockets.NetworkStream

        strError = ""
        strResponse = ""
        fConnectionRefused = False
        fMessageSent = False

        strHostName = ""
        On Error Resume Next
        strIP = GetHostEntry(strXmlIP, strHostName)
        If Err.Number Then
            strError = "GetHostEntry failed: #" & Err.Number & ", " & Err.Description
            Return False
        End If
        ' An empty result means the lookup returned no addresses, so there is nothing to connect
        ' to.
        If strIP = "" Then
            strError = "GetHostEntry did not return a valid IP"
            Return False
        End If
        On Error GoTo 0

        ' Chr(1) marks the end of the message, and the reply is read until the same marker
        ' appears.
        strRequest = strRequest & Chr(1)
        ' The request is encoded with the system default encoding, while GetServerResponse decodes
        ' the reply as ASCII.
        bytMsg = System.Text.Encoding.Default().GetBytes(strRequest)

        On Error Resume Next
        cl = New TcpClient(strIP, intXmlPort)
        If Err.Number Then
            ' The SocketException carries the socket error code, which is preferred over
            ' Err.Number in the message. Code 10061 is treated as a refused connection, so callers
            ' can tell it apart from other connect failures.
            Dim sockEx As SocketException = TryCast(Err.GetException(), SocketException)
            strError = "Unable to connect to ip: '" & strIP & "' and port: '" & intXmlPort & "'; #" & If(sockEx Is Nothing, Err.Number, sockEx.ErrorCode) & ", " & Err.Description
            If sockEx IsNot Nothing AndAlso sockEx.ErrorCode = 10061 Then
                fConnectionRefused = True
            End If
            Return False
        End If
        On Error GoTo 0

        On Error Resume Next
        cl.GetStream().Write(bytMsg, 0, bytMsg.Length)
        If Err.Number Then
            strError = "Error returned by GetStream().Write; #" & Err.Number & ", " & Err.Description
            cl.Close()
            Return False
        End If
        On Error GoTo 0

        fMessageSent = True

        ' Without a wait, the socket is closed as soon as the bytes are written and the call
        ' counts as a success.
        If Not fWaitForResponse Then
            cl.Close()
            Return True
        End If

        On Error Resume Next
        ns = cl.GetStream()
        If Err.Number Then
            strError = "Error returned by GetStream(); #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If strError = "" Then
            If Not ns.CanRead Then
                strError = "Unable to read from socket"
            End If
        End If
        If strError <> "" Then
            ns.Close()
            cl.Close()
            Return False
        End If

        ' GetServerResponse fills strResponse without the terminator, or sets strError on a read
        ' error or timeout. Both streams are closed afterwards in either case.
        GetServerResponse(ns, strResponse, strError)

        ns.Close()
        cl.Close()
        If strError <> "" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads until the accumulated ASCII text contains Chr(1), then returns the text before it. The
    ''' inner loop drains whatever is immediately available, and the outer loop then checks for the
    ''' terminator. Any new data without a terminator restarts the idle clock held in dt.
    ''' </summary>
    Private Sub GetServerResponse(ByRef ns As NetworkStream, ByRef strResponse As String, ByRef strError As String)
        'Read all the data available
        Dim fDataAvailable As Boolean
        Dim fError As Boolean
        Dim strHoldError As String
        Dim dt As Date
        Dim lngLastLen As Long
        ' bytData(2048) declares 2049 bytes, which is the most one Read call can return.
        Dim bytData(2048) As Byte
        Dim sb As System.Text.StringBuilder
        Dim lngRead As Long
        Dim lngTimeout As Long
        Dim lngEndIndex As Long

        strError = ""
        strResponse = ""
        strHoldError = ""
        dt = Now()

        'To loop through and append stream information to this variable
        sb = New System.Text.StringBuilder
        lngRead = 0
        lngTimeout = 10
        ' 10 seconds becomes 10000 ms, so a Read that blocks longer raises an error and ends the
        ' call through the Err branch.
        ns.ReadTimeout = CInt(lngTimeout * 1000)
        fError = False
        Do

            lngLastLen = sb.ToString().Length
            Do
                On Error Resume Next
                lngRead = ns.Read(bytData, 0, bytData.Length)
                If Err.Number Then
                    strError = "Error reading from stream: #" & Err.Number & ", " & Err.Description
                    Return
                End If
                On Error GoTo 0
                If lngRead > 0 Then
                    sb.Append(System.Text.Encoding.ASCII.GetString(bytData, 0, lngRead))
                End If

                On Error Resume Next
                fDataAvailable = ns.DataAvailable
                If Err.Number Then
                    fError = True
                    strHoldError = "#" & Err.Number & ", " & Err.Description
                End If
                On Error GoTo 0

                If fError Then Exit Do
            Loop While fDataAvailable

            If fError Then
                strError = "Error returned from NetworkStream.DataAvailable call: " & strHoldError
                Exit Do
            End If

            ' Only rounds that added text are checked, by comparing the current length with the
            ' length saved before this round of reads.
            If sb.ToString().Length() > lngLastLen Then
                If CheckEndOfMessage(sb.ToString(), lngEndIndex) Then
                    strResponse = sb.ToString().Substring(0, lngEndIndex)
                    Exit Do
                Else
                    dt = Now()
                End If
            Else
                ' With no new data, the loop waits 100 ms. It gives up once more than 10 whole
                ' seconds, as counted by DateDiff in seconds, have passed since the text last
                ' grew.
                Thread.Sleep(100)
                If DateDiff(DateInterval.Second, dt, Now()) > lngTimeout Then
                    strError = "Message timeout: more than " & lngTimeout & " seconds have elapsed since data was received"
                    Exit Do
                End If
            End If
        Loop

    End Sub

    ''' <summary>
    ''' InStr is 1-based, so subtracting one gives the count of characters before the marker, which
    ''' Substring uses as a length. For 'OK' followed by Chr(1), InStr returns 3 and lngEndIndex
    ''' becomes 2, which yields 'OK'. With no marker, the function returns False and lngEndIndex
    ''' stays 0.
    ''' </summary>
    Private Function CheckEndOfMessage(ByVal strMsg As String, ByRef lngEndIndex As Long) As Boolean
        lngEndIndex = InStr(strMsg, Chr(1))
        If lngEndIndex > 0 Then
            lngEndIndex = lngEndIndex - 1
            Return True
        Else
            Return False
        End If
    End Function


End Module
