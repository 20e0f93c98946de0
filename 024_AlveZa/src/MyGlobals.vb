' Holds the process-wide state shared by the rest of the program: the XML configuration roots,
' feature flags, certificate-check settings, and the mutexes that coordinate threads.
' InitGlobalVars resets everything to the declared defaults. WriteToLog appends to the log file
' while holding g_mFile, creating that mutex on first use. After releasing g_mFile it measures the
' file, and if the file has reached the size limit it calls ClearAndSaveLogFiles, which takes
' g_mFile again and rotates the log into numbered backups. The remaining helpers read file version
' numbers and copy per-thread data, reporting failures through ByRef error strings.
Option Explicit On
Imports Microsoft.VisualBasic

Friend Module MyGlobals

#Region "Pubic Consts/ReadOnly Data"
    Public Const VELOCITY_LOG_APP_NAME = "UnattenedEnrollment"
    Public Const APP_NAME = "Torvodor AlveZa Process"
    Public Const LOG_FILE = "AlveZaLog.txt"
    Public Const CERT_VALIDATOR_DLL = "CertValidator.dll"
#End Region

#Region "Module Level Variables"
    ''' <summary>
    ''' Configuration sections handed in by InitGlobalVars; each may be Nothing if the caller passes
    ''' Nothing.
    ''' </summary>
    Public g_ndConfigRoot As Xml.XmlNode = Nothing
    Public g_ndFascnConfigRoot As Xml.XmlNode = Nothing
    Public g_ndVelocityConfigRoot As Xml.XmlNode = Nothing
    Public g_ndCertCheckConfigRoot As System.Xml.XmlNode = Nothing
    Public g_ndPamConfigRoot As Xml.XmlNode = Nothing
    Public g_ndUuidConfigRoot As Xml.XmlNode = Nothing

    Public g_objInit As CInitInfo = Nothing
    ''' <summary>
    ''' InitGlobalVars closes and clears this mutex only when it is called with fIgnoreInitInfoMutex
    ''' set to False.
    ''' </summary>
    Public g_mInitInfo As System.Threading.Mutex
    Public g_fShutdown As Boolean = False
    Public g_strNewUserPersonGroup As String = ""
    Public g_fLogAllTransactions As Boolean = False
    Public g_fCheckPivCert As Boolean = False
    Public g_fCheckCardCert As Boolean = False
    Public g_fUpdateExistingUserCerts As Boolean = False
    Public g_fCreateCredentials As Boolean = True
    Public g_mThreadCount As System.Threading.Mutex
    ''' <summary>
    ''' Serializes writes to the log file and log rotation. WriteToLog creates it lazily, and
    ''' InitGlobalVars closes it and sets it back to Nothing.
    ''' </summary>
    Public g_mFile As System.Threading.Mutex
    Public g_lngThreadCount As Long = 0
    ''' <summary>
    ''' Measured in megabytes, because it is compared with the MB figure from GetFileSize. A value
    ''' of 0 or less turns off the size check entirely.
    ''' </summary>
    Public g_lngMaxLogFileSize As Long = 100
    ''' <summary>
    ''' Number of numbered backups to keep. For example, 3 keeps prefix.1.txt to prefix.3.txt; 0
    ''' keeps no backups.
    ''' </summary>
    Public g_lngMaxBackupLogFiles As Long = 1
    Public g_eCheckCertApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
    Public g_eCheckCertType As enCheckCertType = enCheckCertType.ctUNDEFINED
    Public g_strEvsatorSystemId As String = ""
    Public g_strEvsatorLicense As String = ""
    Public g_strEvsatorScvpUrl As String = ""
    Public g_arrEvsatorOcspUrls As String() = Nothing
    Public g_intEvsatorTimeout As Integer = 30
    Public g_fDoPamEnrollment As Boolean = False
    Public g_strCertValidatorAssemblyPath As String = ""
#End Region

#Region "Public Methods"
    Public Sub WriteToLog(ByVal str As String, Optional ByVal fWriteLine As Boolean = True)
        Dim strFilepath As String = MyFunctions.AppPath() & LOG_FILE
        ' CompareExchange stores mNew only if the field is still Nothing. When two threads race,
        ' exactly one mutex is published and the losing thread closes its own copy.
        If (g_mFile Is Nothing) Then
            Dim mNew As New System.Threading.Mutex(False)
            If Not (System.Threading.Interlocked.CompareExchange(g_mFile, mNew, Nothing) Is Nothing) Then
                mNew.Close()
            End If
        End If

        ' A Mutex is reentrant for its owning thread, so WaitOne blocks only while a different
        ' thread holds it.
        g_mFile.WaitOne()

        ' If AppendText fails, logfile stays Nothing and the following calls also fail silently.
        ' Err still holds the error, so the check below reports it to the event log instead of
        ' raising it.
        On Error Resume Next
        Dim logfile As IO.StreamWriter = IO.File.AppendText(strFilepath)
        If (fWriteLine) Then
            logfile.WriteLine(str)
        Else
            logfile.Write(str)
        End If

        If (Err.Number <> 0) Then
            WriteToEventLog("Error writing to log file: '" & strFilepath & "'; Error #" & Err.Number & ", " & Err.Description, EventLogEntryType.Error)
        End If
        logfile.Close()
        On Error GoTo 0

        ' The mutex is released before the size check, so other threads can write between this
        ' release and the rotation. ClearAndSaveLogFiles checks the size again once it holds the
        ' mutex.
        g_mFile.ReleaseMutex()

        If (g_lngMaxLogFileSize > 0) Then
            Dim strError As String = ""
            Dim numSize As Single
            ' Example: a 105 MB log against a 100 MB limit gives 105 >= 100, so the directory
            ' containing the log is passed on for rotation. If GetFileSize fails, nothing is
            ' rotated.
            If (GetFileSize(strFilepath, numSize, strError)) Then
                If (numSize >= g_lngMaxLogFileSize) Then
                    WriteToEventLog("Current log filesize is " & numSize & " MB, and the max log file size is set to " & g_lngMaxLogFileSize & " MB.  About to clear and backup log files...", EventLogEntryType.Information)
                    If (ClearAndSaveLogFiles(FilePathOnly(strFilepath))) Then
                        WriteToEventLog("log file successfully cleared", EventLogEntryType.Information)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh CFascnUDF from each entry's m_eField and m_lngUdf, so the caller gets objects
    ''' separate from the shared table. The array order follows the Hashtable's key enumeration. It
    ''' returns Nothing when the table is Nothing or empty.
    ''' </summary>
    Public Function GetFascnUdfsForNewThread(ByVal htOrigUdfs As Hashtable) As CConfig.CFascnUDF()
        Dim udfs As CConfig.CFascnUDF() = Nothing
        If (Not htOrigUdfs Is Nothing AndAlso htOrigUdfs.Count > 0) Then
            ReDim udfs(htOrigUdfs.Count - 1)
            Dim lngIndex As Long = 0
            Dim col As IEnumerator = htOrigUdfs.Keys().GetEnumerator()
            While (col.MoveNext())
                Dim vntKey As Object = col.Current()
                Dim currUdf As CConfig.CFascnUDF = DirectCast(htOrigUdfs.Item(vntKey), CConfig.CFascnUDF)

                Dim udf As New CConfig.CFascnUDF(currUdf.m_eField, currUdf.m_lngUdf)
                udfs(lngIndex) = udf
                lngIndex += 1

                udf = Nothing
            End While
        End If

        Return udfs
    End Function

    ''' <summary>
    ''' Returns False with a message when FileInfo or Length throws, for example on a missing file;
    ''' both sizes are then left at -1. Example: 2,097,152 bytes gives 2 MB and 2048 KB.
    ''' </summary>
    Private Function GetFileSize(ByVal strPath As String, ByRef numSizeInMb As Single, Optional ByRef strError As String = "", Optional ByRef numSizeInKb As Single = -1) As Boolean
        strError = ""
        numSizeInMb = -1
        numSizeInKb = -1

        Dim lngSize As Long = 0
        Try
            Dim f As New System.IO.FileInfo(strPath)
            lngSize = f.Length
        Catch ex As Exception
            strError = "Exception raised: " & ex.Message
            Return False
        End Try
        numSizeInMb = lngSize / 1048576
        numSizeInKb = lngSize / 1024

        Return True
    End Function

    ''' <summary>
    ''' Rotates the live log into numbered backups and then recreates it. It holds g_mFile for
    ''' the whole run, and every return path releases it, so any new early return must release it
    ''' too.
    ''' </summary>
    Private Function ClearAndSaveLogFiles(ByVal strPath As String) As Boolean

        If (Not g_mFile Is Nothing) Then
            g_mFile.WaitOne()
        End If

        strPath = GetValidPathString(strPath)
        Dim strPrefix As String = FilePrefixOnly(LOG_FILE)
        ' Another thread may have rotated the log while this one waited for g_mFile.
        Dim numCurrSize As Single
        If (GetFileSize(strPath & strPrefix & ".txt", numCurrSize)) AndAlso (numCurrSize < g_lngMaxLogFileSize) Then
            If (Not g_mFile Is Nothing) Then
                g_mFile.ReleaseMutex()
            End If
            Return False
        End If
        Dim htOldLogFiles As New Hashtable
        ' Dir with a wildcard lists the matching names one at a time, and calling Dir() again
        ' returns the next name. A name such as prefix.2.txt splits into three parts, and its
        ' middle part 2 becomes the key. The live log and names with any other shape are skipped.
        Dim strFile As String = Dir(strPath & strPrefix & ".*")
        While (strFile <> "")
            If Not (LCase(strFile) = LCase(strPrefix & ".txt")) Then
                Dim strParts As Object = Split(strFile, ".")
                If (UBound(strParts) = 2) Then
                    Dim intIndex As Integer
                    If (GetInt(strParts(1), intIndex)) Then
                        If Not (htOldLogFiles.ContainsKey(intIndex)) Then
                            htOldLogFiles.Add(intIndex, strFile)
                        End If
                    End If
                End If
            End If
            strFile = Dir()
        End While
        ' Backup file names sorted by ascending numeric index.
        Dim colKeys As Collection = GetKeyValuesInOrder(htOldLogFiles)

        Dim strError As String = ""
        Dim lngCntBackups As Long = 0
        ' When there are no existing backups and g_lngMaxBackupLogFiles is 0, this block is
        ' skipped and control goes straight to recreating the log below.
        If (colKeys.Count > 0) Or (g_lngMaxBackupLogFiles > 0) Then
            'make a temp path/subfolder to do our work
            Dim strTempPath As String = strPath & "temp" & APP_NAME & "\"
            ' Removes any temp folder left behind by an earlier run whose restore step failed.
            DeletePath(strTempPath)

            If Not (VerifyPath(strTempPath, strError)) Then
                strError = "unable to create temp path '" & strTempPath & "', returned error is: " & strError
            Else
                Dim strFilename As String = strPrefix & ".txt"
                ' The live log is moved first; if that move fails, no backups are touched.
                If Not (MoveFile(strPath & strFilename, strTempPath & strFilename, strError)) Then
                    strError = "unable to move log file to temp path, returned error is: " & strError
                Else
                    For Each strFilename In colKeys
                        If Not (MoveFile(strPath & strFilename, strTempPath & strFilename, strError)) Then
                            strError = "unable to move old log file to temp path, returned error is: " & strError
                            Exit For
                        End If
                    Next
                End If
            End If

            If (strError = "") Then
                If (g_lngMaxBackupLogFiles > 0) Then
                    ' The old live log becomes .1, and the backup at sorted position k becomes k+1
                    ' until the limit is reached. Example: limit 3 with existing .1, .2 and .5
                    ' gives live to .1, .1 to .2, .2 to .3, and .5 is dropped when the temp folder
                    ' is deleted. Gaps in the numbering are closed up.
                    If Not (CopyFile(strTempPath & strPrefix & ".txt", strPath & strPrefix & ".1.txt", strError, True)) Then
                        strError = "unable to save new version of backup file '" & strPrefix & ".1.txt'; returned error is: " & strError
                    Else
                        lngCntBackups = 1
                        Dim lngIndex As Long
                        For lngIndex = 1 To colKeys.Count
                            ' Stops once the next backup number would go past
                            ' g_lngMaxBackupLogFiles.
                            If ((lngIndex + 1) <= g_lngMaxBackupLogFiles) Then
                                If Not (CopyFile(strTempPath & colKeys.Item(lngIndex), strPath & strPrefix & "." & (lngIndex + 1) & ".txt", strError, True)) Then
                                    strError = "unable to save new version of backup file '" & strPrefix & "." & (lngIndex + 1) & ".txt'; returned error is: " & strError
                                    Exit For
                                Else
                                    lngCntBackups += 1
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            ' On failure the live log and any moved backups are copied back before the temp
            ' folder is removed; the temp folder is kept if that does not succeed.
            Dim fRestored As Boolean = True
            ' Restored files get back their original names in strPath, so a failed rotation leaves
            ' the numbering as it was.
            If (strError <> "") Then
                Dim strRestoreError As String = ""
                Dim strRestoreFile As String
                For Each strRestoreFile In colKeys
                    If (IO.File.Exists(strTempPath & strRestoreFile)) Then
                        If Not (CopyFile(strTempPath & strRestoreFile, strPath & strRestoreFile, strRestoreError, True)) Then
                            fRestored = False
                        End If
                    End If
                Next
                If (IO.File.Exists(strTempPath & strPrefix & ".txt")) Then
                    If Not (CopyFile(strTempPath & strPrefix & ".txt", strPath & strPrefix & ".txt", strRestoreError, True)) Then
                        fRestored = False
                    End If
                End If
            End If
            If (fRestored) Then
                DeletePath(strTempPath)
            End If
        End If

        ' On the error path a note is appended to the log and the mutex is released before writing
        ' to the event log; the function returns False.
        If Not (strError = "") Then
            Dim strMsg As String = "ClearAndSaveLogFiles Error: " & strError & "; current log file will not be cleared"

            On Error Resume Next
            ' Uses AppPath() rather than strPath, so the note goes to the log in the application
            ' folder.
            Dim logfile As IO.StreamWriter = IO.File.AppendText(AppPath() & strPrefix & ".txt")
            logfile.WriteLine(Now.ToString() & ":" & vbTab & strMsg)
            logfile.Close()
            On Error GoTo 0

            If Not (g_mFile Is Nothing) Then
                g_mFile.ReleaseMutex()
            End If
            WriteToEventLog(strMsg, EventLogEntryType.Error)

            Return False
        End If

        On Error Resume Next
        Dim strMessage As String
        ' CreateText creates the file or truncates it. The new log begins with a row of 150
        ' asterisks and the count of backups saved.
        Dim logfile2 As IO.StreamWriter = IO.File.CreateText(AppPath() & strPrefix & ".txt")
        logfile2.WriteLine(vbCrLf & New String("*", 150) & vbCrLf)
        If (lngCntBackups = 1) Then
            strMessage = "1 backup file was saved"
        Else
            strMessage = lngCntBackups & " backup files were saved"
        End If
        logfile2.WriteLine(Now.ToString() & ":" & vbTab & "Log File has been cleared, " & strMessage & "..." & vbCrLf)
        logfile2.Close()
        On Error GoTo 0

        If (Not g_mFile Is Nothing) Then
            g_mFile.ReleaseMutex()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Performs an insertion sort of the integer keys into a 1-based Collection, putting each key
    ''' in front of the first larger value or at the end. Hashtable keys are unique, so no ties
    ''' arise. Example: keys 5, 2, 9 give 2, 5, 9, which are then mapped to their file names.
    ''' </summary>
    Private Function GetKeyValuesInOrder(ByVal ht As Hashtable) As Collection
        Dim colValues As New Collection
        Dim intNewIndex As Integer
        Dim col As IEnumerator = ht.Keys.GetEnumerator()
        While (col.MoveNext())
            intNewIndex = CInt(col.Current())

            Dim fFound As Boolean = True
            Dim lngIndex As Long = 1
            While (lngIndex <= colValues.Count And fFound)
                Dim intCurrValue As Integer = colValues(lngIndex)
                If (intNewIndex < intCurrValue) Then
                    colValues.Add(intNewIndex, , lngIndex)
                    fFound = False
                Else
                    lngIndex += 1
                End If
            End While

            If (fFound) Then
                colValues.Add(intNewIndex)
            End If
        End While

        Dim colFiles As New Collection
        Dim col2 As IEnumerator = colValues.GetEnumerator()
        While (col2.MoveNext())
            intNewIndex = CInt(col2.Current())
            colFiles.Add(ht.Item(intNewIndex))
        End While
        colValues = Nothing

        Return colFiles
    End Function

    ''' <summary>
    ''' Strips one trailing backslash and rejects a blank path, then creates the directory if it
    ''' does not exist. Any exception becomes strError, and the function returns False.
    ''' </summary>
    Private Function VerifyPath(ByVal strPath As String, ByRef strError As String) As Boolean
        strError = ""

        strPath = GetValidPathString(strPath)
        If (Right(strPath, 1) = "\") Then
            strPath = Left(strPath, Len(strPath) - 1)
        End If

        If (strPath = "") Then
            strError = "path can't be blank"
            Return False
        End If

        Try
            Dim objDirToCheck As New System.IO.DirectoryInfo(strPath)
            If Not (PathExists(objDirToCheck)) Then
                CreatePath(objDirToCheck)
            End If

        Catch ex As Exception
            strError = "Error checking local filepath '" & strPath & ": " & ex.Message
        End Try

        If (strError <> "") Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The parameter is ByRef, so the caller's own field is set to Nothing. Errors raised by Close
    ''' are ignored.
    ''' </summary>
    Public Sub ClearMutex(ByRef obj As System.Threading.Mutex)
        If Not (obj Is Nothing) Then
            On Error Resume Next
            obj.Close()
            On Error GoTo 0
            obj = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Restores every global to the same default as its declaration. With the default
    ''' fIgnoreInitInfoMutex of True, g_mInitInfo is kept. Because g_mFile is cleared here, the next
    ''' WriteToLog creates a new log mutex.
    ''' </summary>
    Public Sub InitGlobalVars(ByVal ndConfigRoot As Xml.XmlNode, ByVal ndFascnConfigRoot As Xml.XmlNode, ByVal ndVelocityConfigRoot As Xml.XmlNode, ByVal ndCertCheckConfigRoot As Xml.XmlNode, ByVal ndPamConfigRoot As Xml.XmlNode, ByVal ndUuidConfigRoot As Xml.XmlNode, Optional fIgnoreInitInfoMutex As Boolean = True)
        g_ndConfigRoot = ndConfigRoot
        g_ndFascnConfigRoot = ndFascnConfigRoot
        g_ndVelocityConfigRoot = ndVelocityConfigRoot
        g_ndCertCheckConfigRoot = ndCertCheckConfigRoot
        g_ndPamConfigRoot = ndPamConfigRoot
        g_ndUuidConfigRoot = ndUuidConfigRoot

        g_objInit = Nothing
        If (fIgnoreInitInfoMutex = False) Then
            ClearMutex(g_mInitInfo)
        End If

        g_fShutdown = False
        g_strNewUserPersonGroup = ""
        g_fLogAllTransactions = False
        g_fCheckPivCert = False
        g_fCheckCardCert = False
        g_fUpdateExistingUserCerts = False
        g_fCreateCredentials = True
        ClearMutex(g_mThreadCount)
        ClearMutex(g_mFile)
        g_lngThreadCount = 0
        g_lngMaxLogFileSize = 100
        g_lngMaxBackupLogFiles = 1
        g_eCheckCertApi = enCheckCertApi.cmUNDEFINED
        g_eCheckCertType = enCheckCertType.ctUNDEFINED
        g_strEvsatorSystemId = ""
        g_strEvsatorLicense = ""
        g_strEvsatorScvpUrl = ""
        g_arrEvsatorOcspUrls = Nothing
        g_intEvsatorTimeout = 30
        g_fDoPamEnrollment = False
        g_strCertValidatorAssemblyPath = ""
    End Sub

    ''' <summary>
    ''' Plain string concatenation, so g_strCertValidatorAssemblyPath must either end with a path
    ''' separator or be empty.
    ''' </summary>
    Public Function GetCertValidatorFile() As String
        Return g_strCertValidatorAssemblyPath & CERT_VALIDATOR_DLL
    End Function

    ''' <summary>
    ''' Reads the version of PIVCheckAPI.NET.dll from the cert validator folder. The two functions
    ''' that follow use the same pattern for files in AppPath().
    ''' </summary>
    Public Function GetEvsatorVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""
        If Not (GetAssemblyVersion(g_strCertValidatorAssemblyPath & "PIVCheckAPI.NET.dll", strVersionInfo, strError)) Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If
        Return True
    End Function

    Public Function GetSdkVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""
        If Not (GetAssemblyVersion(AppPath() & "VelocityAdapter.dll", strVersionInfo, strError)) Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If
        Return True
    End Function

    Public Function GetEMSupportVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""
        If Not (GetAssemblyVersion(AppPath() & "TorvodorEMSupport.dll", strVersionInfo, strError)) Then
            strVersionInfo = ""
            strError = "Error getting version info: " & strError
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the file version parts, for example 2.1.0.7. If the error description is just the file
    ''' name, the code checks whether the file exists and reports "File not found" when Dir finds
    ''' nothing.
    ''' </summary>
    Private Function GetAssemblyVersion(ByVal strFile As String, ByRef strVersion As String, ByRef strError As String) As Boolean
        strError = ""
        strVersion = ""

        Dim vData As System.Diagnostics.FileVersionInfo = Nothing
        On Error Resume Next
        vData = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile)
        If (Err.Number <> 0) Then
            Dim strErr As String = Err.Description
            If LCase(Trim(strFile)) = LCase(Trim(strErr)) Then
                strErr = "" 'file not found case...in .Net, the error description, in this case, is just the filename 
                If (Dir(strFile) = "") Then
                    strErr = "File not found"
                End If
            End If
            strError = "Error getting version info for file: '" & strFile & "'; Error #" & Err.Number & ", " & strErr
            Return False
        End If
        On Error GoTo 0
        With vData
            strVersion = .FileMajorPart & "." & .FileMinorPart & "." & .FileBuildPart & "." & .FilePrivatePart
        End With
        vData = Nothing

        Return True
    End Function
#End Region

#Region "Module Level Classes for Shared Data"
    ''' <summary>
    ''' Compares two boxed Integers. DirectCast throws InvalidCastException if either argument is
    ''' not an Integer.
    ''' </summary>
    Public Class CIntComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim intX As Integer = DirectCast(x, Integer)
            Dim intY As Integer = DirectCast(y, Integer)
            Return intX.CompareTo(intY)
        End Function
    End Class

    ''' <summary>
    ''' Records the outcome of initialization. The parameterless constructor leaves both flags
    ''' False. The other constructor sets exactly one of them and keeps strError only on failure.
    ''' MakeCopy returns a separate instance holding the same three values.
    ''' </summary>
    Public Class CInitInfo
        ' Init variables
        Public m_fInitSuccess As Boolean = False
        Public m_fInitError As Boolean = False
        Public m_strError As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal fSuccess As Boolean, Optional ByVal strError As String = "")
            If (fSuccess = True) Then
                m_fInitSuccess = True
            Else
                m_fInitError = True
                m_strError = strError
            End If
        End Sub

        Public Function MakeCopy() As CInitInfo
            Return New CInitInfo With {.m_fInitSuccess = m_fInitSuccess, .m_fInitError = m_fInitError, .m_strError = m_strError}
        End Function
    End Class
#End Region

#Region "Global Enumerations"
    ''' <summary>
    ''' cmUNDEFINED is the value InitGlobalVars restores.
    ''' </summary>
    Public Enum enCheckCertApi
        cmUNDEFINED
        cmCorestreet
        cmEvsator
    End Enum

    ''' <summary>
    ''' ctUNDEFINED is the value InitGlobalVars restores.
    ''' </summary>
    Public Enum enCheckCertType
        ctUNDEFINED
        ctOcsp
        ctScvp
    End Enum
#End Region
End Module
