Imports System.Xml

''' <summary>
''' The scheduler as 008 hosts it: Start hands the three config nodes to InitGlobalVars, runs
''' ServiceFunctions.RunService on a worker thread and waits for its init result; Shutdown
''' signals the worker and waits for it to end.
''' </summary>
Public Class CScheduler
    Private m_fRunning As Boolean = False
    Private m_thWorker As Threading.Thread = Nothing

    Public Sub New()
        ' Created here, so it is in place before Start begins polling GetInitInfo.
        ServiceFunctions.CreateMutex(g_mInitInfo)
    End Sub

    ''' <summary>
    ''' Blocks until the worker thread reports its initialization result; True only on success.
    ''' </summary>
    Public Function Start(ByVal eMode As VelConfig.CConfig.enCCServerMode, ByVal ndCertSchedulerConfig As XmlNode, ByVal ndCertCheckConfig As XmlNode, ByVal ndVelocityConfig As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        If m_fRunning Then
            strError = "Scheduler already started"
            Return False
        End If

        Call InitGlobalVars(eMode, ndCertSchedulerConfig, ndCertCheckConfig, ndVelocityConfig, True)

        m_thWorker = New Threading.Thread(AddressOf ServiceFunctions.RunService)
        m_thWorker.Start()

        Dim objInitInfo As CInitInfo = Nothing
        Do While objInitInfo Is Nothing
            ServiceFunctions.GetInitInfo(objInitInfo)
            If objInitInfo IsNot Nothing Then
                If objInitInfo.m_fInitSuccess Then
                    Exit Do
                End If
                strError = objInitInfo.m_strError
                If strError = "" Then
                    strError = "Scheduler initialization failed"
                End If
                Return False
            End If
            Threading.Thread.Sleep(500)
        Loop

        m_fRunning = True
        Return True
    End Function

    ''' <summary>
    ''' Does nothing if Start never succeeded; otherwise returns once the worker has logged its stop.
    ''' </summary>
    Public Sub Shutdown()
        If Not m_fRunning Then
            Exit Sub
        End If
        Call ServiceFunctions.DoServerShutdown()
        m_thWorker.Join()
        m_thWorker = Nothing
        m_fRunning = False
    End Sub
End Class
