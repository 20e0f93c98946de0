' Holds the scheduler's shared configuration state and its text logging, plus a few small
' formatting and version helpers. Configuration enums and globals are set from the XML config
' roots passed to InitGlobalVars, which also restores defaults and closes the file mutex. Log
' flattens and timestamps a message and passes it to LogMsg. LogMsg, like LogError, appends to the
' text log while holding g_mFile, and then rotates the file through ClearAndSaveLogFiles once it
' reaches the size limit. g_mFile must exist before g_fWriteTextLog is set True, because both log
' routines wait on it without checking for Nothing. CInitInfo carries an initialization outcome
' that threads read through copies.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports VelConfig

Module MyGlobals

    ''' <summary>
    ''' Selects which credential kinds a run processes; the global starts at cdPiv and
    ''' InitGlobalVars restores that value.
    ''' </summary>
    Public Enum enCredentialDescription
        cdUNDEFINED
        cdAll                   ' process both PIV and Card-Auth credentials (for CertCheck accounts that aren't marked as "PIV only")
        cdPiv                   ' only process PIV credentials
    End Enum

    ''' <summary>
    ''' Chooses the validation library a check goes through; it stays cmUNDEFINED until
    ''' configuration sets it, and InitGlobalVars sets it back.
    ''' </summary>
    Public Enum enCheckCertApi
        cmUNDEFINED
        cmCorestreet
        cmEvsator
    End Enum

    Public Enum enCheckUserCertType
        ctUNDEFINED
        ctPIV
        ctCardAuth
        ctBoth      ' used for Evsator, especially
    End Enum

    Public Enum enCheckCertType
        ctUNDEFINED
        ctOcsp
        ctScvp
        ctCPV ' used for Evsator, especially
    End Enum

    Public Enum enInactiveCertAction
        caUNDEFINED
        caDoNothing
        caDisable
        caRevoke
    End Enum

    Public Enum enActiveCertAction
        caUNDEFINED
        caDoNothing  ' TEMPORARY
        caEnable  ' TEMPORARY
        caUnsuspend
        ''' <summary>
        ''' caSuspendAndEnable takes caUnsuspend's value, so the two names compare equal and a
        ''' Select Case cannot tell them apart.
        ''' </summary>
        caSuspendAndEnable = caUnsuspend
    End Enum

    ''' <summary>
    ''' The indent level passed to Log.
    ''' </summary>
    Public Enum enLogIndent
        ''' <summary>
        ''' None (0) and Increase (1) are the indent values Log accepts; each level widens the "- "
        ''' prefix by three characters.
        ''' </summary>
        None
        Increase
    End Enum

    ''' <summary>
    ''' FICAMValidationConfigurationLog.Type; the scheduler's runs are read back with Type 2.
    ''' </summary>
    Public Enum enValidationType
        PCVValidation = 2
    End Enum

    ''' <summary>
    ''' InitGlobalVars closes this mutex only when it is called with fIgnoreInitInfoMutex False;
    ''' with the default argument it survives a reset.
    ''' </summary>
    Public g_mInitInfo As Mutex
    ''' <summary>
    ''' LogMsg and LogError call WaitOne on this without a Nothing check whenever g_fWriteTextLog is
    ''' True, so it must be created before text logging is switched on.
    ''' </summary>
    Public g_mFile As Mutex         ' used to lock the local logfile so more than one running instance doesn't try to write simultaneously...
    Public g_objDb As CDb
    Public g_eCCServerMode As CConfig.enCCServerMode = CConfig.enCCServerMode.ccsmUNDEFINED
    Public g_ndConfigRoot As XmlNode = Nothing
    Public g_ndCertCheckConfigRoot As XmlNode = Nothing
    Public g_ndVelocityConfigRoot As XmlNode = Nothing
    Public g_objInit As CInitInfo = Nothing
    ''' <summary>
    ''' These three action and credential defaults match what InitGlobalVars restores;
    ''' g_eFailedAction is not reset there and keeps whatever value it was given.
    ''' </summary>
    Public g_eInactiveAction As enInactiveCertAction = enInactiveCertAction.caDoNothing
    Public g_eActiveAction As enActiveCertAction = enActiveCertAction.caDoNothing
    Public g_eCredentialDescription As enCredentialDescription = enCredentialDescription.cdPiv
    Public g_eFailedAction As enInactiveCertAction = enInactiveCertAction.caDoNothing
    Public g_fShutdown As Boolean = False
    ''' <summary>
    ''' When False, neither log routine touches the file or the mutex, but LogMsg still checks the
    ''' file size afterwards.
    ''' </summary>
    Public g_fWriteTextLog As Boolean = False
    Public g_iBatchID As Int32
    Public g_iLogID As Int32
    Public g_iBatchFailCount As Int32
    Public g_iBatchValidCount As Int32
    Public g_iBatchInvalidCount As Int32
    Public g_strIgnoreCredentialDescription As String = ""
    Public g_eCheckCertApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
    Public g_eCheckCertType As enCheckCertType = enCheckCertType.ctUNDEFINED
    Public g_eCheckUserCertType As enCheckUserCertType = enCheckUserCertType.ctUNDEFINED
    Public g_strEvsatorSystemId As String = ""
    Public g_strEvsatorLicense As String = ""
    Public g_strEvsatorScvpUrl As String = ""
    ''' <summary>
    ''' Stays Nothing until configuration fills it, and InitGlobalVars sets it back to Nothing.
    ''' </summary>
    Public g_arrEvsatorOcspUrls() As String = Nothing
    Public g_intEvsatorTimeout As Integer = 30
    ''' <summary>
    ''' Size limit in megabytes, compared against the log after every LogMsg call; zero or less
    ''' turns rotation off.
    ''' </summary>
    Public g_lngMaxLogFileSize As Long = 100
    ''' <summary>
    ''' Number of numbered backups a rotation keeps (prefix.1.txt upward); at zero, rotation
    ''' discards every backup and simply starts a fresh log.
    ''' </summary>
    Public g_lngMaxBackupLogFiles As Long = 1
    ''' <summary>
    ''' GetCertValidatorFile and GetEvsatorVersionInfo append file names to this directly, so a
    ''' non-empty value needs a trailing path separator.
    ''' </summary>
    Public g_strCertValidatorAssemblyPath As String = ""
    Public Const CERT_VALIDATOR_DLL As String = "CertValidator.dll"
    Public g_VelocityDBConfigMode As Boolean = False
    Public g_VelocityFICAMMode As Boolean = False
    Public g_bOCSPFailOver As Boolean = False
    Public Const APP_NAME As String = "CertScheduler"
    Public Const VELOCITY_LOG_APP_NAME As String = "ScheduledCertCheck"
    Public Const LOG_FILE As String = "CertSchedulerLog.txt"
    Public g_frtcFlags As String = ""                       ' flags
    Public g_frtcPolicy As String = ""                      ' policy OID
    Public g_frtcAkidChaining As Boolean = False            ' Do we allow AKID chaining?
    Public g_frtcNameChaining As Boolean = False            '   - Name chaining?
    Public g_frtcLogSuccessfulValidations As Boolean = False '  - Logging frtc completes successfully?

    ''' <summary>
    ''' Values are single bits meant to be combined with Or; getCPVFlagsInUse turns such a
    ''' combination back into names.
    ''' </summary>
    Public Enum CPVFlags
        AllFlags = 4095                             ' = ALL of the below flags (2048 + ... + 4 + 2 + 1)
        IgnoreNotTimeValid = 1                      ' = 0x1 (1 <<  0)
        IgnoreCtlNotTimeValid = 2                   ' = 0x2 (1 <<  1)
        IgnoreNotTimeNested = 4                     ' = 0x4 (1 <<  2)
        IgnoreInvalidBasicConstraints = 8           ' = 0x8 (1 <<  3)
        AllowUnknownCertificateAuthority = 16       ' = 0x10 (1 <<  4)
        IgnoreWrongUsage = 32                       ' = 0x20 (1 <<  5)
        IgnoreInvalidName = 64                      ' = 0x40 (1 <<  6)
        IgnoreInvalidPolicy = 128                   ' = 0x80 (1 <<  7)
        IgnoreEndRevocationUnknown = 256            ' = 0x100 (1 <<  8)
        IgnoreCtlSignerRevocationUnknown = 512      ' = 0x200 (1 <<  9)
        IgnoreCertificateAuthorityRevocationUnknown = 1024      ' = 0x400 (1 << 10)
        IgnoreRootRevocationUnknown = 2048          ' = 0x800 (1 << 11)
        NoFlags = 0
    End Enum

    ''' <summary>
    ''' Appends the text to the log as a full line, or as a fragment when fWriteLine is False, and
    ''' optionally writes it to the event log as a warning or an error. Unlike LogMsg it never
    ''' checks the file size, so only LogMsg triggers rotation.
    ''' </summary>
    Public Sub LogError(ByVal strError As String, _
                        Optional ByVal fWriteLine As Boolean = True, _
                        Optional ByVal fWriteToEventViewer As Boolean = False, _
                        Optional ByVal fIsWarning As Boolean = False)
        Dim strEventMessage As String = ""
        Dim strPath As String = AppPath() & LOG_FILE

        If g_fWriteTextLog = True Then

            ' ensure no parallel execution...
            g_mFile.WaitOne()
            Try
                Using w As StreamWriter = File.AppendText(strPath)
                    If fWriteLine = True Then
                        w.WriteLine(strError)
                    Else
                        w.Write(strError)
                    End If
                End Using
            Catch ex As Exception
                ' The exception is caught so the mutex below is still released; its message is
                ' sent to the event log instead of being lost.
                strEventMessage = "LogError exception: " & ex.Message
            End Try

            ' release the local log file so another process can write to it...
            g_mFile.ReleaseMutex()
        End If

        If strEventMessage <> "" Then

            ' log error message to the event log b/c an exception was raised
            ' while writing to the local log file...

            WriteToEventLog(strEventMessage, EventLogEntryType.Error)
        End If

        ' This event-log write does not depend on g_fWriteTextLog, so the message is recorded even
        ' when text logging is off.
        If fWriteToEventViewer = True Then
            If fIsWarning = True Then
                WriteToEventLog(strError, EventLogEntryType.Warning)
            Else
                WriteToEventLog(strError, EventLogEntryType.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flattens the message to one line and prefixes the current time. Indent 0 adds no marker, 1
    ''' gives " - " and 2 gives "    - ", because the marker is right-aligned in three characters
    ''' per level.
    ''' </summary>
    Public Sub Log(ByVal str As String, Optional ByVal indent As Integer = 0)
        ' Newlines become spaces so each call produces exactly one line in the text log.
        str = Replace(str, Environment.NewLine, " ")
        ' The format item is built at run time: indent 1 yields "{0,3 }", which pads "- " to three
        ' characters; indent 0 yields "{0,0 }" with an empty value.
        LogMsg(DateTime.Now & " " & String.Format("{0," & indent * 3 & " }", IIf(indent = 0, "", "- ")) & str)
    End Sub

    ''' <summary>
    ''' Does the same guarded append as LogError, but any event-log entry is Information. It then
    ''' measures the file and hands rotation to ClearAndSaveLogFiles once the limit is reached.
    ''' </summary>
    Public Sub LogMsg(ByVal strMsg As String, _
                        Optional ByVal fWriteLine As Boolean = True, _
                        Optional ByVal fWriteToEventViewer As Boolean = False)
        Dim strEventMessage As String = ""
        Dim strPath As String = AppPath() & LOG_FILE

        If g_fWriteTextLog = True Then

            ' ensure no parallel execution...
            g_mFile.WaitOne()
            Try
                Using w As StreamWriter = File.AppendText(strPath)
                    If fWriteLine = True Then
                        w.WriteLine(strMsg)
                    Else
                        w.Write(strMsg)
                    End If
                End Using
            Catch ex As Exception
                ' Uses the same "LogError exception" prefix as LogError, so event-log entries from
                ' both routines read alike.
                strEventMessage = "LogError exception: " & ex.Message
            End Try

            ' release the local log file so another process can write to it...
            g_mFile.ReleaseMutex()
        End If

        If strEventMessage <> "" Then

            ' log error message to the event log b/c an exception was raised
            ' while writing to the local log file...

            WriteToEventLog(strEventMessage, EventLogEntryType.Error)
        End If

        If fWriteToEventViewer = True Then
            WriteToEventLog(strMsg, EventLogEntryType.Information)
        End If

        ' The size check runs after g_mFile has been released because ClearAndSaveLogFiles
        ' acquires it itself. It also runs when text logging is off, since it only reads the
        ' file's length.
        If g_lngMaxLogFileSize > 0 Then
            Dim strError As String
            Dim numSizeInMb As Single

            strError = ""
            ' GetFileSize returns False when the file cannot be read, for example before it
            ' exists, and rotation is then skipped. 104857600 bytes is exactly 100 MB and meets
            ' the default limit.
            If GetFileSize(strPath, numSizeInMb, strError) = True Then
                If numSizeInMb >= g_lngMaxLogFileSize Then

                    ' log file has reached it's max size; time to clear and backup log files...

                    WriteToEventLog("Current log filesize is " & numSizeInMb & " MB, and the max log file size is set to " & g_lngMaxLogFileSize & " MB.  About to clear and backup log files...", EventLogEntryType.Information)

                    ' Only the log's folder is passed; the file names are rebuilt from LOG_FILE
                    ' inside.
                    If ClearAndSaveLogFiles(FilePathOnly(strPath)) = True Then
                        WriteToEventLog("log file successfully cleared", EventLogEntryType.Information)
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rotates the text log. Numbered backups are collected and sorted, and the current log and the
    ''' backups are moved into a temp subfolder. Copies then come back shifted up by one, up to
    ''' g_lngMaxBackupLogFiles, and a fresh log is started. g_mFile is held throughout and released
    ''' on both return paths. Returns False when any move or copy fails, after putting the files
    ''' back.
    ''' </summary>
    Private Function ClearAndSaveLogFiles(ByVal strPath As String) As Boolean
        Dim strError As String
        Dim strPathPrefix As String
        Dim numIndex As Integer

        If Not (g_mFile Is Nothing) Then g_mFile.WaitOne()

        strPath = GetValidPathString(strPath)
        strPathPrefix = FilePrefixOnly(LOG_FILE)

        Dim objNumbers As Hashtable = New Hashtable        ' where key = log file version#... so, to save a .1 extension, key = 1
        Dim strFile As String
        ' Dir enumerates every file in the folder named prefix.*; the current log, prefix.txt, is
        ' recognised case-insensitively and skipped.
        strFile = Dir(strPath & strPathPrefix & ".*", FileAttribute.Normal)
        Do While strFile <> ""
            If LCase(strFile) = LCase(strPathPrefix & ".txt") Then

                ' this is going to be the current log file name; skip it!

            Else
                ' Only names with exactly three dot-separated parts and a numeric middle count, so
                ' CertSchedulerLog.3.txt gets key 3. When two files share a number, for example
                ' with different extensions, the first one Dir returns is kept.
                Dim objParts() = Split(strFile, ".")
                If UBound(objParts) = 2 Then
                    If GetInt(objParts(1), numIndex) Then
                        If Not (objNumbers.ContainsKey(numIndex)) Then

                            objNumbers.Add(numIndex, strFile)

                        Else
                            ' duplicate!
                        End If
                    End If
                End If
            End If

            ' next file, please...
            strFile = Dir()
        Loop

        ' Hashtable enumeration order is unspecified, so the backup names are put into ascending
        ' order of their number here; gaps in the numbering are allowed.
        Dim objKeys As Collection = GetKeyValuesInOrder(objNumbers)
        Dim index As Long
        Dim strPathName As String
        Dim w As StreamWriter
        Dim strPathOldLogs As String = ""

        strError = ""
        ' This block is skipped only when no backups exist and none are to be kept; the log is
        ' then simply recreated below.
        If objKeys.Count > 0 Or g_lngMaxBackupLogFiles > 0 Then
            ' all files will first be placed in this temp location,
            ' where the old files will be renamed, and the files will
            ' then be placed in the 'proper' location...

            strPathOldLogs = strPath & "tempCertScheduler\"

            ' The temp folder is deleted first so leftovers from an earlier failed rotation are
            ' not moved back or counted as current files.
            DeletePath(strPathOldLogs)
            If VerifyPath(strPathOldLogs, strError) = False Then
                strError = "unable to create temp path '" & strPathOldLogs & "', returned error is: " & strError
            Else
                strPathName = strPathPrefix & ".txt"      ' ex:  CertSchedulerLog.txt

                ' The current log is moved first; if that fails, no backup is touched before the
                ' rollback below.
                If MoveFile(strPath & strPathName, strPathOldLogs & strPathName, strError) = False Then
                    strError = "unable to move log file to temp path, returned error is: " & strError
                Else
                    ' iterate through remaining log files and move to the temp path, renaming along the way to make back-ups...
                    Dim s As String
                    For Each s In objKeys
                        strPathName = s    ' log file name ex: CertSchedulerLog.1.txt

                        If MoveFile(strPath & strPathName, _
                                    strPathOldLogs & strPathName, _
                                    strError) = False Then

                            strError = "unable to move old log file to temp path, returned error is: " & strError
                            Exit For
                        Else
                            ' log file successfully moved...
                        End If
                    Next s
                End If
            End If

            If strError = "" Then
                ' copy newly-cleared log file into the saved logs directory as well...
                If g_lngMaxBackupLogFiles > 0 Then
                    ' The old current log becomes backup 1 by a copy with overwrite, so the temp
                    ' copy stays available for rollback.
                    If CopyFile(strPathOldLogs & strPathPrefix & ".txt", _
                            strPath & strPathPrefix & ".1.txt", _
                            strError, _
                            True) = False Then

                        strError = "unable to save new version of backup file '" & strPathPrefix & ".1.txt'; returned error is: " & strError

                    Else

                        ' the most recent log file (CertSchedulerLog.1.txt) wasn't renamed; rather, it
                        ' was just copied... but we know there is now one saved backup file, so set the
                        ' count to 1 before the for/next loop below...

                        index = 1

                        ' Backups shift up by position, not by their old number. With a maximum of
                        ' 3 and backups .1, .2 and .5, the log goes to .1, .1 to .2 and .2 to .3,
                        ' and .5 is dropped because it would land at .4. The gap closes and index
                        ' ends at 3.
                        For iKey As Long = 1 To objKeys.Count
                            If iKey + 1 <= g_lngMaxBackupLogFiles Then
                                If CopyFile(strPathOldLogs & objKeys(iKey), _
                                            strPath & strPathPrefix & "." & iKey + 1 & ".txt", _
                                            strError, _
                                            True) = False Then
                                    ' An error occurred moving/copying file...
                                    strError = "unable to save new version of backup file '" & strPathPrefix & "." & iKey + 1 & ".txt'; returned error is: " & strError
                                    Exit For
                                Else
                                    ' log file successfully copied (ex: CertSchedulerLog.3.txt to CertSchedulerLog.4.txt)
                                    '   (and CertSchedulerLog.2.txt to CertSchedulerLog.3.txt, and on up the chain...)

                                    index = index + 1
                                End If
                            Else
                                ' we're all done here!
                                Exit For
                            End If
                        Next

                    End If


                End If
            End If

            ' The temp folder is deleted only when the copies succeeded. Backups past the
            ' maximum are discarded with it. When a step failed, the current log and the backups
            ' are put back, since the next rotation clears the temp folder first.
            If strError = "" Then
                DeletePath(strPathOldLogs)
            Else
                Dim strMoveError As String = ""
                MoveFile(strPathOldLogs & strPathPrefix & ".txt", strPath & strPathPrefix & ".txt", strMoveError)
                For Each strPathName In objKeys
                    CopyFile(strPathOldLogs & strPathName, strPath & strPathName, strMoveError, True)
                Next
            End If
        End If

        ' On failure the error is appended to the current log. On Error Resume Next keeps a
        ' failure while writing here from skipping the mutex release that follows.
        If strError <> "" Then
            ' log the error:
            strError = "ClearAndSaveLogFiles Error: " & strError & "; current log file will not be cleared"
            On Error Resume Next
            w = File.AppendText(AppPath() & strPathPrefix & ".txt")
            w.WriteLine(Now.ToString() & ":" & Chr(9) & strError)
            w.Close()
            On Error GoTo 0

            ' release the local log file so another process can write to it...
            If Not (g_mFile Is Nothing) Then g_mFile.ReleaseMutex()

            ' Also, log fact to event.log:
            WriteToEventLog(strError, EventLogEntryType.Error)

            Return False
        Else
            ' all backed-up...; clear the log file now...
            On Error Resume Next
            ' CreateText overwrites the log with a 150-asterisk banner and a count line. When
            ' g_lngMaxBackupLogFiles is 0, index stays 0 and the line reads "0 backup files were
            ' saved".
            w = File.CreateText(AppPath() & strPathPrefix & ".txt")
            w.WriteLine(vbCrLf & New String("*"c, 150) & vbCrLf)

            Dim strAppendText As String
            If index = 1 Then
                strAppendText = "1 backup file was saved"
            Else
                strAppendText = index & " backup files were saved"
            End If
            w.WriteLine(Now.ToString() & ":" & Chr(9) & "Log File has been cleared, " & strAppendText & "..." & vbCrLf)
            w.Close()
            On Error GoTo 0

            ' release the local log file so another process can write to it...
            If Not (g_mFile Is Nothing) Then g_mFile.ReleaseMutex()

        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the folder exists or could be created. A trailing backslash is stripped
    ''' first, so "a\b\" is checked as "a\b". A blank path is rejected, and any exception is
    ''' returned as text in strError instead of being thrown.
    ''' </summary>
    Private Function VerifyPath(ByVal strPath As String, ByRef strError As String) As Boolean
        strError = ""

        strPath = GetValidPathString(strPath)
        If Right$(strPath, 1) = "\" Then
            strPath = Left$(strPath, Len(strPath) - 1)
        End If
        If strPath = "" Then
            strError = "path can't be blank"
            Return False
        End If
        Try
            ' make sure path is valid / accessible; if not, try to create it...
            Dim dirInfo As DirectoryInfo = New DirectoryInfo(strPath)
            If PathExists(dirInfo) = False Then
                CreatePath(dirInfo)
            End If

        Catch ex As Exception
            strError = "Error checking local filepath '" & strPath & ": " & ex.Message
        End Try

        If strError <> "" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Insertion-sorts the keys into a 1-based Collection, then returns the matching values in that
    ''' order. Add(key, , index) inserts before position index, so keys arriving as 3, 1, 2 build
    ''' [3], then [1, 3], then [1, 2, 3]. Keys are read as Integer.
    ''' </summary>
    Private Function GetKeyValuesInOrder(ByVal ht As Hashtable) As Collection
        Dim objTemp As Collection = New Collection        ' e.g., 1,2,3,4,5,6,7
        Dim objReturn As Collection
        Dim key As Integer
        For Each key In ht.Keys
            ' add key value into the collection, pre-sorted...
            Dim fAdded As Boolean = True
            Dim index As Long = 1

            Do While index <= objTemp.Count And fAdded = True
                If key < objTemp(index) Then
                    objTemp.Add(key, , index)
                    fAdded = False
                Else
                    index = index + 1
                End If
            Loop
            If fAdded = True Then
                ' add the key to the end...
                objTemp.Add(key)
            End If
        Next key

        ' now, create the array in sorted order...
        objReturn = New Collection
        For Each key In objTemp
            objReturn.Add(ht(key))
        Next key

        objTemp = Nothing
        Return objReturn
    End Function

    ''' <summary>
    ''' Takes the mutex ByRef so the caller's own variable becomes Nothing; any error raised by
    ''' Close is ignored, and a Nothing reference is left alone.
    ''' </summary>
    Public Sub ClearMutex(ByRef obj As Mutex)
        If Not (obj Is Nothing) Then
            On Error Resume Next
            obj.Close()
            On Error GoTo 0
            obj = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Both outputs are set to -1 first, so a failure leaves -1 behind. Sizes are bytes/1048576 and
    ''' bytes/1024: 1572864 bytes gives 1.5 MB and 1536 KB. FileInfo.Length throws for a missing
    ''' file, which turns into a False result.
    ''' </summary>
    Private Function GetFileSize(ByVal strPath As String, _
                                    ByRef numSizeInMb As Single, _
                                    Optional ByRef strError As String = "", _
                                    Optional ByRef numSizeInKb As Single = -1) As Boolean

        strError = ""
        numSizeInMb = -1
        numSizeInKb = -1

        Dim numFileSizeInBytes As Long = 0
        Try
            Dim objFile As FileInfo = New FileInfo(strPath)
            numFileSizeInBytes = objFile.Length
        Catch ex As Exception
            strError = "Exception raised: " & ex.Message
            Return False
        End Try

        numSizeInMb = numFileSizeInBytes / 1048576
        numSizeInKb = numFileSizeInBytes / 1024

        Return True
    End Function

    ''' <summary>
    ''' Stores the server mode and the three config roots, clears g_objInit, closes g_mFile and
    ''' turns text logging off, then restores the defaults for the check and Evsator settings. The
    ''' batch IDs and counters, g_eFailedAction, the Velocity and FICAM mode flags, g_bOCSPFailOver
    ''' and the frtc settings are left as they are.
    ''' </summary>
    Public Sub InitGlobalVars(ByVal eMode As CConfig.enCCServerMode, _
                    ByVal ndConfigRoot As XmlNode, _
                    ByVal ndCertCheckConfigRoot As XmlNode, _
                    ByVal ndVelocityConfigRoot As XmlNode, _
                    Optional ByVal fIgnoreInitInfoMutex As Boolean = True)

        g_eCCServerMode = eMode
        g_ndConfigRoot = ndConfigRoot
        g_ndCertCheckConfigRoot = ndCertCheckConfigRoot
        g_ndVelocityConfigRoot = ndVelocityConfigRoot
        g_objInit = Nothing

        If fIgnoreInitInfoMutex = False Then
            ClearMutex(g_mInitInfo)
        End If
        g_eInactiveAction = MyGlobals.enInactiveCertAction.caDoNothing
        g_eActiveAction = MyGlobals.enActiveCertAction.caDoNothing
        g_eCredentialDescription = enCredentialDescription.cdPiv
        g_fShutdown = False
        ' Once this runs, g_mFile must be created again before g_fWriteTextLog is set back to
        ' True.
        ClearMutex(g_mFile)
        g_objDb = Nothing
        g_fWriteTextLog = False
        g_strIgnoreCredentialDescription = ""
        g_eCheckCertApi = enCheckCertApi.cmUNDEFINED
        g_eCheckCertType = enCheckCertType.ctUNDEFINED
        g_eCheckUserCertType = enCheckUserCertType.ctUNDEFINED
        g_strEvsatorSystemId = ""
        g_strEvsatorLicense = ""
        g_strEvsatorScvpUrl = ""
        g_arrEvsatorOcspUrls = Nothing
        g_intEvsatorTimeout = 30
        g_lngMaxLogFileSize = 100
        g_lngMaxBackupLogFiles = 1
        g_strCertValidatorAssemblyPath = ""
    End Sub

    Public Function GetCertValidatorFile() As String
        Return g_strCertValidatorAssemblyPath & CERT_VALIDATOR_DLL
    End Function

    Public Function GetEvsatorVersionInfo(ByRef strVersionInfo As String, _
                                ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""

        ' Reads the file version of PIVCheckAPI.NET.dll from the same folder as the validator DLL;
        ' on failure the version is cleared and the error is prefixed.
        If GetAssemblyVersion(g_strCertValidatorAssemblyPath & "PIVCheckAPI.NET.dll", strVersionInfo, strError) = False Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        Else
            Return True
        End If
    End Function

    Private Function GetAssemblyVersion(ByVal strFile As String, _
                            ByRef strVersion As String, _
                            ByRef strError As String) As Boolean

        strError = ""
        strVersion = ""

        Dim objVersionInfo As System.Diagnostics.FileVersionInfo = Nothing

        On Error Resume Next
        objVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile)
        If Err.Number <> 0 Then
            Dim strDesc As String = Err.Description
            ' When the error text is only the file name, it is replaced with "File not found" if
            ' Dir cannot see the file, or otherwise left empty.
            If LCase(Trim(strFile)) = LCase(Trim(strDesc)) Then
                strDesc = ""
                If Dir$(strFile, FileAttribute.Normal) = "" Then
                    strDesc = "File not found"
                End If
            End If
            strError = "Error getting version info for file: '" & strFile & "'; Error #" & Err.Number & ", " & strDesc
            Return False
        End If
        On Error GoTo 0

        With objVersionInfo
            strVersion = .FileMajorPart & "." & _
                        .FileMinorPart & "." & _
                        .FileBuildPart & "." & _
                        .FilePrivatePart
        End With

        Return True
    End Function

    ''' <summary>
    ''' Tests the twelve defined bits from lowest to highest and appends each matching name followed
    ''' by " | ". Flags 17 (1 + 16) give "IgnoreNotTimeValid | AllowUnknownCertificateAuthority",
    ''' and 4095 lists all twelve. Bits above 2048 are ignored, so 0 or only undefined bits yield
    ''' "NoFlags".
    ''' </summary>
    Public Function getCPVFlagsInUse(ByVal flags As Integer) As String
        Dim parsedFlags As String = ""

        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreNotTimeValid) = MyGlobals.CPVFlags.IgnoreNotTimeValid, _
            "IgnoreNotTimeValid | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreCtlNotTimeValid) = MyGlobals.CPVFlags.IgnoreCtlNotTimeValid, _
            "IgnoreCtlNotTimeValid | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreNotTimeNested) = MyGlobals.CPVFlags.IgnoreNotTimeNested, _
            "IgnoreNotTimeNested | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreInvalidBasicConstraints) = MyGlobals.CPVFlags.IgnoreInvalidBasicConstraints, _
            "IgnoreInvalidBasicConstraints | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.AllowUnknownCertificateAuthority) = MyGlobals.CPVFlags.AllowUnknownCertificateAuthority, _
            "AllowUnknownCertificateAuthority | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreWrongUsage) = MyGlobals.CPVFlags.IgnoreWrongUsage, _
            "IgnoreWrongUsage | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreInvalidName) = MyGlobals.CPVFlags.IgnoreInvalidName, _
            "IgnoreInvalidName | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreInvalidPolicy) = MyGlobals.CPVFlags.IgnoreInvalidPolicy, _
            "IgnoreInvalidPolicy | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreEndRevocationUnknown) = MyGlobals.CPVFlags.IgnoreEndRevocationUnknown, _
            "IgnoreEndRevocationUnknown | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreCtlSignerRevocationUnknown) = MyGlobals.CPVFlags.IgnoreCtlSignerRevocationUnknown, _
            "IgnoreCtlSignerRevocationUnknown | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreCertificateAuthorityRevocationUnknown) = MyGlobals.CPVFlags.IgnoreCertificateAuthorityRevocationUnknown, _
            "IgnoreCertificateAuthorityRevocationUnknown | ", "")
        parsedFlags = parsedFlags & _
            IIf((flags And MyGlobals.CPVFlags.IgnoreRootRevocationUnknown) = MyGlobals.CPVFlags.IgnoreRootRevocationUnknown, _
            "IgnoreRootRevocationUnknown | ", "")

        If parsedFlags = "" Then
            getCPVFlagsInUse = "NoFlags"
        Else
            ' Removing three characters drops the trailing " | " left after the last matched name.
            getCPVFlagsInUse = Left(parsedFlags, Len(parsedFlags) - 3)
        End If
    End Function

    ' Function getHexString
    '   - accepts an array of type bytes and returns the hex representation of the array
    '     as a string
    Public Function getHexString(ByVal arr As Byte()) As String
        ' Each byte becomes two uppercase hex digits, so {10, 255} gives "0AFF"; an empty array
        ' gives an empty string. The builder is sized for exactly two characters per byte.
        Dim hexValue As System.Text.StringBuilder = New System.Text.StringBuilder(arr.Length * 2)

        For Each b As Byte In arr
            hexValue.AppendFormat("{0:X2}", b)
        Next

        getHexString = hexValue.ToString
    End Function


    ' Class CInitInfo
    '   - capture init info so that its instance can be shared across threads...
    Public Class CInitInfo
        ''' <summary>
        ''' The default constructor leaves both flags False, meaning no outcome has been recorded
        ''' yet; the two-argument constructor sets exactly one of them.
        ''' </summary>
        Public m_fInitSuccess As Boolean = False
        Public m_fInitError As Boolean = False
        Public m_strError As String = ""

        ' Constructors...
        Public Sub New()

            ' default constructor...

        End Sub

        Public Sub New(ByVal fSuccess As Boolean, _
                        Optional ByVal strError As String = "")

            If fSuccess = True Then
                m_fInitSuccess = True
            Else
                m_fInitError = True
                m_strError = strError
            End If
        End Sub

        ''' <summary>
        ''' Returns a new instance holding the same three values, so a thread keeps a snapshot that
        ''' later changes to the shared instance do not alter.
        ''' </summary>
        Public Function MakeCopy() As CInitInfo
            Dim objReturn As New CInitInfo

            objReturn.m_fInitSuccess = m_fInitSuccess
            objReturn.m_fInitError = m_fInitError
            objReturn.m_strError = m_strError

            Return objReturn
        End Function
    End Class
End Module
