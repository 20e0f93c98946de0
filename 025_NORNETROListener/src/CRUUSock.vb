' Sends one NORNETRO message to a reader over a short-lived TCP connection and reads back one
' framed reply. SendNORNETROMsg resolves the host, connects, writes the request and hands the
' stream to GetServerResponse. GetServerResponse accumulates chunks and asks
' CheckEndOfNORNETROMessage after each one whether a whole frame has arrived. A frame is a 12-byte
' header (head check, message number and data length, four bytes each), then the data, then a
' 4-byte foot check. Each failure is reported through strError and a False result rather than by
' throwing.
Imports System.Net.Sockets
Imports System.Threading
Friend Class CRUUSock
    ''' <summary>
    ''' Returns True only when a complete frame was received and strError is empty. On failure, the
    ''' split-out frame parts may be Nothing.
    ''' </summary>
    Public Shared Function SendNORNETROMsg(strReaderIP As String, intReaderPort As Integer, ByRef bMsg As Byte(), ByRef bHeadChk As Byte(), ByRef bMessageNum As Byte(), ByRef bDataLen As Byte(), ByRef bData As Byte(), ByRef bFootChk As Byte(), ByRef strError As String, Optional ByRef fConnectionRefused As Boolean = False, Optional ByRef bEntireResponse As Byte() = Nothing) As Boolean
        ' All outputs are cleared first, so an early return never leaves values from an earlier
        ' call.
        strError = ""
        bHeadChk = Nothing
        bMessageNum = Nothing
        bDataLen = Nothing
        bData = Nothing
        bFootChk = Nothing
        bEntireResponse = Nothing
        fConnectionRefused = False

        Dim strIP As String = ""
        Dim strTmp As String
        Dim tcp As TcpClient
        Dim strHostName As String
        Dim network As NetworkStream

        On Error Resume Next
        ' The resolved host text, not strReaderIP itself, is what the connection uses. An empty
        ' result is treated as a failure, just like an exception.
        strTmp = MySockFunctions.GetHostEntry(strReaderIP, strIP)
        If Err.Number <> 0 Then
            strError = "GetHostEntry failed: #" & Err.Number & ", " & Err.Description
            strTmp = ""
            strIP = ""
            Return False
        End If

        If strTmp = "" Then
            strError = "GetHostEntry did not return a valid IP"
            strTmp = ""
            strIP = ""
            Return False
        End If
        On Error GoTo 0

        strHostName = strTmp
        strTmp = ""
        strIP = ""

        On Error Resume Next
        tcp = New TcpClient(strHostName, intReaderPort)
        If Err.Number <> 0 Then
            Dim sockEx As SocketException = TryCast(Err.GetException(), SocketException)
            strError = "Unable to connect to ip: '" & strHostName & "' and port: '" & intReaderPort & "'; #" & If(sockEx Is Nothing, Err.Number, sockEx.ErrorCode) & ", " & Err.Description
            ' The code treats socket error 10061 as a refused connection and raises
            ' fConnectionRefused, so a caller can tell that case apart from other connect
            ' failures.
            If sockEx IsNot Nothing AndAlso sockEx.ErrorCode = 10061 Then
                fConnectionRefused = True
            End If
            Return False
        End If
        On Error GoTo 0

        Thread.Sleep(1000)

        On Error Resume Next
        ' The whole request buffer is written in one call before any reply is read.
        tcp.GetStream().Write(bMsg, 0, bMsg.Length)
        If Err.Number <> 0 Then
            strError = "Error returned by GetStream().Write; #" & Err.Number & ", " & Err.Description
            tcp.Close()
            network = Nothing
            Return False
        End If
        On Error GoTo 0

        On Error Resume Next
        network = tcp.GetStream
        If Err.Number <> 0 Then
            strError = "Error returned by GetStream(); #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If strError = "" Then
            If network.CanRead = False Then
                strError = "Unable to read from socket"
            End If
        End If

        If strError <> "" Then
            network.Close()
            network = Nothing
            tcp.Close()
            tcp = Nothing
            Return False
        End If

        ' GetServerResponse fills the frame parts and sets strError. The socket is closed
        ' afterwards whether or not it succeeded.
        GetServerResponse(network, bHeadChk, bMessageNum, bDataLen, bData, bFootChk, strError, bEntireResponse)

        network.Close()
        network = Nothing
        tcp.Close()
        tcp = Nothing

        If strError <> "" Then
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Polls the stream and collects chunks until CheckEndOfNORNETROMessage sees a whole frame. Gives up
    ''' when no data has arrived for more than 10 seconds.
    ''' </summary>
    Private Shared Sub GetServerResponse(ByRef ns As NetworkStream, ByRef bHeadChk As Byte(), ByRef bMessageNum As Byte(), ByRef bDataLen As Byte(), ByRef bData As Byte(), ByRef bFootChk As Byte(), ByRef strError As String, Optional ByRef bEntireResponse As Byte() = Nothing)
        strError = ""
        bHeadChk = Nothing
        bMessageNum = Nothing
        bDataLen = Nothing
        bData = Nothing
        bFootChk = Nothing
        bEntireResponse = Nothing

        Dim dt As Date = Now
        Dim nr As Boolean
        ' In VB the array bound is the upper index, so this buffer holds 2049 bytes per read.
        Dim ba(2048) As Byte
        Dim intReadCount As Long = 0
        Dim intFullLen As Long = 0
        Dim intLastFullLen As Long = 0
        Dim intMaxReadCycleSeconds As Long = 10
        Dim bAllData As Byte() = Nothing
        Dim fDataRead As Boolean

        Do
            fDataRead = False
            On Error Resume Next
            nr = ns.DataAvailable
            If Err.Number <> 0 Then
                strError = "Error, NetworkStream.DataAvailable call failed: #" & Err.Number & ", " & Err.Description
                Exit Do
            End If
            On Error GoTo 0
            If nr Then
                On Error Resume Next
                intReadCount = ns.Read(ba, 0, ba.Length)
                If Err.Number <> 0 Then
                    strError = "Error reading from stream: #" & Err.Number & ", " & Err.Description
                    Exit Do
                End If
                On Error GoTo 0
                If intReadCount > 0 Then

                    ' Each chunk is appended to bAllData. For example, with 30 bytes already held
                    ' and 20 bytes read, the array is resized to 50 and the new bytes go to
                    ' indexes 30 to 49.
                    intLastFullLen = 0
                    intFullLen = 0
                    If bAllData IsNot Nothing Then
                        intLastFullLen = bAllData.Length
                        intFullLen = bAllData.Length
                    End If
                    intFullLen = intFullLen + intReadCount
                    ReDim Preserve bAllData(intFullLen - 1)
                    For cnt = 0 To intReadCount - 1
                        bAllData(cnt + intLastFullLen) = ba(cnt)
                    Next
                    fDataRead = True
                End If
            End If
            If fDataRead Then
                ' CheckEndOfNORNETROMessage may trim bAllData in place to the exact frame length. Bytes
                ' after the frame are dropped from bEntireResponse.
                If CheckEndOfNORNETROMessage(bAllData, bHeadChk, bMessageNum, bDataLen, bData, bFootChk, strError) Then
                    bEntireResponse = bAllData
                    bAllData = Nothing
                    Exit Do
                End If
                ' A non-empty strError with a False result means the header is invalid, such as a
                ' negative length. Reading more data cannot fix that, so the loop stops.
                If strError <> "" Then
                    Exit Do
                End If
                ' The timeout clock restarts after every chunk, so only a silence ends the loop,
                ' not the total transfer time.
                dt = Now()
            Else
                Thread.Sleep(100)
                ' DateDiff counts whole-second boundaries. The loop therefore ends once that count
                ' exceeds 10, after polling every 100 ms.
                Dim intTmp As Integer = DateDiff(DateInterval.Second, dt, Now())
                If intTmp > intMaxReadCycleSeconds Then
                    strError = "Message timeout: more than " & intMaxReadCycleSeconds & " seconds have elapsed since data was received"
                    Exit Do
                End If
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Returns True when bMsg holds at least one full frame. In that case it splits the frame into
    ''' its parts and trims bMsg in place. A False result with an empty strError means the caller
    ''' should wait for more bytes.
    ''' </summary>
    Private Shared Function CheckEndOfNORNETROMessage(ByRef bMsg As Byte(), ByRef bHeadChk As Byte(), ByRef bMessageNum As Byte(), ByRef bDataLength As Byte(), ByRef bData As Byte(), ByRef bFootChk As Byte(), ByRef strError As String) As Boolean
        strError = ""
        bHeadChk = Nothing
        bMessageNum = Nothing
        bDataLength = Nothing
        bData = Nothing
        bFootChk = Nothing

        If bMsg Is Nothing Then
            Return False
        End If
        ' With fewer than 12 bytes the data length is still unknown, so the check ends without an
        ' error.
        If bMsg.Length < 12 Then
            Return False
        End If

        ReDim bHeadChk(3)
        ReDim bMessageNum(3)
        ReDim bDataLength(3)
        For cnt = 0 To 3
            bHeadChk(cnt) = bMsg(cnt)
        Next cnt
        For cnt = 4 To 7
            bMessageNum(cnt - 4) = bMsg(cnt)
        Next cnt
        For cnt = 8 To 11
            bDataLength(cnt - 8) = bMsg(cnt)
        Next cnt
        ' BitConverter reads these values in the machine's byte order. Only the data length is
        ' used in the checks below.
        Dim intHeadChk As Long = BitConverter.ToInt32(bMsg, 0)
        Dim intMsgNum As Long = BitConverter.ToInt32(bMsg, 4)
        Dim intDataLen As Long = BitConverter.ToInt32(bMsg, 8)
        If intDataLen < 0 Then
            strError = "invalid Datalen value: '" & intDataLen & "'"
            Return False
        End If

        ' The frame length is the data plus 16 bytes of header and footer. For example, a length
        ' of 20 gives 36 bytes: data at indexes 12 to 31 and the foot check at 32 to 35.
        Dim intMsgLen As Long = CLng(intDataLen) + 16
        If bMsg.Length < intMsgLen Then
            Return False
        ElseIf bMsg.Length > intMsgLen Then
            ' Because bMsg is ByRef, this trim also shortens the caller's buffer, which then
            ' becomes bEntireResponse.
            ReDim Preserve bMsg(intMsgLen - 1)
        End If

        ' A data length of zero leaves bData as Nothing. The footer then directly follows the
        ' header.
        If intDataLen > 0 Then
            ReDim bData(intDataLen - 1)
            Dim intDataEnd As Long
            intDataEnd = bMsg.Length - 4 - 1
            For cnt = 12 To intDataEnd
                bData(cnt - 12) = bMsg(cnt)
            Next
        End If

        ReDim bFootChk(3)
        Dim cntBfootChk As Integer = 0
        For cnt2 = bMsg.Length - 4 To bMsg.Length - 1
            bFootChk(cntBfootChk) = bMsg(cnt2)
            cntBfootChk += 1
        Next

        Return True

    End Function

End Class
