' Holds the listener's process-wide configuration and runtime state as module-level globals, plus
' shared helpers for logging, log rotation, assembly version lookup and turning a byte array into
' a date. Log filters a message by level and formats one line, then WriteToLog appends it under
' the g_mFile mutex. Once the file reaches g_lngMaxLogFileSize megabytes, WriteToLog calls
' ClearAndSaveLogFiles to shift the log into numbered backups. InitGlobalVars resets most of the
' globals and closes both g_mFile and g_mThreadCount, leaving them Nothing, so g_mFile must be
' assigned a new Mutex before WriteToLog runs, because WriteToLog waits on it without a null
' check.
Imports EnrollmentListener.MyFunctions
Imports System.Net.Sockets
Imports System.Threading
Imports VelConfig
Imports System.Xml

Module MyGlobals
    Public Const APP_NAME As String = "Torvodor EnrollmentListener Process"
    Public Const LOG_FILE As String = "EnrollmentListenerLog.txt"
    Public Const VELOCITY_LOG_APP_NAME As String = "EnrollmentListener"
    Public Const CERT_VALIDATOR_DLL As String = "CertValidator.dll"

    ''' <summary>
    ''' Stays _UNDEFINED_ until InitGlobalVars stores the mode passed in.
    ''' </summary>
    Public g_eCCServerMode As CConfig.enCCServerMode = CConfig.enCCServerMode._UNDEFINED_
    Public g_ndConfigRoot As XmlNode = Nothing
    Public g_ndCertCheckConfigRoot As XmlNode = Nothing
    Public g_ndFascnConfigRoot As XmlNode = Nothing
    Public g_ndVelocityConfigRoot As XmlNode = Nothing
    Public g_ndPamConfigRoot As XmlNode = Nothing
    Public g_ndUuidConfigRoot As XmlNode = Nothing
    ''' <summary>
    ''' InitGlobalVars assigns the other six config roots but does not touch this one.
    ''' </summary>
    Public g_ndFRTCCheckConfigRoot As XmlNode = Nothing

    Public g_objInit As CInitInfo = Nothing
    ''' <summary>
    ''' InitGlobalVars closes this mutex only when called with fIgnoreInitInfoMutex = False.
    ''' </summary>
    Public g_mInitInfo As Mutex
    Public g_objCertCheckInit As CInitInfo = Nothing

    ''' <summary>
    ''' -1 and an empty IP mean no listening endpoint has been set yet; InitGlobalVars puts both
    ''' values back.
    ''' </summary>
    Public g_intPort As Integer = -1
    Public g_strIP As String = ""

    Public g_intCertCheckPort = -1
    Public g_sckCertCheck As TcpListener

    Public g_fShutdown As Boolean = False

    ''' <summary>
    ''' Serialises the log file between WriteToLog and ClearAndSaveLogFiles.
    ''' </summary>
    Public g_mFile As Mutex
    Public g_mThreadCount As Mutex
    Public g_lngThreadCount As Long = 0

    Public g_eCheckCertApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
    Public g_eCheckCertType As enCheckCertType = enCheckCertType.ctUNDEFINED
    Public g_strEvsatorSystemId As String = ""
    Public g_strEvsatorLicense As String = ""
    Public g_strEvsatorScvpUrl As String = ""
    Public g_arrEvsatorOcspUrls As String() = Nothing
    Public g_intEvsatorTimeout As Integer = 30
    Public g_strCertValidatorAssemblyPath As String = ""

    ''' <summary>
    ''' Megabyte limit compared with GetFileSize's MB value in WriteToLog; 0 or less turns off the
    ''' size check and rotation.
    ''' </summary>
    Public g_lngMaxLogFileSize As Long = 100
    ''' <summary>
    ''' Number of numbered backups ClearAndSaveLogFiles keeps; the current log always becomes ".1"
    ''' first, so 1 keeps only the log being cleared.
    ''' </summary>
    Public g_lngMaxBackupLogFiles As Long = 1

    Public g_fDoEnrollmentCertChecks As Boolean = True
    Public g_fDoPamEnrollment As Boolean = False

    Public g_FrtcOptions As structFrtcOptions
    Public g_bOCSPFailOver As Boolean
    Public g_ccTimeout As String

    Public Enum enCheckCertApi
        cmUNDEFINED = 0
        cmCorestreet = 1
        cmEvsator = 2
    End Enum
    Public Enum enCheckCertType
        ctUNDEFINED = 0
        ctOcsp = 1
        ctScvp = 2
        ctCPV = 3
    End Enum

    Public Enum enLogLevels
        logOFF = 0
        logFATAL = 1
        logERROR = 2
        logWARN = 3
        logINFO = 4
        logDEBUG = 5
        logALL = 6
    End Enum

    ''' <summary>
    ''' Default logALL (6) is the highest value, so every message passes the filter in Log.
    ''' </summary>
    Public g_LogLevel As enLogLevels = enLogLevels.logALL
    Public Sub Log(ByVal str As String, Optional ByVal level As enLogLevels = enLogLevels.logDEBUG, Optional ByVal indent As Integer = 0)

        ' Levels compare as numbers, higher meaning more verbose: with g_LogLevel = logWARN (3), a
        ' logINFO (4) message returns here unwritten.
        If level > g_LogLevel Then
            Return
        End If

        ' Keeps each entry on one physical line so the log stays one entry per line.
        Dim strLogLine As String = Replace(str, Environment.NewLine, " ")

        ' The level name loses its "log" prefix and is padded to 5 characters ("WARN "). The
        ' indent becomes a field width of indent*3 holding "- ", right-aligned: indent 2 gives "
        ' - ", indent 0 gives nothing.
        WriteToLog(DateTime.Now & "  " & "[" & String.Format("{0,-5}", Replace(level.ToString(), "log", "")) & "]" & " " & String.Format("{0," & (indent * 3) & " }", IIf(indent = 0, "", "- ")) & strLogLine)

    End Sub

    Public Sub WriteToLog(ByVal str As String, Optional ByVal fWriteLine As Boolean = True)
        Dim strPath As String = AppPath() & LOG_FILE
        ' Blocks until no other writer holds the log file; throws if g_mFile is Nothing.
        g_mFile.WaitOne()

        ' Errors while opening or writing are sent to the event log instead of being thrown, so
        ' the mutex below is still released.
        On Error Resume Next
        Dim sr As IO.StreamWriter = IO.File.AppendText(strPath)
        If fWriteLine Then
            sr.WriteLine(str)
        Else
            sr.Write(str)
        End If
        If Err.Number <> 0 Then
            WriteToEventLog("Error writing to log file: '" & strPath & "'; Error #" & Err.Number & ", " & Err.Description, EventLogEntryType.Error)
        End If
        sr.Close()
        On Error GoTo 0

        ' Released before the size check because ClearAndSaveLogFiles takes the same mutex itself.
        g_mFile.ReleaseMutex()

        If g_lngMaxLogFileSize > 0 Then
            Dim strError As String = ""
            Dim numLogFileSizeInMb As Single
            If GetFileSize(strPath, numLogFileSizeInMb, strError) Then
                ' With the default 100, a file of 104,857,600 bytes (100.0 MB) triggers rotation.
                If numLogFileSizeInMb >= g_lngMaxLogFileSize Then
                    WriteToEventLog("Current log filesize is " & numLogFileSizeInMb & " MB, and the max log file size is set to " & g_lngMaxLogFileSize & " MB.  About to clear and backup log files...", EventLogEntryType.Information)
                    If ClearAndSaveLogFiles(FilePathOnly(strPath)) Then
                        WriteToEventLog("log file successfully cleared", EventLogEntryType.Information)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' ByRef so the caller's variable is set to Nothing; errors from Close are ignored.
    ''' </summary>
    Public Sub ClearMutex(ByRef obj As Mutex)
        If Not obj Is Nothing Then
            On Error Resume Next
            obj.Close()
            On Error GoTo 0
            obj = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Resets state before a new configuration takes effect. It leaves g_LogLevel, g_FrtcOptions,
    ''' g_bOCSPFailOver, g_ccTimeout and g_ndFRTCCheckConfigRoot as they were. The default
    ''' fIgnoreInitInfoMutex = True keeps g_mInitInfo open.
    ''' </summary>
    Public Sub InitGlobalVars(ByVal eMode As CConfig.enCCServerMode, ByVal ndConfigRoot As XmlNode, ByVal ndFascnConfigRoot As XmlNode, ByVal ndVelocityConfigRoot As XmlNode, ByVal ndCertCheckConfigRoot As XmlNode, ByVal ndPamConfigRoot As XmlNode, ByVal ndUuidConfigRoot As XmlNode, Optional ByVal fIgnoreInitInfoMutex As Boolean = True)

        g_eCCServerMode = eMode
        g_ndConfigRoot = ndConfigRoot
        g_ndFascnConfigRoot = ndFascnConfigRoot
        g_ndVelocityConfigRoot = ndVelocityConfigRoot
        g_ndCertCheckConfigRoot = ndCertCheckConfigRoot
        g_ndPamConfigRoot = ndPamConfigRoot
        g_ndUuidConfigRoot = ndUuidConfigRoot

        g_objInit = Nothing
        g_objCertCheckInit = Nothing
        If Not fIgnoreInitInfoMutex Then
            ClearMutex(g_mInitInfo)
        End If
        g_intPort = -1
        g_strIP = ""
        g_intCertCheckPort = -1
        g_sckCertCheck = Nothing
        g_fShutdown = False
        ClearMutex(g_mFile)
        ClearMutex(g_mThreadCount)
        g_lngThreadCount = 0
        g_eCheckCertApi = enCheckCertApi.cmUNDEFINED
        g_eCheckCertType = enCheckCertType.ctUNDEFINED
        g_strEvsatorSystemId = ""
        g_strEvsatorLicense = ""
        g_strEvsatorScvpUrl = ""
        g_arrEvsatorOcspUrls = Nothing
        g_intEvsatorTimeout = 30
        g_strCertValidatorAssemblyPath = ""

        g_lngMaxLogFileSize = 100
        g_lngMaxBackupLogFiles = 1

        g_fDoEnrollmentCertChecks = True
        g_fDoPamEnrollment = False

    End Sub

    ''' <summary>
    ''' The folder and file name are joined directly, so g_strCertValidatorAssemblyPath must be
    ''' empty or end with a path separator.
    ''' </summary>
    Public Function GetCertValidatorFile() As String
        Return g_strCertValidatorAssemblyPath & CERT_VALIDATOR_DLL
    End Function
    ''' <summary>
    ''' This and the three functions below share one pattern: blank the outputs, read the file
    ''' version of one DLL, and on failure return False with a prefixed message.
    ''' </summary>
    Public Function GetEvsatorVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""

        If Not GetAssemblyVersion(g_strCertValidatorAssemblyPath & "PIVCheckAPI.NET.dll", strVersionInfo, strError) Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If

        Return True
    End Function

    Public Function GetSdkVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""

        If Not GetAssemblyVersion(AppPath() & "VelocityAdapter.dll", strVersionInfo, strError) Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If

        Return True
    End Function

    Public Function GetEMSupportVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""

        If Not GetAssemblyVersion(AppPath() & "TorvodorEMSupport.dll", strVersionInfo, strError) Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If

        Return True
    End Function

    Public Function GetEnrollListenerVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""

        If Not GetAssemblyVersion(MyFunctions.AppPath() & "EnrollListener.dll", strVersionInfo, strError) Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If

        Return True
    End Function

    Private Function GetAssemblyVersion(ByVal strFile As String, ByRef strVersion As String, ByRef strError As String) As Boolean
        'get version of supplied assembly (EXE or DLL)

        Dim objVersionInfo As FileVersionInfo = Nothing
        strError = ""
        strVersion = ""

        'get version info
        On Error Resume Next
        objVersionInfo = FileVersionInfo.GetVersionInfo(strFile)
        If Err.Number <> 0 Then
            Dim strErr As String = Err.Description
            ' When the error text is only the file path it adds nothing, so it is dropped and
            ' replaced by "File not found" when Dir finds no such file.
            If LCase(Trim(strFile)) = LCase(Trim(strErr)) Then
                strErr = ""
                If Dir(strFile) = "" Then
                    strErr = "File not found"
                End If
            End If
            strError = "Error getting version info for file: '" & strFile & "'; Error #" & Err.Number & ", " & strErr
            Return False
        End If
        On Error GoTo 0

        'assign version number to output variable
        With objVersionInfo
            strVersion = .FileMajorPart & "." & .FileMinorPart & "." & .FileBuildPart & "." & .FilePrivatePart
        End With

        Return True
    End Function
    ''' <summary>
    ''' Sizes use 1024-based units: 5,242,880 bytes gives 5 MB and 5120 KB; both stay -1 when the
    ''' file cannot be read.
    ''' </summary>
    Private Function GetFileSize(ByVal strPath As String, ByRef numSizeInMb As Single, Optional ByRef strError As String = "", Optional ByRef numSizeInKb As Single = -1) As Boolean
        'get size of file

        strError = ""
        numSizeInMb = -1
        numSizeInKb = -1

        Dim numLength As Int64 = 0
        Try
            Dim objFile As IO.FileInfo
            objFile = New IO.FileInfo(strPath)
            numLength = objFile.Length
        Catch ex As Exception
            strError = "Exception raised: " & ex.Message()
            Return False
        End Try

        numSizeInMb = numLength / (1024 ^ 2)
        numSizeInKb = numLength / (1024 ^ 1)

        Return True
    End Function
    ''' <summary>
    ''' Rotates logs under g_mFile. It lists backups named Prefix.N.txt and sorts them by N. It
    ''' moves them and the current log into a temp folder, then copies them back: the current log as
    ''' .1 and old backups in ascending order as .2, .3 and so on, up to g_lngMaxBackupLogFiles.
    ''' With max 3 and existing .1 and .2, the current log becomes .1, old .1 becomes .2 and old .2
    ''' becomes .3; with max 2, old .2 is dropped. On any failure it puts the files back and returns
    ''' False.
    ''' </summary>
    Private Function ClearAndSaveLogFiles(ByVal strPath As String) As Boolean
        If Not g_mFile Is Nothing Then
            g_mFile.WaitOne()
        End If

        strPath = GetValidPathString(strPath)
        Dim strFilePrefix As String = FilePrefixOnly(LOG_FILE)

        'get list of backup log file paths (Hashtable key=file number, value=file: "Filename.N.txt")
        Dim ht As New Hashtable
        Dim strFile As String
        ' The pattern matches the current log too, which the name check below skips.
        strFile = Dir(strPath & strFilePrefix & ".*")
        Do While strFile <> ""
            If Not LCase(strFile) = LCase(strFilePrefix & ".txt") Then
                Dim arr As Object = Split(strFile, ".")
                ' Only three-part names count: "EnrollmentListenerLog.7.txt" gives key 7, while
                ' four-part names or a middle part GetInt rejects are skipped.
                If UBound(arr) = 2 Then
                    Dim intFileNum As Integer
                    If GetInt(arr(1), intFileNum) Then
                        ' The first file found for a number wins, for example when both ".07.txt"
                        ' and ".7.txt" give key 7.
                        If Not ht.ContainsKey(intFileNum) Then
                            ht.Add(intFileNum, strFile)
                        End If
                    End If
                End If
            End If
            strFile = Dir()
        Loop

        'get list of backup file names in key order
        Dim colKeys As Collection = GetKeyValuesInOrder(ht)
        Dim strError As String = ""
        Dim numBackupLogFilesSaved As Long = 0

        ' With no backups and a maximum of 0, nothing is moved, and the log is simply recreated
        ' empty below.
        If colKeys.Count > 0 Or g_lngMaxBackupLogFiles > 0 Then

            'move current log file and all backup files to temp directory
            Dim strTempDir As String = strPath & "tempTorvodor EnrollmentListener Process\"
            ' Removes leftovers of an earlier run so the moves below start from an empty folder.
            DeletePath(strTempDir)
            If Not VerifyPath(strTempDir, strError) Then
                strError = "unable to create temp path '" & strTempDir & "', returned error is: " & strError
            Else
                'move current log file
                Dim strFileNext As String = strFilePrefix & ".txt"
                If Not MoveFile(strPath & strFileNext, strTempDir & strFileNext, strError) Then
                    strError = "unable to move log file to temp path, returned error is: " & strError
                Else

                    'move all backup files
                    For Each strFileNext In colKeys
                        If Not MoveFile(strPath & strFileNext, strTempDir & strFileNext, strError) Then
                            strError = "unable to move old log file to temp path, returned error is: " & strError
                            ' Stops at the first failed move; the non-empty strError then takes
                            ' the restore path below.
                            Exit For
                        End If
                    Next

                End If
            End If

            'save up to a maximum of g_lngMaxBackupLogFiles of the current set of log files back into the log files dir,
            '    renaming them with the sequential file numbers
            '    (starting with the current one as '.1.txt', and so on)
            If strError = "" Then
                If g_lngMaxBackupLogFiles > 0 Then
                    ' Copies rather than moves, so the temp folder keeps every original for the
                    ' restore branch if a later step fails.
                    If Not CopyFile(strTempDir & strFilePrefix & ".txt", strPath & strFilePrefix & ".1.txt", strError, True) Then
                        strError = "unable to save new version of backup file '" & strFilePrefix & ".1.txt'; returned error is: " & strError
                    Else
                        numBackupLogFilesSaved = 1

                        For lngCount As Long = 1 To colKeys.Count
                            ' Old backup number lngCount becomes lngCount+1, so the loop ends once
                            ' that number would pass the maximum.
                            If lngCount + 1 <= g_lngMaxBackupLogFiles Then
                                If Not CopyFile(strTempDir & colKeys.Item(lngCount), strPath & strFilePrefix & "." & lngCount + 1 & ".txt", strError, True) Then
                                    strError = "unable to save new version of backup file '" & strFilePrefix & "." & lngCount + 1 & ".txt'; returned error is: " & strError
                                    Exit For
                                End If
                                numBackupLogFilesSaved += 1
                            Else
                                Exit For
                            End If
                        Next

                    End If
                End If
            End If

            'delete temp directory, or keep it and put the current log file and the backups back when a step failed
            If strError = "" Then
                DeletePath(strTempDir)
            Else
                Dim strMoveError As String = ""
                ' Restore errors go into strMoveError and are not reported, so strError still
                ' describes the first failure.
                MoveFile(strTempDir & strFilePrefix & ".txt", strPath & strFilePrefix & ".txt", strMoveError)
                For Each strFile In colKeys
                    CopyFile(strTempDir & strFile, strPath & strFile, strMoveError, True)
                Next
            End If

        End If

        If strError <> "" Then
            Dim strLogLine As String = "ClearAndSaveLogFiles Error: " & strError & "; current log file will not be cleared"
            On Error Resume Next
            ' The failure is appended to the log in the application folder, which is left
            ' uncleared.
            Dim sr As IO.StreamWriter = IO.File.AppendText(AppPath() & strFilePrefix & ".txt")
            sr.WriteLine(Now.ToString & ":" & vbTab & strLogLine)
            sr.Close()
            On Error GoTo 0

            If Not g_mFile Is Nothing Then
                g_mFile.ReleaseMutex()
            End If

            WriteToEventLog(strLogLine, EventLogEntryType.Error)
            Return False
        End If

        On Error Resume Next
        ' CreateText replaces the current log, which now starts with a line of 150 asterisks and a
        ' note of how many backups were kept.
        Dim srCurrent As IO.StreamWriter = IO.File.CreateText(AppPath() & strFilePrefix & ".txt")
        srCurrent.WriteLine(vbCrLf & New String("*", 150) & vbCrLf)

        Dim backupLogFilesSaved As String
        If numBackupLogFilesSaved = 1 Then
            backupLogFilesSaved = "1 backup file was saved"
        Else
            backupLogFilesSaved = numBackupLogFilesSaved & " backup files were saved"
        End If

        srCurrent.WriteLine(Now.ToString & ":" & vbTab & "Log File has been cleared, " & backupLogFilesSaved & "..." & vbCrLf)
        srCurrent.Close()
        On Error GoTo 0

        If Not g_mFile Is Nothing Then
            g_mFile.ReleaseMutex()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Insertion sort over the Hashtable's unordered keys. Each key walks the sorted list and goes
    ''' before the first larger key, or at the end. Keys arriving 3, 1, 2 give [3], then [1,3], then
    ''' [1,2,3], and the matching file names are returned in that order.
    ''' </summary>
    Private Function GetKeyValuesInOrder(ByVal ht As Hashtable) As Collection
        Dim colSort As New Collection
        Dim intKey As Integer
        Dim colFiles As Collection
        Dim intExistingKey As Integer
        ' Stays True while the current key still needs a place in colSort.
        Dim fInserted As Boolean
        For Each intKey In ht.Keys
            'add to list in order
            fInserted = True
            Dim lngPos As Long = 1
            Do While lngPos <= colSort.Count And fInserted
                intExistingKey = colSort(lngPos)
                If intKey < intExistingKey Then
                    'add before position in list
                    colSort.Add(intKey, , lngPos)
                    fInserted = False
                Else
                    lngPos += 1
                End If
            Loop
            If fInserted Then
                'add at end of list
                colSort.Add(intKey)
            End If
        Next

        'get list of values in key order
        colFiles = New Collection
        For Each intKey In colSort
            colFiles.Add(ht.Item(intKey))
        Next

        colSort = Nothing

        Return colFiles
    End Function
    ''' <summary>
    ''' Normalises the path and drops one trailing backslash. It rejects a blank path and creates
    ''' the folder if it does not exist. Exceptions become strError and a False result.
    ''' </summary>
    Private Function VerifyPath(ByVal strPath As String, ByRef strError As String) As Boolean
        Dim objPath As IO.DirectoryInfo

        strError = ""
        strPath = GetValidPathString(strPath)

        If Right(strPath, 1) = "\" Then strPath = Left(strPath, Len(strPath) - 1)

        If strPath = "" Then
            strError = "path can't be blank"
            Return False
        End If

        'check if local file directory exists
        Try
            objPath = New IO.DirectoryInfo(strPath)
            If Not PathExists(objPath) Then
                'try to create
                CreatePath(objPath)
            End If
        Catch ex As Exception
            strError = "Error checking local filepath '" & strPath & ": " & ex.Message
        End Try

        If strError <> "" Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Each byte is written as two hex digits and each pair is parsed back, so every byte ends up
    ''' as its decimal value padded to two digits; byte 0x0C in the month position gives "12". A
    ''' byte above 99 gives three digits, which breaks the fixed pattern.
    ''' </summary>
    Public Function HexStringToDate(bHex() As Byte) As Date
        Dim strHex As String = getHexString(bHex)
        Dim strTime As New System.Text.StringBuilder

        ' The hex string always has an even length, so a final "5A" is always one whole byte.
        If strHex.EndsWith("5A") Then 'Removing Trailing characters
            strHex = Left(strHex, strHex.Length - 2)
        End If

        For i = 1 To strHex.Length Step 2
            Dim strHexPair As String = Mid(strHex, i, 2)
            Dim lngDecimal As Integer = Convert.ToInt32(strHexPair, 16)

            strTime.Append(lngDecimal.ToString("D2"))
        Next

        ' Needs exactly 14 digits, meaning seven bytes once the trailing byte is removed; any
        ' other length or an invalid field throws FormatException.
        Return Date.ParseExact(strTime.ToString, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Uppercase, two characters per byte: {10, 255} gives "0AFF"; an empty array gives an empty
    ''' string.
    ''' </summary>
    Function getHexString(ByVal arr() As Byte) As String
        Dim strHex As New System.Text.StringBuilder(arr.Length * 2)
        For Each b As Byte In arr
            strHex.AppendFormat("{0:X2}", b)
        Next

        Return strHex.ToString()
    End Function

    ''' <summary>
    ''' The default constructor sets neither flag, meaning initialisation has not finished; the
    ''' second constructor sets exactly one of the two flags.
    ''' </summary>
    Public Class CInitInfo
        Public m_fInitSuccess As Boolean = False
        Public m_fInitError As Boolean = False
        Public m_strError As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal fSuccess As Boolean, Optional ByVal strError As String = "")
            If fSuccess Then
                m_fInitSuccess = True
                Return
            End If
            m_fInitError = True
            m_strError = strError
        End Sub

        ''' <summary>
        ''' Returns a separate instance, so later changes to the original do not alter the copy.
        ''' </summary>
        Public Function MakeCopy() As CInitInfo
            Return New CInitInfo With {.m_fInitSuccess = m_fInitSuccess, .m_fInitError = m_fInitError, .m_strError = m_strError}
        End Function
    End Class

    ''' <summary>
    ''' Bit flags that can be combined; AllFlags (&amp;HFFF) is the OR of the twelve single-bit
    ''' values from &amp;H1 to &amp;H800.
    ''' </summary>
    Public Enum CPVFlags
        AllFlags = &HFFF
        IgnoreNotTimeValid = &H1
        IgnoreCtlNotTimeValid = &H2
        IgnoreNotTimeNested = &H4
        IgnoreInvalidBasicConstraints = &H8
        AllowUnknownCertificateAuthority = &H10
        IgnoreWrongUsage = &H20
        IgnoreInvalidName = &H40
        IgnoreInvalidPolicy = &H80
        IgnoreEndRevocationUnknown = &H100
        IgnoreCtlSignerRevocationUnknown = &H200
        IgnoreCertificateAuthorityRevocationUnknown = &H400
        IgnoreRootRevocationUnknown = &H800
        NoFlags = &H0
    End Enum

    ''' <summary>
    ''' Stored in g_FrtcOptions, which InitGlobalVars does not reset; the last seven fields are
    ''' strings rather than switches.
    ''' </summary>
    Public Structure structFrtcOptions
        Public CAKCertCheck As Boolean
        Public CertExpiryAfterChuidExpiryValidator As Boolean
        Public CHUIDExpiryValidator As Boolean
        Public CHUIDSignatureInvalidValidator As Boolean
        Public CHUIDToCertValidator As Boolean
        Public PAKCertCheck As Boolean
        Public PhotoSignatureInvalidValidator As Boolean
        Public FingerPrintSignatureInvalidValidator As Boolean
        Public RequiredDataValidator_CAC As Boolean
        Public RequiredDataValidator_CHUID As Boolean
        Public RequiredDataValidator_PHOTO As Boolean
        Public RequiredDataValidator_PIV As Boolean
        Public RequiredDataValidator_SecurityObject As Boolean
        Public RequiredDataValidator_FingerPrint As Boolean
        Public SecurityObjectSignatureInvalidValidator As Boolean
        Public CHUIDCertCheck As Boolean
        Public PHOTOCertCheck As Boolean
        Public FINGERPRINTCertCheck As Boolean
        Public UseStrictAKIDSKIDChaining As Boolean
        Public UseStrictNameChaining As Boolean
        Public FICAMStrictCompliance As Boolean
        Public CPVFlags As String
        Public CAKPolicy As String
        Public PAKPolicy As String
        Public CHUIDPolicy As String
        Public CAKEKU As String
        Public PAKEKU As String
        Public CHUIDEKU As String
    End Structure

End Module
