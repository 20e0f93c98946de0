' ============================================================================
' MODULE: MyFunctions.vb
' ALL COMMON UTILITY FUNCTIONS
' CREATED: 2/9/12
' LAST UPDATED: 1/23/20 ***
' ============================================================================
Class MyFunctions

  Public Sub New()
  End Sub


  ' *************************************************************************************************
  ' Returns the full path to this application's directory INCLUDING the trailing '\'.
  ' *************************************************************************************************
  Public Shared Function AppPath() As String
    ' Location is the full path of the running assembly file. FilePathOnly keeps everything up to
    ' and including the last backslash, so "c:\app\x.exe" gives "c:\app\".
    Return FilePathOnly(System.Reflection.Assembly.GetExecutingAssembly.Location)
  End Function


  ' ************************************************************************************************************
  ' Writes a message to the windows event log
  ' Event windows will be in the Application category and have the MyGlobals.APP_NAME registry key.
  ' To view the log, go to Control Panel >> Administrative Tools >> Event Viewer >> Application.
  ' ************************************************************************************************************
  Public Shared Sub WriteToEventLog(ByVal strMsg As String, _
                                    ByVal eType As EventLogEntryType)

    Dim strSource As String = MyGlobals.APP_NAME
    Dim strLog As String = "Application"
    ' The cap keeps a message under the event log's size limit for a single entry. A longer
    ' message is cut and ends with " ...".
    Dim lMaxMessageLength As Integer = 31835

    Try
      If Not System.Diagnostics.EventLog.SourceExists(strSource) Then
        ' Creating the event source requires admin priveleges, which we may not have.
        EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData(strSource, strLog))
      End If
    Catch ex As System.Security.SecurityException
      Return
    End Try

    ' Example: a 40,000 character message keeps its first 31,835 characters plus " ...", so 31,839
    ' characters are written.
    If Len(strMsg) > lMaxMessageLength Then
      strMsg = Left(strMsg, lMaxMessageLength) & " ..."
    End If

    ' "." means the local machine.
    Using objLog As EventLog = New EventLog(strLog, ".", strSource)
      objLog.WriteEntry(strMsg, eType)
    End Using

  End Sub


  ' ************************************************************************************************************
  ' Tries to create an 'object'; If it fails, the method will wrap the CreateObject() error
  ' inside an intelligent error message and return the error to the calling program.
  ' RETURNS: True if success, false otherwise.
  ' Assumes that strProgID is truested (ie, defined/controlled by the programmer and is
  ' not user defined), and thus, it does NOT validate the user input.
  ' ************************************************************************************************************
  Public Shared Function MyCreateObject(ByVal strProgId As String, _
                                        ByRef obj As Object, _
                                        ByRef strError As String) As Boolean

    ' Outputs are reset first, so a failed call always leaves obj as Nothing and a successful one
    ' leaves strError empty.
    strError = ""
    obj = Nothing

    ' CreateObject raises an error instead of returning Nothing. Resume Next lets Err be read
    ' right after the call.
    On Error Resume Next
    obj = CreateObject(strProgId)
    If Err.Number <> 0 Then
      strError = "CreateObject failed for '" & strProgId & "'; #" & _
                 Err.Number & ", " & Err.Description
      ' Leaving the procedure ends the Resume Next handler, so On Error GoTo 0 below is reached
      ' only on success.
      Return False
    End If
    On Error GoTo 0

    Return True

  End Function


  ' =======================================================================================
  ' Performas a byte by byte comparision of the binary data to see if it is exactly the same.
  ' =======================================================================================
  Public Shared Function BinaryDataIsSame(ByVal bData1() As Byte,
                                          ByVal bData2() As Byte) As Boolean
    ' If either array is Nothing the result is False, even when both are Nothing. Two empty arrays
    ' count as the same.
    If bData1 Is Nothing Or bData2 Is Nothing Then Return False
    ' Checking the lengths first keeps the indexed loop inside bData2.
    If bData1.Length <> bData2.Length Then Return False
    For ub As Long = 0 To bData1.Length - 1
      If bData1(ub) <> bData2(ub) Then Return False
    Next
    Return True
  End Function


  ' Writes binary data into the specified file. An existing file will be overwritten.
  ' Thows an exception upon error, such as directory not found, file cannot be written to,
  ' disk full, etc.
  ' Example: MyFunctions.WriteBinaryFile("c:\file.doc", bData)
  Public Shared Sub WriteBinaryFile(ByVal strPath As String,
                                    ByVal bData() As Byte)
    Dim eMsg As String = ""
    Try
      ' FileMode.Create truncates an existing file or creates a new one.
      Using objFile As New System.IO.FileStream(strPath, System.IO.FileMode.Create)
        objFile.Write(bData, 0, bData.Length)
        objFile.Close()
      End Using
    Catch ex As Exception
      ' The exception becomes a message, and RaiseError logs it and raises it again with the file
      ' path included.
      eMsg = "Error writing data to file '" & strPath & "': " & ex.Message
    End Try

    If eMsg <> "" Then RaiseError("WriteBinaryFile", eMsg)

  End Sub


  ''' <summary>
  ''' The message goes to the event log before the error is raised, so the entry exists even if a
  ''' caller swallows the error.
  ''' </summary>
  Public Shared Sub RaiseError(ByVal strSource As String, _
                               ByVal strDescription As String)
    WriteToEventLog("Error in: " & strSource & ", " & strDescription, EventLogEntryType.Error)
    Err.Raise(vbObjectError + 513, strSource, "(Error in: " & strSource & "),  " & strDescription)
  End Sub


  ''' <summary>
  ''' Unlike the two-argument overload, this one writes nothing to the event log. Its error source
  ''' is "Class.Function".
  ''' </summary>
  Public Shared Sub RaiseError(ByVal strFunction As String, _
                               ByVal strDescription As String, _
                               ByVal strClass As String)
    Err.Raise(vbObjectError + 513, strClass & "." & strFunction, strDescription)
  End Sub


  ''' <summary>
  ''' Only the ASCII digits 0 to 9 count, so "-5", "1.5", " 7" and "" are rejected. Nothing compares
  ''' equal to "". There is no length limit, so True does not mean the value fits a number type.
  ''' </summary>
  Public Shared Function IsNumeric(ByVal str As String) As Boolean
    If str = "" Then Return False
    For ub As Long = 1 To Len(str)
      Select Case Mid(str, ub, 1)
        Case "0" To "9"
        Case Else : Return False
      End Select
    Next
    Return True
  End Function

  ' Other valid chars are those that you don't want to be considered Alphanumeric.
  ' These chars may be defined in the arrOtherValidChars.
  Public Shared Function IsAlphaNumeric(ByVal str As String, _
 Optional ByVal arrOtherValidChars() As String = Nothing, _
 Optional ByRef intCharCount As Integer = 0, _
 Optional ByRef intNumberCount As Integer = 0) As Boolean

    Dim hsOtherValid As New Hashtable
    Dim strChar As String
    Dim ub As Long
    intCharCount = 0
    intNumberCount = 0

    ' Put other valid chars, if any, into a hashtable.
    If Not arrOtherValidChars Is Nothing Then
      For ub = 0 To UBound(arrOtherValidChars)
        strChar = arrOtherValidChars(ub)
        ' Duplicates are skipped because Hashtable.Add throws on an existing key.
        If Not hsOtherValid.ContainsKey(strChar) Then
          hsOtherValid.Add(strChar, strChar)
        End If
      Next
    End If

    ' Begin validation
    If str = "" Then Return False
    ' An empty or Nothing string has already returned False, even when other valid characters were
    ' given.
    For ub = 1 To Len(str)

      strChar = Mid(str, ub, 1)
      Select Case strChar

        Case "0" To "9"
          intNumberCount += 1
        Case "A" To "Z", "a" To "z"
          intCharCount += 1

        Case Else
          If Not hsOtherValid.ContainsKey(strChar) Then
            Return False
          End If

      End Select

    Next

    Return True

  End Function


  Public Shared Function IsAlphabetic(ByVal str As String) As Boolean
    If str = "" Then Return False
    Dim ch As String
    For ub As Long = 1 To Len(str)
      ch = Mid(str, ub, 1)
      ' And binds tighter than Or, so this reads (A to Z) Or (a to z). Letters outside ASCII fail.
      If ch >= "A" And ch <= "Z" Or ch >= "a" And ch <= "z" Then
      Else
        Return False
      End If
    Next
    Return True
  End Function


  ' Returns whether the dataset has a table or not.
  Public Shared Function HasTable(ByRef ds As DataSet) As Boolean
    ' A Nothing DataSet returns False. AndAlso keeps ds.Tables from being read in that case.
    If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then Return True
    Return False
  End Function


  ' ============================================================================================
  ' Assumes the path starts with a slash, backslash or a drive letter and colon. If not,
  ' it is assumed a url or filename was given.
  ' ============================================================================================
  Public Shared Function IsUrl(ByVal strPath As String, _
                               Optional ByRef fIsFileNameOnly As Boolean = False) As Boolean
    Dim fIsUrl As Boolean = False
    fIsFileNameOnly = False
    ' Backslashes are turned into slashes first, so "\a\b" and "/a/b" are treated the same.
    strPath = Replace(strPath, "\", "/")

    Select Case True
      ' Examples: "/img/a.gif" is a url, while "//server/share" and "c:\x" are not.
      Case Left(strPath, 1) = "/"
        ' If only 1 slash is given then it is a url relative to the web server root.
        ' If the first 2 chars are "//" then it sounds like a fully qualified url or an unc path.
        ' That's not typical for a path to a file in our app, so we aren't supporting that.
        If Left(strPath, 2) <> "//" Then fIsUrl = True
      ' Any colon at all makes the result False.
      Case InStr(1, strPath, ":") > 0
        ' A colon appearing elsewhere other than the 2nd char is typically not part of a path or
        ' if it is part of a path, then file name part has an error in it or has colon(s)
        ' in its name, which MS seems to allow but we are blocking. Since strPath is assumed to be
        ' a valid path name, we will conclude that the path is not valid.
      Case Else
        ' Examples: "a.gif" is a url and a file name only; "img/a.gif" is a url but not a file
        ' name only. An empty path also lands here and counts as a file name only.
        fIsUrl = True
        If FilePathOnly(strPath) = "" Then fIsFileNameOnly = True
    End Select

    Return fIsUrl

  End Function


  ' Pass in a value like "abc", or "/abc", or "\abc\", etc
  ' Returned value will always use back slashes and end with a back slash, such as "\abc\".
  Public Shared Function GetValidPathString(ByVal strPath As String) As String
    ' Empty input stays empty instead of becoming "\". No leading slash is added, so "abc" gives
    ' "abc\".
    If strPath = "" Then Return ""
    strPath = Replace(strPath, "/", "\")
    If Right(strPath, 1) <> "\" Then strPath += "\"
    Return strPath
  End Function


  ' Pass in a value like "abc", or "/abc", or "\abc\", etc
  ' Retured value will always use forward slashes and end with a forward slash like "/abc/".
  Public Shared Function GetValidUrlString(ByVal strUrl As String) As String
    ' Empty input stays empty instead of becoming "/". No leading slash is added, so "abc" gives
    ' "abc/".
    If strUrl = "" Then Return ""
    strUrl = Replace(strUrl, "\", "/")
    If Right(strUrl, 1) <> "/" Then strUrl += "/"
    Return strUrl
  End Function


  Public Shared Function FileNameOnly(ByVal strPath As String) As String
    strPath = Replace(strPath, "/", "\")
    ' InStrRev is 1-based, and 0 means there is no backslash. Example: "c:\d\f.txt" gives lPos 5
    ' and returns "f.txt".
    Dim lPos As Integer = InStrRev(strPath, "\")
    If lPos = 0 Then Return strPath
    FileNameOnly = Right(strPath, Len(strPath) - lPos)
  End Function


  Public Shared Function FilePrefixOnly(ByVal strPath As String) As String
    strPath = FileNameOnly(strPath)
    ' Only the last dot is used, so "a.tar.gz" gives "a.tar" and ".cfg" gives "".
    Dim lPos As Integer = InStrRev(strPath, ".")
    If lPos = 0 Then Return strPath
    FilePrefixOnly = Left(strPath, lPos - 1)
  End Function


  ' Returns extension such as "doc", "txt", etc. NOT "." followed by extension.
  Public Shared Function FileExtensionOnly(ByVal strFile As String) As String

    strFile = FileNameOnly(strFile)
    ' "a.tar.gz" gives "gz". A name ending in "." gives "".
    Dim lPos As Integer = InStrRev(strFile, ".")
    If lPos = 0 Then Return ""

    Return Right(strFile, Len(strFile) - lPos)

  End Function


  ' Returns path with trailing back slash, like "c:\mydir\".
  Public Shared Function FilePathOnly(ByVal strPath As String) As String
    strPath = Replace(strPath, "/", "\")
    Dim lPos As Integer = InStrRev(strPath, "\")
    ' With no backslash, lPos is 0 and the result is "". IsUrl relies on this to detect a bare
    ' file name.
    FilePathOnly = Left(strPath, lPos)
  End Function


  Public Shared Function GetString(ByVal vntValue As Object) As String
    ' DBNull, Nothing and a failed conversion all return "", so callers cannot tell them apart
    ' from a real empty string.
    If IsDBNull(vntValue) Then Return ""
    If vntValue Is Nothing Then Return ""
    Dim strValue As String = ""
    On Error Resume Next
    strValue = CStr(vntValue)
    If Err.Number <> 0 Then Return ""
    On Error GoTo 0
    Return strValue
  End Function


  Public Shared Function GetGuid(ByVal strValue As String, _
                               ByRef gValue As System.Guid) As Boolean
    On Error Resume Next
    ' An invalid or Nothing string makes the constructor fail. The result is False and gValue
    ' keeps its previous value.
    gValue = New System.Guid(strValue)
    If Err.Number <> 0 Then Return False
    On Error GoTo 0
    Return True
  End Function


  Public Shared Function GetLong(ByVal vntValue As Object, _
                                 ByRef lngValue As Long) As Boolean
    If IsNothing(vntValue) Then Return False
    Dim fSuccess As Boolean = True
    On Error Resume Next
    ' CLng rounds fractions to the nearest even number, so "2.5" gives 2. On a non-numeric or
    ' out-of-range value lngValue keeps its old value.
    lngValue = CLng(vntValue)
    If Err.Number <> 0 Then fSuccess = False
    On Error GoTo 0
    Return fSuccess
  End Function


  Public Shared Function GetShort(ByVal vntValue As Object, _
                                  ByRef intValue As Short) As Boolean
    If IsNothing(vntValue) Then Return False
    Try
      ' Same rules as GetLong, but for Short. For example, 40000 overflows and returns False.
      intValue = CShort(vntValue)
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function


  Public Shared Function GetInt(ByVal vntValue As Object, _
                                ByRef intValue As Integer) As Boolean
    If IsNothing(vntValue) Then Return False
    Dim fSuccess As Boolean = True
    On Error Resume Next
    intValue = CInt(vntValue)
    If Err.Number <> 0 Then fSuccess = False
    On Error GoTo 0
    Return fSuccess
  End Function


  Public Shared Function GetSingle(ByVal vntValue As Object,
                                   ByRef numValue As Single) As Boolean
    If IsNothing(vntValue) Then Return False
    Dim fSuccess As Boolean = True
    On Error Resume Next
    numValue = CSng(vntValue)
    If Err.Number <> 0 Then fSuccess = False
    On Error GoTo 0
    Return fSuccess
  End Function


  Public Shared Function GetPositiveLong(ByVal vntValue As Object, _
                                         ByRef lngValue As Long) As Boolean
    If IsNothing(vntValue) Then Return False
    ' Any False result after this line leaves -1. Zero and negative values are rejected. A Nothing
    ' input returns earlier and leaves lngValue untouched.
    lngValue = -1
    Dim fOk As Boolean = False
    Dim lVal As Long
    If GetLong(vntValue, lVal) AndAlso lVal > 0 Then
      lngValue = lVal
      fOk = True
    End If
    Return fOk
  End Function


  ' Recognizes true values as (case insensitive): "true", "t" or "yes" or "y", or actual boolean "true"
  ' Recognizes false values as (case insensitive): "false", "f" or "no" or "n", or actual boolean "false"
  ' WARNING: In the (uninterpretable value) case, you should by default use caller's default value.
  ' Does not interpret numeric values, such as "0" or "1".
  ' Trims and lcases value before evaluating it.
  Public Shared Function GetBool(ByVal strValue As String, _
                                 ByRef fValue As Boolean) As Boolean

    Const fTRUE As Boolean = True, fFALSE As Boolean = False
    ' Trimming and lowercasing let " YES " match "yes".
    strValue = Trim(LCase(strValue))

    Select Case strValue

      Case "true", "t", "yes", "y"
        fValue = fTRUE
        Return True

      Case "false", "f", "no", "n"
        fValue = fFALSE
        Return True

      Case Else

    End Select

    ' fValue is not touched here, so a caller that set its default beforehand keeps it.
    Return False

  End Function


  Public Shared Function GetDate(ByVal strValue As String, _
                                 ByRef dtDate As Date) As Boolean
    ' IsDate and CDate follow the current culture, so the day and month order depends on the
    ' machine's settings.
    If IsDate(strValue) Then
      dtDate = CDate(strValue)
      Return True
    End If
    Return False
  End Function


  ''' <summary>
  ''' Escapes text for a quoted JavaScript string literal. Backslashes are doubled first so the
  ''' escapes added below are not doubled again. Only CR+LF pairs are converted; a lone CR or LF is
  ''' left as is.
  ''' </summary>
  Public Shared Function GetJSString(ByVal str) As Object
    str = Replace(str, "\", "\\")
    str = Replace(str, "'", "\'")
    str = Replace(str, """", "\""")
    str = Replace(str, vbCrLf, "\r\n")
    Return str
  End Function


End Class
