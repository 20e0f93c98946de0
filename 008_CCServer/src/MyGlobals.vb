Option Explicit On

''' <summary>
''' The service's shared state and its own log, CCServer.txt beside the program. The log rolls
''' over into CCServer.1.txt ... CCServer.N.txt (N = g_lngMaxBackupLogFiles) once it reaches
''' g_lngMaxLogFileSize MB; a size of 0 turns rolling off.
''' </summary>
Public Module MyGlobals
    Public Const APP_NAME As String = "Velocity Cert Check Service"
    Private Const LOG_FILE_PREFIX As String = "CCServer"

    Public g_eCCServerMode As VelConfig.CConfig.enCCServerMode
    Public g_fShutdown As Boolean = False
    Public g_mFile As Threading.Mutex
    Public g_VelocityDBConfigMode As Boolean = False
    Public g_FICAMMode As Boolean = False
    Public g_lngMaxLogFileSize As Long = 0
    Public g_lngMaxBackupLogFiles As Long = 0
    Public g_EvsaTorLicense As String = ""

    Public Sub WriteToLog(ByVal str As String, ByVal fWriteLine As Boolean, ByVal fTimeStamp As Boolean)
        Dim strPath As String = AppPath() & LOG_FILE_PREFIX & ".txt"
        Dim m As Threading.Mutex = g_mFile
        If m IsNot Nothing Then m.WaitOne()
        Try
            If fTimeStamp Then str = DateTime.Now & "  " & str
            If fWriteLine Then str = str & vbCrLf
            IO.File.AppendAllText(strPath, str)

            If g_lngMaxLogFileSize > 0 AndAlso New IO.FileInfo(strPath).Length >= g_lngMaxLogFileSize * 1024 * 1024 Then
                Dim strBase As String = AppPath() & LOG_FILE_PREFIX
                If IO.File.Exists(strBase & "." & g_lngMaxBackupLogFiles & ".txt") Then IO.File.Delete(strBase & "." & g_lngMaxBackupLogFiles & ".txt")
                For i As Long = g_lngMaxBackupLogFiles - 1 To 1 Step -1
                    If IO.File.Exists(strBase & "." & i & ".txt") Then IO.File.Move(strBase & "." & i & ".txt", strBase & "." & (i + 1) & ".txt")
                Next
                If g_lngMaxBackupLogFiles > 0 Then
                    IO.File.Move(strPath, strBase & ".1.txt")
                Else
                    IO.File.Delete(strPath)
                End If
            End If
        Catch ex As Exception
            WriteToEventLog("Error writing to log file: '" & strPath & "'; " & ex.Message, Diagnostics.EventLogEntryType.Error)
        Finally
            If m IsNot Nothing Then m.ReleaseMutex()
        End Try
    End Sub

    Public Function LoadTextFile(ByVal strFile As String, ByRef strText As String, ByRef strError As String) As Boolean
        strText = ""
        strError = ""
        Try
            strText = IO.File.ReadAllText(strFile)
            Return True
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function
End Module
