' Wraps a ServiceFunctions instance that does the enrollment work on its own thread, and gives
' callers a start, submit and stop cycle around it. Start loads the global configuration, launches
' the service loop on a worker thread and blocks until the service reports an init result. Only
' after a successful start do ProcessTransaction and ProcessDalrivexTransaction accept work. Those
' methods validate the request, copy it and hand the copy to the service. Registration outcomes
' come back as service events, which this class re-raises to its own listeners, and Shutdown asks
' the service to stop and waits for its threads before clearing the running flag.
Imports AlveZa.MyGlobals
Imports System.Xml

Public Class CEnroller
    ''' <summary>
    ''' Set only after Start sees a successful init result, and cleared only after Shutdown has
    ''' waited for the service threads; it blocks a second Start and rejects submissions made before
    ''' startup.
    ''' </summary>
    Private m_fRunning As Boolean = False
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the service's registration events; the
    ''' instance is created once in the constructor and kept across Start and Shutdown.
    ''' </summary>
    Private WithEvents m_objService As ServiceFunctions = Nothing


    Public Event NornetroUserRegistered(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal lngNewCredentialId As Long)
    Public Event NornetroUserAlreadyRegistered(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long)
    Public Event NornetroRegistrationFailed(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal strError As String)

    Public Sub New()
        m_objService = New ServiceFunctions()
        ' Runs here, before Start launches the worker thread and begins polling GetInitInfo, so
        ' the g_mInitInfo setup is in place ahead of both.
        ServiceFunctions.CreateMutex(g_mInitInfo)
    End Sub


    Public ReadOnly Property IsRunning() As Boolean
        Get
            ' Reports False as soon as g_fShutdown is set, even if m_fRunning has not yet been
            ' cleared.
            If m_fRunning And Not g_fShutdown Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    Private Sub m_objService_NornetroUserAlreadyRegistered(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long) Handles m_objService.NornetroUserAlreadyRegistered
        RaiseEvent NornetroUserAlreadyRegistered(strNornetroIP, strPivCardName, lngHostUserId)
    End Sub

    Private Sub m_objService_NornetroUserRegistered(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal lngNewCredentialId As Long) Handles m_objService.NornetroUserRegistered
        RaiseEvent NornetroUserRegistered(strNornetroIP, strPivCardName, lngHostUserId, lngNewCredentialId)
    End Sub

    ''' <summary>
    ''' The service's failure event is re-raised under the shorter name NornetroRegistrationFailed.
    ''' </summary>
    Private Sub m_objService_NornetroUserRegistrationFailed(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal strError As String) Handles m_objService.NornetroUserRegistrationFailed
        RaiseEvent NornetroRegistrationFailed(strNornetroIP, strPivCardName, strError)
    End Sub


    Public Function Start(ByVal ndConfigRoot As XmlNode, ByVal ndFascnConfigRoot As XmlNode, ByVal ndVelocityConfigRoot As XmlNode, ByVal ndCertCheckConfigRoot As XmlNode, ByVal ndPamConfigRoot As XmlNode, ByVal ndUuidConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""

        If m_fRunning Then
            strError = "Enroller already started"
            Return False
        End If

        ' Runs before the worker thread is created, so the globals are already set from the six
        ' config nodes when RunService begins.
        Call InitGlobalVars(ndConfigRoot, ndFascnConfigRoot, ndVelocityConfigRoot, ndCertCheckConfigRoot, ndPamConfigRoot, ndUuidConfigRoot, True)

        Dim thWorkerThread As New System.Threading.Thread(AddressOf m_objService.RunService)
        thWorkerThread.Start()

        Dim objInitInfo As CInitInfo = Nothing
        ' Polls every 500 ms until the service publishes an init result. A failed result returns
        ' False with the service's message, or a default message if that is blank, and leaves
        ' m_fRunning False.
        Do While objInitInfo Is Nothing
            m_objService.GetInitInfo(objInitInfo)
            If objInitInfo IsNot Nothing Then
                If objInitInfo.m_fInitSuccess Then
                    Exit Do
                End If
                strError = objInitInfo.m_strError
                If strError = "" Then
                    strError = "Enroller initialization failed"
                End If
                Return False
            End If
            System.Threading.Thread.Sleep(500)
        Loop
        objInitInfo = Nothing

        m_fRunning = True
        Return True
    End Function

    ''' <summary>
    ''' One request for ProcessTransaction: target IP, port and the transaction XML text.
    ''' </summary>
    Public Class CNornetroTransactionData
        Public m_strNornetroIP As String
        Public m_intNornetroPort As Integer
        Public m_strTransactionXml As String
        Public Sub New(ByVal strNornetroIP As String, ByVal intNornetroPort As Integer, ByVal strTransactionXml As String)
            m_strNornetroIP = strNornetroIP
            m_intNornetroPort = intNornetroPort
            m_strTransactionXml = strTransactionXml
        End Sub
    End Class

    Public Class CDalrivexTransactionData
        Public m_strDalrivexIP As String
        Public m_intDalrivexPort As Integer
        Public m_strTransactionXml As String
        Public Sub New(ByVal strDalrivexIP As String, ByVal intDalrivexPort As Integer, ByVal strTransactionXml As String)
            m_strDalrivexIP = strDalrivexIP
            m_intDalrivexPort = intDalrivexPort
            m_strTransactionXml = strTransactionXml
        End Sub
    End Class


    ''' <summary>
    ''' True means only that the transaction was handed to the service. The registration outcome
    ''' arrives later through the NornetroUserRegistered, NornetroUserAlreadyRegistered or
    ''' NornetroRegistrationFailed events.
    ''' </summary>
    Public Function ProcessTransaction(ByVal objData As CNornetroTransactionData, ByRef strError As String) As Boolean
        ' Checks run in the order running, shutdown, null data, blank IP, blank XML, and the first
        ' failure sets strError and returns False. Because VB string equality treats Nothing as
        ' equal to "", a null IP or null XML is rejected as blank. The port is not checked.
        strError = ""

        If Not m_fRunning Then
            strError = "Enroller is not running"
            Return False
        End If
        If g_fShutdown Then
            strError = "Enroller is shutting down"
            Return False
        End If
        If objData Is Nothing Then
            strError = "CNornetroTransactionData is NULL"
            Return False
        End If
        If objData.m_strNornetroIP = "" Then
            strError = "strNornetroIP string is blank"
            Return False
        End If
        If objData.m_strTransactionXml = "" Then
            strError = "strTransactionXml string is blank"
            Return False
        End If

        ' A fresh copy is handed to the service, so later changes the caller makes to objData do
        ' not reach the submitted request.
        Dim objTransactionData As New CNornetroTransactionData(objData.m_strNornetroIP, objData.m_intNornetroPort, objData.m_strTransactionXml)
        Call m_objService.ProcessNornetroTransaction(objTransactionData)
        Return True
    End Function


    ''' <summary>
    ''' Same checks, copy and hand-off as ProcessTransaction, but for Dalrivex requests; True again
    ''' means only that the service was given the request.
    ''' </summary>
    Public Function ProcessDalrivexTransaction(ByVal objData As CDalrivexTransactionData, ByRef strError As String) As Boolean
        strError = ""

        If Not m_fRunning Then
            strError = "Enroller is not running"
            Return False
        End If
        If g_fShutdown Then
            strError = "Enroller is shutting down"
            Return False
        End If
        If objData Is Nothing Then
            strError = "CDalrivexTransactionData is NULL"
            Return False
        End If
        If objData.m_strDalrivexIP = "" Then
            strError = "strDalrivexIP string is blank"
            Return False
        End If
        If objData.m_strTransactionXml = "" Then
            strError = "strTransactionXml string is blank"
            Return False
        End If

        Dim objTransactionData As New CDalrivexTransactionData(objData.m_strDalrivexIP, objData.m_intDalrivexPort, objData.m_strTransactionXml)
        Call m_objService.ProcessDalrivexTransaction(objTransactionData)
        Return True
    End Function

    ''' <summary>
    ''' Does nothing if Start never succeeded. The running flag is cleared only after WaitForThreads
    ''' returns, so submissions still pass the running check until then.
    ''' </summary>
    Public Sub Shutdown()
        If Not m_fRunning Then
            Exit Sub
        End If
        Call m_objService.DoServerShutdown()
        Call m_objService.WaitForThreads()
        m_fRunning = False
    End Sub
End Class
