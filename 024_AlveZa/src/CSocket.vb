' Resolves host names or dotted address strings to IP addresses through Dns, and reports failures
' through a ByRef error string rather than exceptions. GetIP uses IsIPAddress to decide the rule.
' A literal address must appear in the resolved list, while for a host name the first resolved
' address is enough. GetLocalIP takes the first address of the local host.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Friend Class CSocket
    Public Shared Function GetIP(ByVal strIP As String, ByRef addr As IPAddress, ByRef strError As String) As Boolean
        strError = ""

        ' On Error Resume Next turns a resolver exception into Err, whose number and description
        ' are copied into strError so the function returns False.
        On Error Resume Next
        Dim ipinfo As IPHostEntry = Dns.GetHostEntry(strIP)
        If Err.Number <> 0 Then
            strError = "GetHostEntry failed: #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If strError <> "" Then
            Return False
        End If


        Dim fInListIP As Boolean = False
        If CSocket.IsIPAddress(strIP) Then
            fInListIP = True
        End If

        ' A literal address is accepted only if it matches one of the resolved addresses as text.
        ' Each address is appended before the comparison, so on a miss the error message lists
        ' every address found.
        If fInListIP Then
            Dim strList As New System.Text.StringBuilder()
            With ipinfo
                For i As Integer = 0 To .AddressList.Length - 1
                    If i > 0 Then
                        strList.Append(",")
                    End If
                    strList.Append(.AddressList(i).ToString)
                    If .AddressList(i).ToString = strIP Then
                        strList = Nothing
                        addr = .AddressList(i)
                        Return True
                    End If
                Next i
            End With

            strError = "IP Address not found that matches '" & strIP & "'; the found addresses were: " & strList.ToString()
            strList = Nothing
            Return False
        End If

        ' For a host name, the first resolved address is used, whatever its address family.
        addr = ipinfo.AddressList(0)
        Return True
    End Function

    Private Shared Function IsIPAddress(ByVal strValue As String) As Boolean
        If strValue <> "" Then
            Dim intValue As Integer
            Dim astrValues As Object = Split(strValue, ".")
            If UBound(astrValues) = 3 Then
                If GetInt(astrValues(0), intValue) And _
                   GetInt(astrValues(1), intValue) And _
                   GetInt(astrValues(2), intValue) And _
                   GetInt(astrValues(3), intValue) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Public Shared Function GetLocalIP(ByRef strIP As String, ByRef strError As String) As Boolean
        strError = ""
        strIP = ""

        Dim strHostName As String
        Try
            strHostName = Dns.GetHostName()
        Catch ex As Exception
            strError = "GetHostName failed with exception: " & ex.Message
            Return False
        End Try

        Try
            ' Returns as text whichever address the resolver lists first, which may be IPv6 or
            ' IPv4.
            strIP = Dns.GetHostEntry(strHostName).AddressList(0).ToString()
        Catch ex As Exception
            strError = "GetHostEntry failed for host '" & strHostName & " with exception: " & ex.Message
            Return False
        End Try

        Return True
    End Function
End Class
