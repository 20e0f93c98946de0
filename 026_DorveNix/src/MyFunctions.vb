''' <summary>
''' Provides shared helpers for a Windows Forms program: message boxes, file and URL path splitting,
''' character-class checks on strings, and tolerant conversion of loose values to typed results.
''' Most converters follow one pattern: return a Boolean for success and pass the value out through
''' a ByRef argument, which is left untouched when the input is rejected. Failures are caught with
''' On Error Resume Next or Try/Catch rather than raised, so callers branch on the return value. The
''' path functions build on FileNameOnly and FilePathOnly, which first turn every "/" into "\" so
''' Windows and web paths split the same way.
''' </summary>
Public Class MyFunctions

    Public Shared Sub ShowError(ByVal strError As String, ByVal strTitle As String, Optional ByVal frm As Form = Nothing)
        ' Resets a busy cursor before the modal box appears, so the user is not shown a wait
        ' cursor while the message waits for input.
        If Not frm Is Nothing Then
            If frm.Cursor = Cursors.WaitCursor Then
                frm.Cursor = Cursors.Default
            End If
        End If
        MsgBox(strError, MsgBoxStyle.Critical, strTitle)
    End Sub
    Public Shared Sub ShowWarning(ByVal strWarning As String, ByVal strTitle As String)
        MsgBox(strWarning, MsgBoxStyle.Exclamation, strTitle)
    End Sub
    Public Shared Sub ShowInfo(ByVal strInfo As String, ByVal strTitle As String)
        MsgBox(strInfo, MsgBoxStyle.Information, strTitle)
    End Sub
    Public Shared Function AppPath() As String
        ' Because FilePathOnly keeps the last separator, the result is the program's folder with a
        ' trailing backslash.
        Return FilePathOnly(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
    Public Shared Function MyCreateObject(ByVal strProgId As String, ByRef obj As Object, ByRef strError As String) As Boolean
        strError = ""
        obj = Nothing
        ' Any failure from CreateObject, such as an unregistered ProgId, is turned into a False
        ' result and a message in strError instead of an exception.
        On Error Resume Next
        obj = CreateObject(strProgId)
        If Err.Number Then
            strError = "CreateObject failed for '" & strProgId & "'; #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0
        Return True
    End Function
    Public Shared Function WriteBinaryFile(ByVal strPath As String, ByVal bData() As Byte, ByRef strError As String) As Boolean
        Dim stream As System.IO.FileStream = Nothing
        strError = ""
        Try
            ' FileMode.Create truncates an existing file, so the file ends up holding exactly
            ' bData.
            stream = New System.IO.FileStream(strPath, System.IO.FileMode.Create)
            stream.Write(bData, 0, bData.Length)
            stream.Close()
        Catch ex As Exception
            strError = "Error writing data to file '" & strPath & "': " & ex.Message
            Return False
        Finally
            ' Runs on both the success path and the Catch return, so the stream is released even
            ' when Write throws; the earlier Close makes this a second Close on success.
            If Not stream Is Nothing Then
                stream.Close()
            End If
        End Try
        Return True
    End Function
    Public Shared Sub RaiseError(ByVal strSource As String, ByVal strDescription As String)
        ' The description is prefixed with the source name, whereas the three-argument overload
        ' builds the source as Class.Function and keeps the description unchanged.
        Err.Raise(-2147220991, strSource, "(Error in: " & strSource & "),  " & strDescription)
    End Sub
    Public Shared Sub RaiseError(ByVal strFunction As String, ByVal strDescription As String, ByVal strClass As String)
        Err.Raise(-2147220991, strClass & "." & strFunction, strDescription)
    End Sub

    ''' <summary>
    ''' Accepts only the characters 0 to 9, so signs, decimal points and spaces fail: "123" is True,
    ''' "-5" and "1.0" are False, and an empty string is False.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal str As String) As Boolean
        Dim ch As String
        If str = "" Then
            Return False
        End If
        For i As Long = 1 To Len(str)
            ch = Mid(str, i, 1)
            If ch < "0" Or ch > "9" Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Letters and digits always pass, and any other character passes only if it appears in
    ''' arrOtherValidChars. Entries are compared with single characters, so a multi-character entry
    ''' never matches. Example: "ab-1" with {"-"} returns True with intCharCount 2 and
    ''' intNumberCount 1. The counts are reset before the empty check, and an early False leaves
    ''' them counting only up to the rejected character.
    ''' </summary>
    Public Shared Function IsAlphaNumeric(ByVal str As String, Optional ByVal arrOtherValidChars() As String = Nothing, Optional ByRef intCharCount As Integer = 0, Optional ByRef intNumberCount As Integer = 0) As Boolean
        Dim ch As String
        Dim i As Long
        Dim hash As New Hashtable
        intCharCount = 0
        intNumberCount = 0
        If Not arrOtherValidChars Is Nothing Then
            For i = 0 To UBound(arrOtherValidChars)
                ch = arrOtherValidChars(i)
                If Not hash.ContainsKey(ch) Then
                    hash.Add(ch, ch)
                End If
            Next
        End If
        If str = "" Then
            Return False
        End If
        ' Counting continues after a match instead of stopping, so the ByRef counts cover the
        ' whole string when the result is True.
        For i = 1 To Len(str)
            ch = Mid(str, i, 1)

            If ch >= "0" And ch <= "9" Then
                intNumberCount += 1
            ElseIf (ch >= "A" And ch <= "Z") Or (ch >= "a" And ch <= "z") Then
                intCharCount += 1
            Else
                If Not hash.ContainsKey(ch) Then
                    Return False
                End If
            End If

        Next
        Return True
    End Function

    Public Shared Function IsAlphabetic(ByVal str As String) As Boolean
        Dim ch As String

        If str = "" Then
            Return False
        End If
        For i As Long = 1 To Len(str)
            ch = Mid(str, i, 1)
            ' Only the ASCII ranges A-Z and a-z pass, so accented letters and spaces make the
            ' result False.
            If (ch >= "A" And ch <= "Z") Or (ch >= "a" And ch <= "z") Then
            Else
                Return False
            End If
        Next
        Return True
    End Function


    Public Shared Function HasTable(ByRef ds As DataSet) As Boolean
        ' False covers both a missing DataSet and one with zero tables.
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                Return True
            End If
        End If
        Return False
    End Function
    Public Shared Function IsUrl(ByVal strPath As String, Optional ByRef fIsFileNameOnly As Boolean = False) As Boolean
        Dim f As Boolean
        IsUrl = False
        fIsFileNameOnly = False

        ' Backslashes are made into slashes first, so "\\server\share" is seen as "//server/share"
        ' and treated as a network path rather than a URL.
        strPath = Replace(strPath, "\", "/")
        f = True
        If Left(strPath, 1) = "/" = f Then
            ' leading slash indicates Urls
            If Left(strPath, 2) = "//" Then
                ' a double slash indicates a network (windows) path
            Else
                IsUrl = True
            End If
        ElseIf InStr(1, strPath, ":") > 0 = f Then
            ' the colon character indicates a drive letter - determine this is a file address

        Else
            ' If it is a FileNameOnly (no path) -- it is relative to the current site root
            ' anything else assume it is an Url
            IsUrl = True
            ' A bare name such as "page.htm" has no separator, so it is reported as a URL with
            ' fIsFileNameOnly True, while "dir/page.htm" gives True and False.
            If FilePathOnly(strPath) = "" Then
                fIsFileNameOnly = True
            End If
        End If
    End Function
    Public Shared Function GetValidPathString(ByVal strPath As String) As String
        If strPath = "" Then Return ""

        ' "C:/a" becomes "C:\a\". A value that already ends in a separator gets no second one.
        strPath = Replace(strPath, "/", "\")
        If Right(strPath, 1) <> "\" Then
            strPath = strPath & "\"
        End If
        Return strPath
    End Function
    Public Shared Function GetValidUrlString(ByVal strUrl As String) As String
        If strUrl = "" Then Return ""
        ' Mirror of GetValidPathString: "a\b" becomes "a/b/".
        strUrl = Replace(strUrl, "\", "/")
        If Right(strUrl, 1) <> "/" Then
            strUrl = strUrl & "/"
        End If
        Return strUrl
    End Function
    Public Shared Function FileNameOnly(ByVal strPath As String) As String
        'from a windows or web path, return the windows file name (text after the last "\" or "/"
        strPath = Replace(strPath, "/", "\")
        Dim i As Integer = InStrRev(strPath, "\")
        If i = 0 Then
            Return strPath
        End If
        ' "a/b\c.txt" gives "c.txt", and a path ending in a separator gives "".
        Return Right(strPath, Len(strPath) - i)
    End Function
    Public Shared Function FilePrefixOnly(ByVal strPath As String) As String
        strPath = FileNameOnly(strPath)
        Dim i As Integer = InStrRev(strPath, ".")
        If i = 0 Then
            Return strPath
        End If
        ' The last dot is used, so "archive.tar.gz" gives "archive.tar", and a name without a dot
        ' is returned whole.
        Return Left(strPath, i - 1)
    End Function
    Public Shared Function FileExtensionOnly(ByVal strFile As String) As String
        ' The name is isolated first, so a dot in a folder such as "v1.2\readme" does not produce
        ' an extension, and "archive.tar.gz" gives "gz".
        strFile = FileNameOnly(strFile)
        Dim i As Integer = InStrRev(strFile, ".")
        If i = 0 Then
            Return ""
        End If
        Return Right(strFile, Len(strFile) - i)
    End Function
    Public Shared Function FilePathOnly(ByVal strPath As String) As String
        'from a windows/web path, return only the file path (text before the last windows "\" or web "/"
        strPath = Replace(strPath, "/", "\")
        Dim i As Integer = InStrRev(strPath, "\")
        ' The result keeps the final separator and uses backslashes, for example "x/y/z.htm" gives
        ' "x\y\". A path with no separator gives "".
        Return Left(strPath, i)
    End Function

    Public Shared Function GetString(ByVal vntValue As Object) As String
        Dim str As String
        If IsDBNull(vntValue) Then
            Return ""
        ElseIf vntValue Is Nothing Then
            Return ""
        End If
        str = ""
        ' A value that CStr cannot convert gives "" rather than an error.
        On Error Resume Next
        str = CStr(vntValue)
        If Err.Number Then
            Return ""
        End If
        On Error GoTo 0
        GetString = str
    End Function
    Public Shared Function GetLong(ByVal vntValue As Object, ByRef lngValue As Long) As Boolean
        Dim f As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If
        f = True
        On Error Resume Next
        ' CLng rounds fractional input, so "2.5" gives 2. When the conversion fails, the
        ' assignment is skipped and lngValue keeps its previous value.
        lngValue = CLng(vntValue)
        If Err.Number Then
            f = False
        End If
        On Error GoTo 0
        Return f
    End Function
    Public Shared Function GetInt(ByVal vntValue As Object, ByRef intValue As Integer) As Boolean
        Dim f As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If
        f = True
        On Error Resume Next
        ' Values outside the Integer range make CInt fail, which is reported as False.
        intValue = CInt(vntValue)
        If Err.Number Then
            f = False
        End If
        On Error GoTo 0
        Return f
    End Function

    Public Shared Function GetSingle(ByVal vntValue As Object, ByRef numValue As Single) As Boolean
        Dim f As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If
        f = True
        On Error Resume Next
        numValue = CSng(vntValue)
        If Err.Number Then
            f = False
        End If
        On Error GoTo 0
        Return f
    End Function


    Public Shared Function GetPositiveLong(ByVal vntValue As Object, ByRef lngValue As Long) As Boolean
        Dim n As Long
        Dim f As Boolean

        If IsNothing(vntValue) Then
            Return False
        End If

        ' On a rejected value, lngValue comes back as -1; a Nothing input returns earlier and
        ' leaves it unchanged. "0" gives False with -1, and "7" gives True with 7.
        lngValue = -1
        f = False
        If GetLong(vntValue, n) Then
            If n > 0 Then
                lngValue = n
                f = True
            End If
        End If
        Return f
    End Function
    Public Shared Function GetBool(ByVal strValue As String, ByRef fValue As Boolean) As Boolean
        Dim f As Boolean
        ' Matching ignores case and surrounding spaces, so " Yes " gives True. Words outside the
        ' two lists, including "1" and "0", return False and leave fValue unchanged.
        strValue = Trim(LCase(strValue))
        f = False
        Select Case strValue
            Case "t", "true", "y", "yes"
                fValue = True
                f = True
            Case "f", "false", "n", "no"
                fValue = False
                f = True
        End Select
        Return f
    End Function
    Public Shared Function GetDate(ByVal strValue As String, ByRef dtDate As DateTime) As Boolean
        ' IsDate and CDate parse using the current culture, so the same text can be accepted or
        ' read differently on another machine.
        If IsDate(strValue) Then
            dtDate = CDate(strValue)
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function GetJSString(ByVal str) As Object
        'encodes a string that might contain quotes and other illegal js characters to a literal
        str = Replace(str, "\", "\\")
        str = Replace(str, "'", "\'")
        str = Replace(str, """", "\""")
        str = Replace(str, vbCrLf, "\r\n")
        Return str
    End Function

End Class
