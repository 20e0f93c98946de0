Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports VelConfig
Imports System.Runtime.InteropServices
''' <summary>
''' This class is a wrapper for the CAC/PIV API listener service
''' </summary>
''' <remarks></remarks>
Public Class CListener
    Private m_fRunning As Boolean = False
    Private WithEvents m_objService As ServiceFunctions = Nothing

    Public Sub New()
        m_objService = New ServiceFunctions()
        ' The mutex must exist before RunService starts publishing its init info.
        ServiceFunctions.CreateMutex(g_mInitInfo)
    End Sub

    Private Sub m_objService_DalrivexTransactionMessage(strDalrivexIP As String, intDalrivexPort As Integer, strMsg As String) _
        Handles m_objService.DalrivexTransactionMessage
        RaiseEvent DalrivexMessage(strDalrivexIP, intDalrivexPort, strMsg)
    End Sub

    Public Event DalrivexMessage(strDalrivexIP As String, intDalrivexPort As Integer, strMsg As String)

    ''' <summary>
    ''' Start the Listener service(s)
    ''' </summary>
    ''' <param name="ndConfigRoot">The config xml node containing the Listener config info</param>
    ''' <param name="strError">Error string, blank if no error</param>
    ''' <returns>True if successfully started, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function Start(
            ByVal eMode As CConfig.enCCServerMode,
            ByVal ndConfigRoot As XmlNode, ByVal ndCertCheckConfigRoot As XmlNode, ByVal ndVelocityConfigRoot As XmlNode,
            ByRef strError As String) As Boolean

        Dim objThread As Thread
        Dim objInitInfo As CInitInfo = Nothing

        strError = ""
        ' Only one service thread may run per instance.
        If m_fRunning Then
            strError = "Listener already started"
            Return False
        End If

        'Init global vars
        InitGlobalVars(eMode, ndConfigRoot, ndCertCheckConfigRoot, ndVelocityConfigRoot, True)

        'Start service in separate thread
        objThread = New Thread(AddressOf m_objService.RunService)
        ' The service runs on its own thread, so Start can return while it keeps listening.
        objThread.Start()

        'Wait for initialization
        While objInitInfo Is Nothing
            ' Checks every 500 ms. Start returns only after the service thread has reported either
            ' success or failure.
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

        objInitInfo = Nothing

        'Success
        m_fRunning = True
        Return True
    End Function

    ''' <summary>
    ''' Shutdown the Listener service(s)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Shutdown()
        If Not m_fRunning Then Exit Sub

        ' m_fRunning is cleared only after the threads have exited, so Start cannot launch a
        ' second service while the old one is still shutting down.
        Call m_objService.DoServerShutdown()

        'Wait for all threads to shutdown
        Call m_objService.WaitForThreads()

        m_fRunning = False
    End Sub
End Class
