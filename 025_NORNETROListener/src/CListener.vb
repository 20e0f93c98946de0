''' <summary>
''' Wraps a ServiceFunctions object: it re-raises that object's NORNETROTransactionMessage event as
''' NORNETROMessage, runs the service loop on a new thread, and blocks Start until two
''' initialization results come back. m_fRunning links the calls, so a second Start is refused and
''' Shutdown acts only after a successful Start.
''' </summary>
Public Class CListener
    Private m_fRunning As Boolean = False
    Public Event NORNETROMessage(ByVal strNornetroIP As String, ByVal intNornetroPort As Integer, ByVal strMsg As String)
    Private WithEvents m_objService As ServiceFunctions = Nothing

    Private Sub m_objService_NORNETROTransactionMessage(ByVal strNornetroIP As String, ByVal intNornetroPort As Integer, ByVal strMsg As String) Handles m_objService.NORNETROTransactionMessage
        RaiseEvent NORNETROMessage(strNornetroIP, intNornetroPort, strMsg)
    End Sub
#Region "Public Subs and Functions"

    Public Sub New()
        m_objService = New ServiceFunctions
        ' Runs at construction with the global g_mInitInfo, before any service thread exists.
        ServiceFunctions.CreateMutex(g_mInitInfo)
    End Sub

    Public Function Start(ByVal eMode As VelConfig.CConfig.enCCServerMode, ByVal ndConfigRoot As Xml.XmlNode, ByVal ndCertCheckConfigRoot As Xml.XmlNode, ByVal ndVelocityConfigRoot As Xml.XmlNode, ByRef strError As String) As Boolean
        strError = ""

        If m_fRunning Then
            strError = "Listener already started"
            Return False
        End If

        'get config data
        InitGlobalVars(eMode, ndConfigRoot, ndCertCheckConfigRoot, ndVelocityConfigRoot, True)

        'start ocsp thread
        Dim NornetroMessageRunnerThread As New Threading.Thread(AddressOf m_objService.RunService)
        ' RunService keeps running on this thread after Start returns.
        NornetroMessageRunnerThread.Start()

        'wait for, and get initinfo
        Dim Info As MyGlobals.CInitInfo
        Info = Nothing
        ' Polls every 500 ms for as long as GetInitInfo(False, ...) returns Nothing. A failed
        ' result returns False, using the error it carries or a default text if that is empty.
        While Info Is Nothing
            m_objService.GetInitInfo(False, Info)
            If Not Info Is Nothing Then
                If Info.m_fInitSuccess Then Exit While
                strError = Info.m_strError
                If strError = "" Then
                    strError = "Listener initialization failed"
                End If
                Return False
            End If
            Threading.Thread.Sleep(500)
        End While

        'wait for, and get initinfo
        Info = Nothing
        While Info Is Nothing
            ' The second phase passes True and names the cert-check listener in its default error.
            ' It is reached only after the first phase succeeds.
            m_objService.GetInitInfo(True, Info)
            If Not Info Is Nothing Then
                If Info.m_fInitSuccess Then Exit While
                strError = Info.m_strError
                If strError = "" Then
                    strError = "CertCheckListener initialization failed"
                End If
                Return False
            End If
            Threading.Thread.Sleep(500)
        End While

        Info = Nothing
        ' Set only when both phases succeed, so Shutdown does nothing after a failed Start.
        m_fRunning = True
        Return True
    End Function

    Public Sub Shutdown()
        If m_fRunning Then
            ' The shutdown request comes first so that WaitForThreads has threads that are told to
            ' finish.
            m_objService.DoServerShutdown()
            m_objService.WaitForThreads()
            m_fRunning = False
        End If
    End Sub
#End Region
End Class
