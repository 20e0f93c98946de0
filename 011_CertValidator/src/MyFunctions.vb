' Shared helpers: COM object creation with two error styles, event logging and error raising,
' character-class checks, path and URL string handling, and lenient conversions that return a
' success flag instead of throwing. Several converters use On Error Resume Next to catch a failed
' conversion and report it through the return value, so the ByRef output keeps its previous value.
' The path helpers accept either slash and normalise to backslashes, except where a URL form is
' produced.
Imports System.IO
Imports System.Runtime.InteropServices

Class MyFunctions
    ''' <summary>
    ''' The result ends with the platform's separator (a backslash on Windows), so that the assemblies
    ''' loaded from it find their own dependencies beside them.
    ''' </summary>
    Public Shared Function AppPath() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Creating the source, and checking whether it exists, can need administrative rights until
    ''' the source is registered; without them nothing is logged.
    ''' </summary>
    Public Shared Sub WriteToEventLog(strMsg As String, eType As EventLogEntryType)
        Dim strEventSource As String = "Torvodor CertValidator"
        Dim strEventLogName As String = "Application"
        Dim strEventLogComputer As String = "."
        Dim log As EventLog

        Try
            ' Only a SecurityException is swallowed, skipping the entry; any other exception from
            ' the source check or creation reaches the caller.
            If Not System.Diagnostics.EventLog.SourceExists(strEventSource) Then
                System.Diagnostics.EventLog.CreateEventSource(New EventSourceCreationData(strEventSource, strEventLogName))
            End If
        Catch ex As System.Security.SecurityException
            Return
        End Try

        ' Longer messages are cut to 31835 characters and marked with " ...", giving 31839 in all.
        Dim iMaxLength As Integer = 31835
        If Len(strMsg) > iMaxLength Then
            strMsg = Left(strMsg, iMaxLength) & " ..."
        End If

        ' The entry goes to the local computer's Application log under the fixed source, and the
        ' log object is disposed even if the write throws.
        log = New EventLog(strEventLogName, strEventLogComputer, strEventSource)
        Try
            log.WriteEntry(strMsg, eType)
        Finally
            log.Dispose()
        End Try

    End Sub

    Public Shared Sub RaiseError(strSource As String, strDescription As String)
        Const lErrNum As Integer = vbObjectError + 513
        ' The message is logged before Err.Raise throws, so it is recorded even if the caller does
        ' not catch the exception.
        WriteToEventLog("Error in: " & strSource & "), " & strDescription, EventLogEntryType.Error)
        Err.Raise(lErrNum, strSource, "(Error in: " & strSource & "),  " & strDescription)
    End Sub

    Public Shared Sub RaiseError(strFunction As String, strDescription As String, strClass As String)
        Const lErrNum As Integer = vbObjectError + 513
        ' Raises the same error number without writing to the event log, using Class.Function as
        ' the source.
        Err.Raise(lErrNum, strClass & "." & strFunction, strDescription)
    End Sub

    Public Shared Function MyCreateObject(strProgId As String) As Object
        Dim strError As String = ""

        Dim obj As Object = Nothing
        ' A failed CreateObject is captured in Err instead of throwing, then raised again through
        ' the non-logging RaiseError, so callers get an exception naming the ProgID and the COM
        ' error number.
        On Error Resume Next
        obj = CreateObject(strProgId)

        If Err.Number <> 0 Then
            strError = "CreateObject failed for '" & strProgId & "'; #" & Err.Number & ", " & Err.Description
        End If
        On Error GoTo 0

        If strError <> "" Then
            RaiseError("MyCreateObject", strError, "MyFunctions")
        End If

        Return obj
    End Function

    ''' <summary>
    ''' Non-throwing form used by CCorestreetValidator.CheckCert: on failure it returns False, with
    ''' strError describing the failure and obj left Nothing.
    ''' </summary>
    Public Shared Function MyCreateObject(strProgId As String, ByRef obj As Object, ByRef strError As String) As Boolean
        strError = ""
        obj = Nothing

        On Error Resume Next
        obj = CreateObject(strProgId)

        If Err.Number <> 0 Then
            strError = "CreateObject failed for '" & strProgId & "'; #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Return True

    End Function

    Public Shared Function IsNumeric(str As String) As Boolean
        Dim i As Long
        Dim c As String

        ' no empty strings
        If str = "" Then
            Return False
        End If

        For i = 1 To Len(str)
            c = Mid(str, i, 1)
            If c < "0" Or c > "9" Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Shared Function IsAlphaNumeric(str As String, Optional ByVal arrOtherValidChars() As String = Nothing, Optional ByRef intCharCount As Integer = 0, Optional ByRef intNumberCount As Integer = 0) As Boolean
        Dim i As Long
        Dim c As String

        ' The ContainsKey check skips duplicate extra characters, which Add would otherwise
        ' reject. Each entry is compared whole against a single character, so a multi-character
        ' entry never matches.
        Dim hstOtherValidChars As New Hashtable()
        Dim strValidChar As String

        ' Counts are reset before the empty check, so an empty string returns False with both
        ' counts zero; on an invalid character they hold the tallies up to that point. Allowed
        ' extra characters are in neither count: "AB-12" with "-" allowed gives True, 2 letters
        ' and 2 digits.
        intCharCount = 0
        intNumberCount = 0

        If Not arrOtherValidChars Is Nothing Then
            For i = 0 To UBound(arrOtherValidChars)
                strValidChar = arrOtherValidChars(i)
                If Not hstOtherValidChars.ContainsKey(strValidChar) Then
                    hstOtherValidChars.Add(strValidChar, strValidChar)
                End If
            Next
        End If

        ' no empty strings
        If str = "" Then
            Return False
        End If

        For i = 1 To Len(str)
            c = Mid(str, i, 1)
            If c >= "0" And c <= "9" Then
                intNumberCount += 1
            ElseIf (c >= "A" And c <= "Z") Or (c >= "a" And c <= "z") Then
                intCharCount += 1
            ElseIf Not hstOtherValidChars.ContainsKey(c) Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Shared Function IsAlphabetic(str As String) As Boolean
        Dim i As Long
        Dim c As String

        ' no empty strings
        If str = "" Then
            Return False
        End If

        For i = 1 To Len(str)
            c = Mid(str, i, 1)
            ' Only A to Z in either case pass; accented letters make the result False.
            If Not ((c >= "A" And c <= "Z") Or (c >= "a" And c <= "z")) Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Shared Function HasTable(ByRef ds As DataSet) As Boolean
        ' True only for a non-null DataSet with at least one table; that table may still have no
        ' rows.
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function IsUrl(strPath As String, Optional ByRef fIsFileNameOnly As Boolean = False) As Boolean
        Dim fIsUrl As Boolean = False
        fIsFileNameOnly = False

        ' must convert all \'s to /'s
        strPath = Replace(strPath, "\", "/")

        ' starts with "/" but is not UNC (exclude network paths)
        Dim bFirstLeft As Boolean = True

        ' A leading slash marks a site-relative URL unless a second slash follows, so
        ' \\server\share, already turned into //server/share, returns False without reaching the
        ' colon test.
        If Left(strPath, 1) = "/" = bFirstLeft Then
            If Left(strPath, 2) <> "//" Then
                fIsUrl = True
            End If
        ElseIf InStr(1, strPath, ":") <= 0 = bFirstLeft Then
            ' does NOT contain a windows path
            fIsUrl = True

            If FilePathOnly(strPath) = "" Then
                fIsFileNameOnly = True
            End If
        End If

        Return fIsUrl

    End Function

    Public Shared Function GetValidPathString(strPath As String) As String
        ' Empty input stays empty rather than becoming a lone backslash; "a/b" becomes a\b\.
        If strPath = "" Then
            Return ""
        End If

        ' convert forward-slashes to back-slashes
        strPath = Replace(strPath, "/", "\")

        ' ensure path ends with a trailing slash
        If Right(strPath, 1) <> "\" Then
            strPath = strPath & "\"
        End If

        Return strPath
    End Function

    Public Shared Function GetValidUrlString(strUrl As String) As String
        If strUrl = "" Then
            Return ""
        End If

        ' convert back-slashes to forward-slashes
        strUrl = Replace(strUrl, "\", "/")

        ' ensure path ends with a trailing slash
        If Right(strUrl, 1) <> "/" Then
            strUrl = strUrl & "/"
        End If

        Return strUrl
    End Function

    Public Shared Function FileNameOnly(strPath As String) As String
        Dim i As Integer

        ' convert forward-slashes to back-slashes
        strPath = Replace(strPath, "/", "\")

        ' InStrRev finds the last separator: "C:/dir/file.txt" gives "file.txt", a path ending in
        ' a separator gives an empty string, and a path without any separator is returned whole.
        i = InStrRev(strPath, "\")
        If i = 0 Then
            Return strPath
        End If

        Return Right(strPath, Len(strPath) - i)
    End Function

    Public Shared Function FilePrefixOnly(strPath As String) As String
        Dim i As Integer

        strPath = FileNameOnly(strPath)

        ' The last dot splits the name, so "archive.tar.gz" gives "archive.tar" and ".profile"
        ' gives an empty string.
        i = InStrRev(strPath, ".")
        If i = 0 Then
            Return strPath
        End If

        Return Left(strPath, i - 1)

    End Function

    Public Shared Function FileExtensionOnly(strFile As String) As String
        Dim i As Integer

        strFile = FileNameOnly(strFile)

        ' "archive.tar.gz" gives "gz" and a name without a dot gives an empty string; a dot in a
        ' folder name is ignored because FileNameOnly runs first.
        i = InStrRev(strFile, ".")
        If i = 0 Then
            Return ""
        End If

        Return Right(strFile, Len(strFile) - i)
    End Function

    Public Shared Function FilePathOnly(strPath As String) As String
        Dim i As Integer

        ' convert forward-slashes to back-slashes
        strPath = Replace(strPath, "/", "\")

        i = InStrRev(strPath, "\")

        ' The trailing separator is kept, so "a/b/c.txt" gives a\b\; with no separator i is 0 and
        ' the result is empty, which IsUrl uses to detect a bare file name.
        Return Left(strPath, i)
    End Function

    Public Shared Function GetString(vntValue As Object) As String
        ' DBNull from a database column and Nothing both become an empty string before CStr is
        ' tried, and a failed CStr also gives an empty string.
        If IsDBNull(vntValue) Then
            Return ""
        End If

        If IsNothing(vntValue) Then
            Return ""
        End If

        GetString = ""
        On Error Resume Next
        GetString = CStr(vntValue)
        If Err.Number <> 0 Then
            Return ""
        End If
        On Error GoTo 0

    End Function

    Public Shared Function GetGuid(strValue As String, ByRef gValue As Guid) As Boolean
        On Error Resume Next
        ' If the Guid constructor fails, the assignment never happens, so gValue keeps the value
        ' the caller passed in.
        gValue = New Guid(strValue)
        If Err.Number <> 0 Then
            Return False
        End If
        On Error GoTo 0

        Return True
    End Function

    Public Shared Function GetLong(vntValue As Object, ByRef lngValue As Long) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        Dim fSuccess As Boolean = True

        On Error Resume Next
        ' CLng rounds halves to the nearest even integer, so "2.5" gives 2 and "3.5" gives 4;
        ' non-numeric or out-of-range input returns False with lngValue unchanged.
        lngValue = CLng(vntValue)
        If Err.Number <> 0 Then
            fSuccess = False
        End If

        On Error GoTo 0

        Return fSuccess
    End Function

    Public Shared Function GetInt(vntValue As Object, ByRef intValue As Integer) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        Dim fSuccess As Boolean = True

        On Error Resume Next
        ' Values beyond Integer range, such as 3000000000, make CInt fail and return False.
        intValue = CInt(vntValue)
        If Err.Number <> 0 Then
            fSuccess = False
        End If

        On Error GoTo 0

        Return fSuccess
    End Function

    Public Shared Function GetSingle(vntValue As Object, ByRef numValue As Single) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        Dim fSuccess As Boolean = True

        On Error Resume Next
        numValue = CSng(vntValue)
        If Err.Number <> 0 Then
            fSuccess = False
        End If

        On Error GoTo 0

        Return fSuccess
    End Function

    Public Shared Function GetPositiveLong(vntValue As Object, ByRef lngValue As Long) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        ' Presetting -1 means a failed, zero or negative value leaves lngValue at -1; only the
        ' Nothing case returns before this and leaves it untouched.
        lngValue = -1
        Dim fValidInt As Boolean = False
        Dim i As Long
        If GetLong(vntValue, i) Then
            If i > 0 Then
                lngValue = i
                fValidInt = True
            End If
        End If

        Return fValidInt

    End Function

    Public Shared Function GetBool(strValue As String, ByRef fValue As Boolean) As Boolean
        ' Matching ignores case and surrounding spaces; any other word, including an empty one,
        ' falls through and returns False with fValue unchanged.
        strValue = Trim(LCase(strValue))
        GetBool = False

        Select Case strValue
            Case "true", "t", "y", "yes"
                fValue = True
                Return True
            Case "false", "f", "n", "no"
                fValue = False
                Return True
        End Select

    End Function

    Public Shared Function GetDate(strValue As String, ByRef dtDate As Date) As Boolean
        ' IsDate and CDate read the string with the current culture, so the order of day and month
        ' depends on the machine's regional settings.
        If IsDate(strValue) Then
            dtDate = CDate(strValue)
            Return True
        End If

        Return False

    End Function

    Public Shared Function GetJSString(str) As Object
        ' Backslashes are doubled first so that the backslashes added by the later replacements
        ' are not doubled again; it's becomes it\'s. Only CR LF pairs become \r\n, and a lone line
        ' feed is left as it is.
        str = Replace(str, "\", "\\")
        str = Replace(str, "'", "\'")
        str = Replace(str, """", "\""")
        str = Replace(str, vbCrLf, "\r\n")

        Return str
    End Function

End Class
