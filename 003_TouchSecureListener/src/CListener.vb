Imports System.Threading
Imports System.Xml
Imports VelConfig

''' <summary>
''' The host-facing wrapper of the TouchSecure listener: 008 creates it, starts it with its config
''' nodes and shuts it down. The listener itself runs in ServiceFunctions on its own thread.
''' </summary>
Public Class CListener
    Private m_fRunning As Boolean = False
    Private m_objService As ServiceFunctions = Nothing
    Private m_objThread As Thread = Nothing

    Public Sub New()
        m_objService = New ServiceFunctions()
        ' The mutex must exist before RunService starts publishing its init info.
        ServiceFunctions.CreateMutex(g_mInitInfo)
    End Sub

    ''' <summary>
    ''' Starts the listener and waits until it reports success or failure.
    ''' </summary>
    Public Function Start(ByVal eMode As CConfig.enCCServerMode,
            ByVal ndConfigRoot As XmlNode, ByVal ndCertCheckConfigRoot As XmlNode, ByVal ndVelocityConfigRoot As XmlNode,
            ByRef strError As String) As Boolean
        Dim objInitInfo As CInitInfo = Nothing

        strError = ""
        If m_fRunning Then
            strError = "Listener already started"
            Return False
        End If

        InitGlobalVars(eMode, ndConfigRoot, ndCertCheckConfigRoot, ndVelocityConfigRoot)

        m_objThread = New Thread(AddressOf m_objService.RunService)
        m_objThread.Start()

        While objInitInfo Is Nothing
            m_objService.GetInitInfo(objInitInfo)
            If objInitInfo Is Nothing Then
                Thread.Sleep(500)
                Continue While
            End If

            If objInitInfo.m_fInitSuccess Then Exit While

            strError = objInitInfo.m_strError
            If strError = "" Then strError = "Listener initialization failed"
            Return False
        End While

        m_fRunning = True
        Return True
    End Function

    ''' <summary>
    ''' Stops accepting clients and waits for the client threads and the service thread to finish,
    ''' so that the globals are free for the next start.
    ''' </summary>
    Public Sub Shutdown()
        If Not m_fRunning Then Exit Sub
        m_objService.DoServerShutdown()
        m_objService.WaitForThreads()
        m_objThread.Join()
        m_fRunning = False
    End Sub
End Class
