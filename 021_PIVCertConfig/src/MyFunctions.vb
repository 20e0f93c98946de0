' Shared helpers for the configuration tool. They cover file reading and writing, message boxes
' and raised errors, character-class checks, path and URL string handling, lenient conversions
' from Object values, and two database routines. Most helpers use On Error Resume Next and check
' Err.Number instead of throwing, reporting failure through a False return and often an error
' string. WriteBinaryFile instead turns exceptions into an Err.Raise through RaiseError.
' DetailLogEvent first looks up this machine's site, then writes an audit row through a stored
' procedure using operator data from GlobalResource.Instance.
Imports System.IO
Imports DalbeTia.Common
Imports DalbeTia.Common.Database

Friend Class MyFunctions

    ''' <summary>
    ''' Row name looked up in the MiscProperties table by IsDetailedLoggingEnabled.
    ''' </summary>
    Public Const MiscProperty_Name_EnableDetailedLogging As String = "EnableDetailedLogging"

    ''' <summary>
    ''' Both outputs are reset first, so on a False return strText is empty and strError holds the
    ''' file name, error number and description.
    ''' </summary>
    Public Shared Function LoadTextFile(ByVal strFile As String, ByRef strText As String, ByRef strError As String) As Boolean
        strError = ""
        strText = ""
        On Error Resume Next
        ' Under Resume Next a failing constructor does not throw; the failure only shows in
        ' Err.Number, which is checked right after.
        Dim objReader As New System.IO.StreamReader(strFile)
        If Err.Number <> 0 Then
            strError = "Error opening file: '" & strFile & "'; #" & Err.Number & ", " & Err.Description
            objReader.Close()
            Return False
        End If
        strText = objReader.ReadToEnd
        If Err.Number <> 0 Then
            strError = "Error reading text from file: '" & strFile & "'; #" & Err.Number & ", " & Err.Description
            objReader.Close()
            Return False
        End If
        objReader.Close()
        On Error GoTo 0
        Return True
    End Function

    Public Shared Sub ShowError(ByVal strError As String, ByVal strTitle As String)
        MsgBox(strError, MsgBoxStyle.Critical, strTitle)
    End Sub

    Public Shared Sub ShowInfo(ByVal strInfo As String, ByVal strTitle As String)
        MsgBox(strInfo, MsgBoxStyle.Information, strTitle)
    End Sub

    ''' <summary>
    ''' Returns the folder of the executing assembly with its trailing backslash, e.g.
    ''' "C:\Tool\app.exe" gives "C:\Tool\".
    ''' </summary>
    Public Shared Function AppPath() As String

        Dim strAssemblyFile As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Return FilePathOnly(strAssemblyFile)

    End Function

    ''' <summary>
    ''' Late-binds a COM object by ProgID; on failure obj stays Nothing and the message names the
    ''' ProgID.
    ''' </summary>
    Public Shared Function MyCreateObject(ByVal strProgId As String, ByRef obj As Object, ByRef strError As String) As Boolean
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
    ''' Either array being Nothing gives False, even when both are; otherwise the arrays must match
    ''' in length and in every byte.
    ''' </summary>
    Public Shared Function BinaryDataIsSame(ByVal bData1 As Byte(), ByVal bData2 As Byte()) As Boolean
        If bData1 Is Nothing Or bData2 Is Nothing Then Return False
        If bData1.Length <> bData2.Length Then Return False
        For i As Long = 0 To bData1.Length - 1
            If bData1(i) <> bData2(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' FileMode.Create truncates an existing file. A Nothing bData throws inside the Try and is
    ''' reported the same way as an I/O error.
    ''' </summary>
    Public Shared Sub WriteBinaryFile(ByVal strPath As String, ByVal bData As Byte())
        Dim strError As String = ""
        Try
            Using myFile As New FileStream(strPath, FileMode.Create)
                myFile.Write(bData, 0, bData.Length)
                myFile.Close()
            End Using
        Catch ex As Exception
            strError = "Error writing data to file '" & strPath & "': " & ex.Message
        End Try

        If strError <> "" Then
            ' Caught exceptions resurface as a VB Err error numbered vbObjectError + 513, with the
            ' path in the description.
            RaiseError("WriteBinaryFile", strError)
        End If
    End Sub

    ''' <summary>
    ''' Both overloads raise number vbObjectError + 513. This one puts the source into the
    ''' description. The overload below sets Source to "Class.Function" and leaves the description
    ''' as given.
    ''' </summary>
    Public Shared Sub RaiseError(ByVal strSource As String, ByVal strDescription As String)
        Err.Raise(vbObjectError + 513, strSource, "(Error in: " & strSource & "),  " & strDescription)
    End Sub

    Public Shared Sub RaiseError(ByVal strFunction As String, ByVal strDescription As String, ByVal strClass As String)
        Err.Raise(vbObjectError + 513, strClass & "." & strFunction, strDescription)
    End Sub

    ''' <summary>
    ''' Accepts only the ASCII digits 0 to 9, so "-3", "1.5" and " 7" return False, as does "".
    ''' Inside this class an unqualified IsNumeric binds to this method rather than the VB runtime
    ''' one.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal str As String) As Boolean

        If str = "" Then Return False

        Dim strCh As String

        For i As Long = 1 To Len(str)
            strCh = Mid(str, i, 1)
            If (strCh < "0") Or (strCh > "9") Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Letters A–Z/a–z and digits are counted into the ByRef totals. Any single-character string in
    ''' arrOtherValidChars is also allowed but not counted. Example: "ab-12" with {"-"} gives True,
    ''' intCharCount 2, intNumberCount 2.
    ''' </summary>
    Public Shared Function IsAlphaNumeric(ByVal str As String, Optional ByVal arrOtherValidChars() As String = Nothing, Optional ByRef intCharCount As Integer = 0, Optional ByRef intNumberCount As Integer = 0) As Boolean
        Dim hshOtherValidChars As New Hashtable
        Dim strCh As String
        intCharCount = 0
        intNumberCount = 0

        If Not (arrOtherValidChars Is Nothing) Then
            For i As Long = 0 To UBound(arrOtherValidChars)
                strCh = arrOtherValidChars(i)
                ' The hashtable drops duplicate entries; entries longer than one character can
                ' never match, since each tested strCh is a single character.
                If Not hshOtherValidChars.ContainsKey(strCh) Then
                    hshOtherValidChars.Add(strCh, strCh)
                End If
            Next
        End If

        ' The counts are reset before this check, so "" returns False with both counts 0. An early
        ' False leaves counts covering only the characters before the failing one.
        If str = "" Then Return False

        For i As Long = 1 To Len(str)
            strCh = Mid(str, i, 1)
            If (strCh >= "0") And (strCh <= "9") Then
                intNumberCount = intNumberCount + 1
            ElseIf ((strCh >= "A") And (strCh <= "Z")) Or ((strCh >= "a") And (strCh <= "z")) Then
                intCharCount = intCharCount + 1
            ElseIf hshOtherValidChars.ContainsKey(strCh) Then
                'valid char
            Else
                Return False
            End If
        Next
        Return True
    End Function

    Public Shared Function IsAlphabetic(ByVal str As String) As Boolean
        If str = "" Then Return False

        Dim strCh As String

        For i As Long = 1 To Len(str)
            strCh = Mid(str, i, 1)
            If ((strCh >= "A") And (strCh <= "Z")) Or ((strCh >= "a") And (strCh <= "z")) Then
                'OK
            Else
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' True when the DataSet exists and has at least one table; rows are not checked.
    ''' </summary>
    Public Shared Function HasTable(ByRef ds As System.Data.DataSet) As Boolean
        If ds Is Nothing Then Return False
        If ds.Tables.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function IsUrl(ByVal strPath As String, Optional ByRef fIsFileNameOnly As Boolean = False) As Boolean
        Dim strFile, strLeft2 As String
        IsUrl = False
        fIsFileNameOnly = False
        strPath = Replace(strPath, "\", "/")

        If True = (Left(strPath, 1) = "/") Then
            strLeft2 = Left(strPath, 2)
            If strLeft2 = "//" Then
                'url
            Else
                IsUrl = True
            End If
        Else
            If True = (InStr(1, strPath, ":") > 0) Then
                'url
            Else
                IsUrl = True
                ' FilePathOnly returns "" when there is no separator, which marks a bare file
                ' name.
                strFile = FilePathOnly(strPath)
                If strFile = "" Then fIsFileNameOnly = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Converts "/" to "\" and ensures one trailing backslash: "a/b" gives "a\b\". An empty input
    ''' stays "" rather than becoming "\".
    ''' </summary>
    Public Shared Function GetValidPathString(ByVal strPath As String) As String
        If strPath = "" Then Return ""
        strPath = Replace(strPath, "/", "\")
        If Not (Right(strPath, 1) = "\") Then
            strPath = strPath & "\"
        End If
        Return strPath
    End Function

    ''' <summary>
    ''' Mirror of GetValidPathString for URLs: "a\b" gives "a/b/", and "" stays "".
    ''' </summary>
    Public Shared Function GetValidUrlString(ByVal strUrl As String) As String
        If strUrl = "" Then Return ""
        strUrl = Replace(strUrl, "\", "/")
        If Not (Right(strUrl, 1) = "/") Then
            strUrl = strUrl & "/"
        End If
        Return strUrl
    End Function

    ''' <summary>
    ''' Either slash kind counts as a separator: "d/e\f.txt" gives "f.txt"; with no separator the
    ''' whole string is returned.
    ''' </summary>
    Public Shared Function FileNameOnly(ByVal strPath As String) As String
        Dim intPos As Integer
        strPath = Replace(strPath, "/", "\")
        intPos = InStrRev(strPath, "\")
        If intPos = 0 Then Return strPath
        Return Right(strPath, Len(strPath) - intPos)
    End Function

    ''' <summary>
    ''' Runs FileNameOnly first so dots in folder names are ignored, then cuts at the last dot:
    ''' "x.d\a.tar.gz" gives "a.tar".
    ''' </summary>
    Public Shared Function FilePrefixOnly(ByVal strPath As String) As String
        Dim intPos As Integer
        strPath = FileNameOnly(strPath)
        intPos = InStrRev(strPath, ".")
        If intPos = 0 Then Return strPath
        Return Left(strPath, intPos - 1)
    End Function

    ''' <summary>
    ''' Text after the last dot of the file name, e.g. "a.tar.gz" gives "gz"; no dot gives "".
    ''' </summary>
    Public Shared Function FileExtensionOnly(ByVal strFile As String) As String
        Dim intPos As Integer
        strFile = FileNameOnly(strFile)
        intPos = InStrRev(strFile, ".")
        If intPos = 0 Then
            FileExtensionOnly = ""
            Exit Function
        End If
        FileExtensionOnly = Right(strFile, Len(strFile) - intPos)
    End Function

    ''' <summary>
    ''' Keeps everything up to and including the last separator, normalised to "\": "x/y.txt" gives
    ''' "x\"; with no separator Left(…, 0) gives "".
    ''' </summary>
    Public Shared Function FilePathOnly(ByVal strPath As String) As String
        Dim intPos As Integer
        strPath = Replace(strPath, "/", "\")
        intPos = InStrRev(strPath, "\")
        Return Left(strPath, intPos)
    End Function

    ''' <summary>
    ''' DBNull and Nothing both map to "". Any other value goes through implicit string conversion,
    ''' and a failing conversion also yields "".
    ''' </summary>
    Public Shared Function GetString(ByVal vntValue As Object) As String
        Dim str As String
        If IsDBNull(vntValue) Then
            Return ""
        Else
            If vntValue Is Nothing Then
                Return ""
            Else
                str = ""
                On Error Resume Next
                str = vntValue
                If Err.Number <> 0 Then
                    Return ""
                End If
                On Error GoTo 0
                Return str
            End If
        End If
    End Function

    ''' <summary>
    ''' Nothing returns False before lngValue is touched, while DBNull fails the conversion and
    ''' returns False. Implicit conversion rounds, so "12.6" gives 13. When False is returned,
    ''' lngValue should not be relied on.
    ''' </summary>
    Public Shared Function GetLong(ByVal vntValue As Object, ByRef lngValue As Long) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If
        Dim fSuccess As Boolean = True
        On Error Resume Next
        lngValue = vntValue
        If Err.Number <> 0 Then
            fSuccess = False
        End If
        On Error GoTo 0
        Return fSuccess
    End Function

    ''' <summary>
    ''' Same pattern as GetLong. A value outside Integer range, such as 3000000000, raises an
    ''' overflow that becomes False.
    ''' </summary>
    Public Shared Function GetInt(ByVal vntValue As Object, ByRef intValue As Integer) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If
        Dim fSuccess As Boolean = True
        On Error Resume Next
        intValue = vntValue
        If Err.Number <> 0 Then
            fSuccess = False
        End If
        On Error GoTo 0
        Return fSuccess
    End Function

    ''' <summary>
    ''' Same pattern for Single; non-numeric text such as "abc" gives False.
    ''' </summary>
    Public Shared Function GetSingle(ByVal vntValue As Object, ByRef numValue As Single) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If
        Dim fSuccess As Boolean = True
        On Error Resume Next
        numValue = vntValue
        If Err.Number <> 0 Then
            fSuccess = False
        End If
        On Error GoTo 0
        Return fSuccess
    End Function

    ''' <summary>
    ''' Succeeds only for values strictly above zero: "42" gives True and 42, while "0" or "-5" give
    ''' False with lngValue set to -1. A Nothing input returns before the -1 is assigned.
    ''' </summary>
    Public Shared Function GetPositiveLong(ByVal vntValue As Object, ByRef lngValue As Long) As Boolean
        If IsNothing(vntValue) Then
            Return False
        End If
        Dim fSuccess As Boolean = False
        Dim lng As Long
        lngValue = -1
        If MyFunctions.GetLong(vntValue, lng) Then
            If lng > 0 Then
                lngValue = lng
                fSuccess = True
            End If
        End If
        Return fSuccess
    End Function

    ''' <summary>
    ''' Case-insensitive and trimmed. Anything outside the two lists, including "1" and "0", returns
    ''' False and leaves fValue unchanged.
    ''' </summary>
    Public Shared Function GetBool(ByVal strValue As String, ByRef fValue As Boolean) As Boolean
        strValue = Trim(LCase(strValue))
        Dim fSuccess As Boolean = False
        Select Case strValue
            Case "t", "true", "y", "yes"
                fValue = True
                fSuccess = True
            Case "f", "false", "n", "no"
                fValue = False
                fSuccess = True
        End Select
        Return fSuccess
    End Function

    Public Shared Sub WriteLog(ByVal log As String)
        Dim strCASConfigPath As String
        ' The log file sits in the process's current directory, which need not match AppPath.
        strCASConfigPath = Environment.CurrentDirectory & "\CCServerConfig.txt"
        If Not System.IO.File.Exists(strCASConfigPath) Then
            'Create a file to write to.
            Dim sw As System.IO.FileStream = System.IO.File.Create(strCASConfigPath)
            sw.Close()
        End If
        ' Each call appends the text plus a line terminator.
        Using sw As System.IO.StreamWriter = System.IO.File.AppendText(strCASConfigPath)
            sw.WriteLine(log)
            sw.Close()
        End Using
    End Sub

    ''' <summary>
    ''' IsDate and CDate follow the current culture's date formats; on False dtDate is left
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetDate(ByVal strValue As String, ByRef dtDate As Date) As Boolean
        If IsDate(strValue) Then
            dtDate = CDate(strValue)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Escapes text for a JavaScript string literal. Backslashes are doubled first so the escapes
    ''' added afterwards are not doubled again: a'b\c gives a\'b\\c. Only CR-LF pairs become \r\n.
    ''' </summary>
    Public Shared Function GetJSString(ByVal str) As Object
        str = Replace(str, "\", "\\")
        str = Replace(str, "'", "\'")
        str = Replace(str, """", "\""")
        str = Replace(str, vbCrLf, "\r\n")
        Return str
    End Function
    Public Shared Function IsDetailedLoggingEnabled() As Boolean
        Try

            ' The name comes from the constant above, not from caller input.
            Dim strQuery As String = "select [Value] from MiscProperties where [name]=N'" & MiscProperty_Name_EnableDetailedLogging & "'"
            Using DB As New SqlServerDatabaseOperation()
                DB.CommandType = CommandType.Text
                DB.CommandText = strQuery
                ' True only when the trimmed value is exactly "1". Convert.ToString turns a null
                ' or DBNull result into "", which gives False.
                Return IIf(Convert.ToString(DB.ExecuteScalar()).Trim = "1", True, False)
            End Using
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Writes one operator audit record. It first finds this machine's site through Workstations
    ''' joined to Sites, then calls sp_InsertOperatorDetailLog with operator and workstation data
    ''' and the current local time.
    ''' </summary>
    Public Shared Sub DetailLogEvent(ByVal ActionTaken As String, ByVal ObjectName As String,
                                    ByVal ObjectID As Long, ByVal ObjectValue As String, Optional ByVal Reason As String = "")
        Try
            Dim SecurityDomain As String = String.Empty
            Dim SecurityDomainID As Integer
            Using DB As New SqlServerDatabaseOperation()
                DB.CommandType = CommandType.Text
                DB.CommandText = "select sites.SiteID, sites.SiteDescr from Workstations inner join Sites on Workstations.SiteID = sites.SiteID Where WorkstationName = @WorkstationName"
                DB.Parameters.Clear()
                DB.Parameters.AddWithValue("@WorkstationName", Environment.MachineName)
                Dim dt As DataTable = DB.ExecuteDataTable
                ' If no row matches, SecurityDomain stays empty and SecurityDomainID stays 0. If
                ' several match, the last row wins.
                For Each row As DataRow In dt.Rows
                    SecurityDomain = row("SiteDescr").ToString
                    SecurityDomainID = row("SiteID").ToString
                Next
            End Using
            Using SP As New SqlServerDatabaseOperation()
                SP.CommandType = CommandType.StoredProcedure
                SP.CommandText = "sp_InsertOperatorDetailLog"
                SP.Parameters.Clear()
                SP.Parameters.AddWithValue("@SecurityDomain", SecurityDomain)
                SP.Parameters.AddWithValue("@SecurityDomainID", SecurityDomainID)
                SP.Parameters.AddWithValue("@OperatorName", GlobalResource.Instance.OperatorName)
                SP.Parameters.AddWithValue("@OperatorID", GlobalResource.Instance.OperatorID)
                SP.Parameters.AddWithValue("@WorkstationName", Environment.MachineName)
                SP.Parameters.AddWithValue("@WorkstationID", GlobalResource.Instance.WorkstationID)
                SP.Parameters.AddWithValue("@DateTime", Date.Now)
                ' ActionTaken and ObjectName are cut to 256 characters; ObjectValue and Reason are
                ' passed at full length.
                SP.Parameters.AddWithValue("@ActionTaken", Left(ActionTaken, 256))
                SP.Parameters.AddWithValue("@ObjectName", Left(ObjectName, 256))
                SP.Parameters.AddWithValue("@ObjectID", ObjectID)
                SP.Parameters.AddWithValue("@ObjectValue", ObjectValue)
                SP.Parameters.AddWithValue("@Reason", Reason)
                Dim written As Boolean
                ' The result is coerced to Boolean; a result that converts to False, such as 0, is
                ' reported through Log.Logger instead of raising.
                written = SP.ExecuteNonQuery
                If Not written Then
                    Log.Logger.Instance.WriteLog("Error Logging" & ActionTaken)
                End If
            End Using



        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
