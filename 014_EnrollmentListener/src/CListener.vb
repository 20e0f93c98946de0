' Wraps one ServiceFunctions object that does the real work. The constructor creates it and its
' mutex. Start loads the global configuration, runs the service loop on its own thread, and then
' waits until both the enrollment listener and the certificate-check listener report how their
' setup went. The send methods check the listener state and the input, then hand a fresh copy of
' the data to the service. Shutdown signals the service and waits for its threads. Start must
' succeed before any send is accepted.
Imports VelConfig

Public Class CListener
	''' <summary>
	''' Set to True only after both listener setups succeed, and cleared by Shutdown.
	''' </summary>
	Private m_fRunning As Boolean = False
	Private WithEvents m_objService As ServiceFunctions = Nothing

	Public Sub New()
		m_objService = New ServiceFunctions
        ServiceFunctions.CreateMutex(MyGlobals.g_mInitInfo)
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            ' Reports False once the global shutdown flag is set, even while m_fRunning is still
            ' True.
            If m_fRunning = True And g_fShutdown = False Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Function Start(eMode As CConfig.enCCServerMode, ndConfigRoot As Xml.XmlNode, ndFascnConfigRoot As Xml.XmlNode,
						  ndVelocityConfigRoot As Xml.XmlNode, ndCertCheckConfigRoot As Xml.XmlNode, ndPamConfigRoot As Xml.XmlNode, ndUuidConfigRoot As Xml.XmlNode, ByRef strError As String) As Boolean
        strError = ""

        If m_fRunning Then
            strError = "Listener already started"
            Return False
        End If

        ' Globals are set before the loop thread starts, so the loop reads the new configuration.
        MyGlobals.InitGlobalVars(eMode, ndConfigRoot, ndFascnConfigRoot, ndVelocityConfigRoot, ndCertCheckConfigRoot, ndPamConfigRoot, ndUuidConfigRoot, True)

		'
		' tell the ServiceFunctions object to start its processing loop
		'
		Dim thdProcessingLoop As New System.Threading.Thread(AddressOf m_objService.RunService)
		thdProcessingLoop.Start()

		Dim objInitInfo As MyGlobals.CInitInfo = Nothing

		'
		' wait for the EnrollmentListener init to complete
		'
		While objInitInfo Is Nothing
			' False asks for the enrollment listener's result. objInitInfo stays Nothing until
			' that result exists, so the loop polls every 500 ms with no upper limit.
			m_objService.GetInitInfo(False, objInitInfo)
			If objInitInfo IsNot Nothing Then
				If objInitInfo.m_fInitSuccess = True Then
					Exit While
				Else
					strError = objInitInfo.m_strError
					' Gives a message even when the failed result carries no text.
					If strError = "" Then strError = "Listener initialization failed"
					Return False
				End If
			Else
				System.Threading.Thread.Sleep(500)
			End If
		End While

		' Must be reset, or the next loop would be skipped because it would still hold the
		' enrollment result.
		objInitInfo = Nothing


		'
		' wait for the CertCheckListener init to complete
		'
		While objInitInfo Is Nothing
			' True asks for the certificate-check listener's result.
			m_objService.GetInitInfo(True, objInitInfo)
			If objInitInfo IsNot Nothing Then
				If objInitInfo.m_fInitSuccess = True Then
					Exit While
				Else
					strError = objInitInfo.m_strError
					If strError = "" Then strError = "CertCheckListener initialization failed"
					Return False
				End If
			Else
				System.Threading.Thread.Sleep(500)
			End If
		End While

		objInitInfo = Nothing

		' Reached only when both setups reported success.
		m_fRunning = True
		Return True
	End Function

	Public Function SendTransaction(ByVal objData As CNornetroTransactionData, ByRef strError As String) As Boolean

		strError = ""

		'
		' validate the EnrollmentListener state
		'
		If m_fRunning = False Then
			strError = "EnrollmentListener is not running"
			Return False
		End If

		'
		' validate the EnrollmentListener state
		'
		If g_fShutdown = True Then
			strError = "EnrollmentListener is shutting down"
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

		' A new object is built from the caller's fields, so the service never holds the caller's
		' instance.
		Dim objData2 As New CNornetroTransactionData(objData.m_strNornetroIP, objData.m_intNornetroPort, objData.m_strTransactionXml)
		m_objService.SendNornetroTransaction(objData2)

		Return True
	End Function

	Public Function SendDalrivexTransaction(ByVal objData As CDalrivexTransactionData, ByRef strError As String) As Boolean

		strError = ""

		'
		' validate the EnrollmentListener state
		'
		If m_fRunning = False Then
			strError = "EnrollmentListener is not running"
			Return False
		End If

		'
		' validate the EnrollmentListener state
		'
		If g_fShutdown = True Then
			strError = "EnrollmentListener is shutting down"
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

		' Copied for the same reason as in SendTransaction.
		Dim objData2 As New CDalrivexTransactionData(objData.m_strDalrivexIP, objData.m_intDalrivexPort, objData.m_strTransactionXml)
		m_objService.SendDalrivexTransaction(objData2)

		Return True
	End Function

	Public Sub Shutdown()
		If m_fRunning = True Then
			' Blocks until the service threads end. A call when not running does nothing.
			m_objService.DoServerShutdown()
			m_objService.WaitForThreads()

			m_fRunning = False
		End If
	End Sub


	''' <summary>
	''' Holds the target address, port and transaction XML for one send.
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

End Class
