' Shared helpers for the listener: writing to the Windows Application event log, raising VB
' errors, file and directory operations, path and file-name splitting, and conversions of loosely
' typed values. Two error styles are used. Most routines return False and fill a ByRef error
' string, while WriteBinaryFile, CreatePath and PathExists raise through RaiseError. The path
' helpers build on each other: AppPath uses FilePathOnly, the name helpers use FileNameOnly, IsUrl
' uses FilePathOnly, and DeletePath normalises through GetValidPathString. Option Compare Binary
' makes the character-range tests below ordinal comparisons rather than culture-aware ones.
Option Compare Binary
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Friend Class MyFunctions
    Private Const CLASS_NAME As String = "MyFunctions"

    Public Shared Function AppPath() As String
        ' FilePathOnly keeps the trailing separator, so this returns the running assembly's folder
        ' ending in a separator and ready for a file name to be appended.
        Return FilePathOnly(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Shared Sub WriteToEventLog(strMsg As String, eType As System.Diagnostics.EventLogEntryType)
        Dim sSource As String = "Torvodor EnrollmentListener"
        Dim sLog As String = "Application"
        Dim sEvent As String = strMsg

        Const MAX_MSG_LENGTH As Int32 = 31835

        Dim sMachine As String = "." 'THIS MACHINE!

        ' The event source is registered only the first time. Later calls find it and skip
        ' creation, and every entry is then written under that source in the Application log.
        If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
            System.Diagnostics.EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData(sSource, sLog))
        End If

        Using eventLogEx As New System.Diagnostics.EventLog(sLog, sMachine, sSource)

            ' Longer messages are cut to 31835 characters and " ..." is appended, so an entry never
            ' exceeds 31839 characters.
            If Len(sEvent) > MAX_MSG_LENGTH Then
                sEvent = Microsoft.VisualBasic.Left(sEvent, MAX_MSG_LENGTH) & " ..."
            End If

            eventLogEx.WriteEntry(sEvent, eType)
        End Using
    End Sub

    ''' <summary>
    ''' The COM object is late-bound by ProgID. Under On Error Resume Next a failed CreateObject
    ''' leaves obj as Nothing and is reported as False plus a message holding the error number and
    ''' description, instead of as an exception.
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

    ''' <summary>
    ''' Compares byte by byte. If either array is Nothing the result is False, even when both are
    ''' Nothing. Two empty arrays compare equal because the loop never runs.
    ''' </summary>
    Public Shared Function BinaryDataIsSame(bData1() As Byte, bData2() As Byte) As Boolean
        If bData1 Is Nothing Or bData2 Is Nothing Then
            Return False
        End If

        If bData1.Length <> bData2.Length Then
            Return False
        End If

        For i As Long = 0 To bData1.Length - 1
            If bData1(i) <> bData2(i) Then
                Return False
            End If
        Next

        Return True
    End Function

    'This routine creates the file if it doesn't already exist, and overwrites it if it does.
    Public Shared Sub WriteBinaryFile(ByVal strPath As String, ByVal bData() As Byte)
        Dim sMsg As String = ""

        Try
            Using fileStream As New System.IO.FileStream(strPath, System.IO.FileMode.Create)
                fileStream.Write(bData, 0, bData.Length)
                fileStream.Close()
            End Using

        Catch exp As Exception
            sMsg = "Error writing data to file '" & strPath & "': " & exp.Message
        End Try

        ' Any failure, including a failure to open the file, is turned into a message and passed
        ' to RaiseError. The problem is therefore both logged and raised as a VB error numbered
        ' vbObjectError + 513.
        If sMsg <> "" Then
            RaiseError("WriteBinaryFile", sMsg)
        End If
    End Sub

    ''' <summary>
    ''' Writes an Error entry to the event log first and then raises. The raised description is
    ''' prefixed with "(Error in: source)", so callers see where it came from.
    ''' </summary>
    Public Shared Sub RaiseError(strSource As String, strDescription As String)
        WriteToEventLog("Error in: " & strSource & ", " & strDescription, EventLogEntryType.Error)
        Err.Raise(vbObjectError + 513, strSource, "(Error in: " & strSource & "),  " & strDescription)
    End Sub

    ''' <summary>
    ''' Unlike the two-argument overload, this writes nothing to the event log, and the error source
    ''' becomes "Class.Function", for example "MyFunctions.CreatePath".
    ''' </summary>
    Public Shared Sub RaiseError(strFunction As String, strDescription As String, strClass As String)
        Err.Raise(vbObjectError + 513, strClass & "." & strFunction, strDescription)
    End Sub

    ''' <summary>
    ''' Accepts only the digits 0-9. Signs, decimal points and spaces make it False, so "-1" and
    ''' "1.5" are rejected, and an empty string is also False.
    ''' </summary>
    Public Shared Function IsNumeric(str As String) As Boolean
        If str = "" Then
            Return False
        End If

        Dim c As String
        For i As Long = 1 To Len(str)
            c = Mid(str, i, 1)
            If c < "0" Or c > "9" Then
                Return False
            End If
        Next

        Return True
    End Function

    'Returns true if everything in the string is a 0-9, a-z, A-Z, or is in the passed array of valid others
    Public Shared Function IsAlphaNumeric(str As String,
                                          Optional arrOtherValidChars As String() = Nothing,
                                          Optional ByRef intCharCount As Integer = 0,
                                          Optional ByRef intNumberCount As Integer = 0) As Boolean

        ' The Hashtable serves as a set of the extra allowed characters. Each test looks up a
        ' single character, so an entry longer than one character can never match.
        Dim htOthers As New Hashtable

        ' The counts are reset before the empty-string check, so an empty input returns False with
        ' both counts at zero.
        intCharCount = 0
        intNumberCount = 0

        'Copy array into hash table
        If Not arrOtherValidChars Is Nothing Then
            Dim strChar As String

            For i As Long = 0 To UBound(arrOtherValidChars)
                strChar = arrOtherValidChars(CInt(i))
                If Not htOthers.ContainsKey(strChar) Then htOthers.Add(strChar, strChar)
            Next
        End If

        If str = "" Then
            Return False
        End If

        Dim c As String
        For i As Long = 1 To Len(str)
            c = Mid(str, CInt(i), 1)
            If c >= "0" And c <= "9" Then
                intNumberCount += 1
            ElseIf c >= "A" And c <= "Z" Or c >= "a" And c <= "z" Then
                intCharCount += 1
            ElseIf Not htOthers.ContainsKey(c) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Only the unaccented ASCII letters pass. An empty string, digits, spaces or accented letters
    ''' give False.
    ''' </summary>
    Public Shared Function IsAlphabetic(str As String) As Boolean
        If str = "" Then
            Return False
        End If

        Dim c As String
        For i As Long = 1 To Len(str)
            c = Mid(str, CInt(i), 1)
            If c >= "A" And c <= "Z" Or c >= "a" And c <= "z" Then
                'OK
            Else
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the DataSet exists and holds at least one table, even if that table has no
    ''' rows.
    ''' </summary>
    Public Shared Function HasTable(ByRef ds As DataSet) As Boolean
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function DeletePath(strPath As String, Optional ByRef strError As String = "") As Boolean
        Dim di As DirectoryInfo

        strError = ""
        ' GetValidPathString turns slashes into separators and guarantees exactly one trailing
        ' separator, which the next step strips. For example "c:/temp/" becomes "c:\temp\" and
        ' then "c:\temp". An empty input stays empty and ends up in the exception branch.
        strPath = GetValidPathString(strPath)
        If strPath <> "" Then
            strPath = Left(strPath, Len(strPath) - 1) 'Remove trailing "\"
        End If

        Try
            di = New DirectoryInfo(strPath)
            If Not di.Exists Then
                strError = "path not found"
                di = Nothing
                Return False
            End If

            ' The delete is recursive and removes all contents. A folder that does not exist is
            ' reported as "path not found" and does not raise an exception.
            di.Delete(True) 'Recurse
        Catch exp As Exception
            strError = "Exception raised: " & exp.Message
            di = Nothing
            Return False
        End Try

        di = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Failures are raised through the three-argument RaiseError, so they are not written to the
    ''' event log. Creating a folder that already exists is not an error.
    ''' </summary>
    Public Shared Sub CreatePath(di As DirectoryInfo, Optional strErrorPrefix As String = "")
        Dim sMsg As String = ""
        Dim strPath As String = di.FullName

        On Error Resume Next

        di.Create()
        If Err.Number <> 0 Then
            sMsg = "Error creating path: '" & strPath & "'; #" & Err.Number & ", " & Err.Description
            If strErrorPrefix <> "" Then
                sMsg = strErrorPrefix & " " & sMsg
            End If
        End If

        On Error GoTo 0

        If sMsg <> "" Then
            RaiseError("CreatePath", sMsg, CLASS_NAME)
        End If
    End Sub

    ''' <summary>
    ''' MoveTo does not replace an existing destination, so that case, like a missing source, comes
    ''' back as False with the exception text.
    ''' </summary>
    Public Shared Function MoveFile(strOrigPath As String, strNewPath As String, ByRef strError As String) As Boolean
        Dim fi As FileInfo

        strError = ""

        Try
            fi = New FileInfo(strOrigPath)
            fi.MoveTo(strNewPath)
        Catch exp As Exception
            strError = "Exception raised moving file '" & strOrigPath & "' to '" & strNewPath & "': " & exp.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Overwriting is on by default. Passing False makes an existing destination fail with the
    ''' exception text in strError.
    ''' </summary>
    Public Shared Function CopyFile(strOrigPath As String, strNewPath As String, ByRef strError As String, Optional fOverwriteExisting As Boolean = True) As Boolean
        Dim fi As FileInfo

        strError = ""

        Try
            fi = New FileInfo(strOrigPath)
            fi.CopyTo(strNewPath, fOverwriteExisting)
        Catch exp As Exception
            strError = "Exception raised copying file '" & strOrigPath & "' to '" & strNewPath & "': " & exp.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Exists returns False for a missing folder rather than throwing. The error branch only
    ''' catches a failure while checking, which is raised without being logged.
    ''' </summary>
    Public Shared Function PathExists(di As DirectoryInfo, Optional strErrorPrefix As String = "") As Boolean
        Dim sMsg As String = ""
        Dim strPath As String = di.FullName
        Dim fExists As Boolean = False

        On Error Resume Next

        If di.Exists Then fExists = True

        If Err.Number <> 0 Then
            sMsg = "Error checking for path: '" & strPath & "'; #" & Err.Number & ", " & Err.Description
            If strErrorPrefix <> "" Then
                sMsg = strErrorPrefix & " " & sMsg
            End If
        End If

        On Error GoTo 0

        If sMsg <> "" Then
            RaiseError("PathExists", sMsg, CLASS_NAME)
        End If

        Return fExists
    End Function

    ''' <summary>
    ''' Backslashes count as slashes. A string is a URL if it starts with a single slash, or if it
    ''' has neither a leading slash nor a colon. "/a/b" gives True, "//srv/x" gives False and "c:\x"
    ''' gives False. "file.txt" gives True with fIsFileNameOnly set, while "a/b" gives True with it
    ''' clear.
    ''' </summary>
    Public Shared Function IsUrl(strPath As String, Optional ByRef fIsFileNameOnly As Boolean = False) As Boolean
        Dim f As Boolean = False

        fIsFileNameOnly = False

        strPath = Replace(strPath, "\", "/") 'replace backslash with slash

        If True Then
            If Left(strPath, 1) = "/" Then
                If Left(strPath, 2) <> "//" Then 'Double leading slash is OK for Torvodor (but not neceesarily Microsoft)
                    f = True
                End If
            ElseIf InStr(1, strPath, ":") = 0 Then 'No leading slash and no colon
                f = True
                'We also check to see if there is a slash. If there is not, it is a file name only, which is OK for UNC paths. If there is
                '  a slash in the string it is missing the leading slash and should be treated like any other form of UNC.
                If FilePathOnly(strPath) = "" Then
                    fIsFileNameOnly = True
                End If
            End If
        End If

        Return f
    End Function

    ''' <summary>
    ''' An empty input is returned unchanged rather than as a lone separator. This lets DeletePath
    ''' skip stripping the trailing separator.
    ''' </summary>
    Public Shared Function GetValidPathString(strPath As String) As String
        If strPath = "" Then
            Return ""
        End If

        strPath = Replace(strPath, "/", Path.DirectorySeparatorChar) 'replace forward slash with the platform's separator
        ' "c:/temp" becomes "c:\temp\" on Windows.
        If Right(strPath, 1) <> Path.DirectorySeparatorChar Then strPath = strPath & Path.DirectorySeparatorChar 'add separator if not present

        Return strPath
    End Function

    Public Shared Function GetValidUrlString(strUrl As String) As String
        If strUrl = "" Then
            Return ""
        End If

        strUrl = Replace(strUrl, "\", "/") 'replace backslash with slash
        ' Works like GetValidPathString but toward forward slashes, so "a\b" becomes "a/b/". Empty
        ' input stays empty.
        If Right(strUrl, 1) <> "/" Then strUrl = strUrl & "/" 'add forward slash if not present

        Return strUrl
    End Function

    ''' <summary>
    ''' Splits on a backslash after forward slashes are converted, whatever the platform separator
    ''' is. "c:/dir/file.txt" gives "file.txt", and a string ending in a slash gives "".
    ''' </summary>
    Public Shared Function FileNameOnly(strPath As String) As String
        strPath = Replace(strPath, "/", "\")

        'Now separate the path from the file name 
        Dim lngPos As Integer = InStrRev(strPath, "\")
        If lngPos = 0 Then
            Return strPath
        End If

        Return Right(strPath, Len(strPath) - lngPos)
    End Function

    Public Shared Function FilePrefixOnly(strPath As String) As String
        'Gets file prefix only (no path or extension) 
        strPath = FileNameOnly(strPath)

        'Now separate the prefix from the suffix 
        Dim lngPos As Integer = InStrRev(strPath, ".")
        If lngPos = 0 Then
            Return strPath
        End If

        ' Splits at the last dot, so "archive.tar.gz" gives "archive.tar" and ".hidden" gives "".
        Return Left(strPath, lngPos - 1)
    End Function

    Public Shared Function FileExtensionOnly(strFile As String) As String
        'Gets file extension only (no path or prefix) 
        strFile = FileNameOnly(strFile)

        'Now separate the prefix from the suffix 
        Dim lngPos As Integer = InStrRev(strFile, ".")
        If lngPos = 0 Then
            Return ""
        End If

        ' Dots in folder names are ignored because the path is removed first. "c:\v1.2\readme"
        ' gives "" and "archive.tar.gz" gives "gz".
        Return Right(strFile, Len(strFile) - lngPos)
    End Function

    ''' <summary>
    ''' With no separator, InStrRev returns 0 and the result is "". IsUrl relies on this to detect a
    ''' bare file name. On Windows, "c:/a/b.txt" gives "c:\a\".
    ''' </summary>
    Public Shared Function FilePathOnly(strPath As String) As String
        'Gets path only (no file prefix or extension) 
        strPath = Replace(strPath, "/", Path.DirectorySeparatorChar)

        'Now separate the path from the file name 
        Dim lngPos As Integer = InStrRev(strPath, Path.DirectorySeparatorChar)

        'Return part up to and including the separator
        Return Left(strPath, lngPos)
    End Function

    ''' <summary>
    ''' DBNull, Nothing and values that CStr cannot convert all become "", so callers never get an
    ''' exception from this routine.
    ''' </summary>
    Public Shared Function GetString(vntValue As Object) As String
        If IsDBNull(vntValue) Then
            Return ""
        End If

        If vntValue Is Nothing Then
            Return ""
        End If

        Dim str As String = ""

        On Error Resume Next

        str = CStr(vntValue)
        ' A nonzero error number is treated as True here, so any conversion failure returns "".
        If Err.Number Then
            Return ""
        End If

        'Turn error handling back on
        On Error GoTo 0

        Return str
    End Function

    ''' <summary>
    ''' A malformed or Nothing string makes the Guid constructor fail. In that case False is
    ''' returned and gValue keeps its previous value.
    ''' </summary>
    Public Shared Function GetGuid(strValue As String, ByRef gValue As System.Guid) As Boolean
        On Error Resume Next

        gValue = New System.Guid(strValue)
        If Err.Number Then
            Return False
        End If

        On Error GoTo 0

        Return True
    End Function

    ''' <summary>
    ''' CLng rounds halves to the even number, so "2.5" gives 2 and "3.5" gives 4. Overflow,
    ''' non-numeric text and DBNull return False and leave lngValue unchanged.
    ''' </summary>
    Public Shared Function GetLong(vntValue As Object, ByRef lngValue As Long) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        Dim fSuccess As Boolean = True

        On Error Resume Next

        lngValue = CLng(vntValue)
        If Err.Number Then
            fSuccess = False
        End If

        On Error GoTo 0

        Return fSuccess
    End Function

    ''' <summary>
    ''' Behaves like GetLong but within the Integer range, so "3000000000" returns False.
    ''' </summary>
    Public Shared Function GetInt(vntValue As Object, ByRef intValue As Integer) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        Dim fSuccess As Boolean = True

        On Error Resume Next

        intValue = CInt(vntValue)
        If Err.Number Then
            fSuccess = False
        End If

        On Error GoTo 0

        Return fSuccess
    End Function

    ''' <summary>
    ''' Behaves like GetLong but for Single. Fractions are kept, with Single precision.
    ''' </summary>
    Public Shared Function GetSingle(vntValue As Object, ByRef numValue As Single) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        Dim fSuccess As Boolean = True

        On Error Resume Next

        numValue = CSng(vntValue)
        If Err.Number Then
            fSuccess = False
        End If

        On Error GoTo 0

        Return fSuccess
    End Function

    ''' <summary>
    ''' Apart from a Nothing input, lngValue is set to -1 whenever the result is False. For example
    ''' "0" or "-5" gives False and -1, while "12" gives True and 12.
    ''' </summary>
    Public Shared Function GetPositiveLong(vntValue As Object, ByRef lngValue As Long) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If

        lngValue = -1
        GetPositiveLong = False

        Dim lngTempValue As Long
        If GetLong(vntValue, lngTempValue) Then
            If lngTempValue > 0 Then
                lngValue = lngTempValue
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' The text is trimmed and compared without regard to case. Unrecognised text, including an
    ''' empty string, returns False and leaves fValue untouched.
    ''' </summary>
    Public Shared Function GetBool(strValue As String, ByRef fValue As Boolean) As Boolean
        GetBool = False

        strValue = Trim(LCase(strValue))

        Select Case strValue
            Case "t", "true", "y", "yes"
                fValue = True
                GetBool = True
            Case "f", "false", "n", "no"
                fValue = False
                GetBool = True
        End Select
    End Function

    ''' <summary>
    ''' IsDate and CDate parse with the current culture, so the same text can give different dates,
    ''' or fail, under different regional settings.
    ''' </summary>
    Public Shared Function GetDate(strValue As String, ByRef dtDate As Date) As Boolean
        If IsDate(strValue) Then
            dtDate = CDate(strValue)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Escapes text for a JavaScript string literal in either quote style. Backslashes must be
    ''' doubled first, or the backslashes added before quotes would be doubled as well. For example
    ''' it's becomes it\'s. Only CR-LF pairs become \r\n, so a lone CR or LF is left as it is.
    ''' </summary>
    Public Shared Function GetJSString(str)
        str = Replace(str, "\", "\\")
        str = Replace(str, "'", "\'")
        str = Replace(str, """", "\""")
        str = Replace(str, vbCrLf, "\r\n")

        GetJSString = str
    End Function

End Class
