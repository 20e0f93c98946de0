' Defines the events a certificate scheduler reports and logs them through a VelocityServer
' connection. These cover service start and stop, enabling and disabling credentials, errors while
' doing so, and the start and end of a round of certificate checks. Each nested class inherits the
' outer class and fixes its event ID. Some also fill P1 and P2 with a credential ID and either a
' user ID or error text. The shared LogEvent checks its inputs, connects, sends one event,
' disconnects, and reports failure through its Boolean result and ByRef message.
Imports VelocityAdapter

Public Class CCertSchedulerEvent
    Inherits CVelocityEvent

    ''' <summary>
    ''' Event IDs, one per nested class below. Each constructor passes its constant to the base
    ''' constructor, which writes it to EventID.
    ''' </summary>
    Public Const SERVICE_STARTED As Integer = 52511
    Public Const SERVICE_STOPPED As Integer = 52512
    Public Const CREDENTIAL_ENABLED As Integer = 52513
    Public Const CREDENTIAL_DISABLED As Integer = 52514
    Public Const ERROR_ENABLING_CREDENTIAL As Integer = 52515
    Public Const ERROR_DISABLING_CREDENTIAL As Integer = 52516
    Public Const BEGINNING_CERT_CHECKS As Integer = 52517
    Public Const FINISHED_CERT_CHECKS As Integer = 52518
    Public Const FINISHED_CERT_CHECKS_FAILED As Integer = 52539

    ''' <summary>
    ''' Builds Address from the machine name, adding the app name when it is non-empty. Machine
    ''' APP01 and name Scheduler give \\APP01\Scheduler, while an empty or Nothing name gives
    ''' \\APP01.
    ''' </summary>
    Public Sub New(ByVal intEventId As Integer, ByVal strAppName As String)

        MyBase.EventID = intEventId

        If strAppName = "" Then
            MyBase.Address = "\\" & System.Environment.MachineName
        Else
            MyBase.Address = "\\" & System.Environment.MachineName & "\" & strAppName
        End If

    End Sub

    ''' <summary>
    ''' Each call creates its own VelocityServer, so calls do not depend on one another. The result
    ''' is True only after the event has been sent, and strError is then empty.
    ''' </summary>
    Public Shared Function LogEvent(ByVal objEvent As CCertSchedulerEvent, ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByRef strError As String) As Boolean

        strError = ""

        ' The first true case wins, so only one missing input is reported per call, in the order
        ' event, server, database, password. VB treats a Nothing string as equal to an empty one
        ' here.
        Select Case True

            Case objEvent Is Nothing
                strError = "CCertSchedulerEvent data is required"
                Return False

            Case strSqlServer = ""
                strError = "sql server data is required"
                Return False

            Case strDatabase = ""
                strError = "database name is required"
                Return False

            Case strAppRolePassword = ""
                strError = "app role password is required"
                Return False

        End Select

        ' Failures before the connect step complete return straight away without disconnecting, as
        ' there is no open connection to close.
        Dim objVel As VelocityServer = Nothing

        Try
            objVel = New VelocityServer(True)
        Catch ex As Exception
            strError = "Exception creating instance of VelocityServer: " & ex.Message
            Return False
        End Try

        Try
            objVel.AssemblyVersion = "ASSEMBLY_KEY_PLACEHOLDER"
        Catch ex As Exception
            strError = "Exception setting assembly version: " & ex.Message
            Return False
        End Try

        Try
            ' This step is allowed to fail: the message is cleared and execution continues to the
            ' connect call.
            objVel.setIds(1, 1)
        Catch ex As Exception
            strError = ""
        End Try

        Try
            objVel.isInternalSDK = True
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            objVel.ConnectNoCheck(strSqlServer, strDatabase, strAppRolePassword)
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            ' A send failure still goes through DoDisconnect before False is returned, so an open
            ' connection is always closed.
            objVel.SendIntegratedEvent(objEvent)
        Catch ex As Exception
            strError = "SendIntegratedEvent exception: " & ex.Message
            DoDisconnect(objVel)
            Return False
        End Try

        DoDisconnect(objVel)
        objVel = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Errors raised by Disconnect are discarded under On Error Resume Next, so they cannot alter
    ''' what LogEvent reports. On Error GoTo 0 restores default handling afterwards. A Nothing
    ''' server is ignored.
    ''' </summary>
    Public Shared Sub DoDisconnect(ByVal objVel As VelocityServer)

        If Not objVel Is Nothing Then
            On Error Resume Next
            objVel.Disconnect()
            On Error GoTo 0
        End If

    End Sub

    ''' <summary>
    ''' Carries no payload beyond its event ID and address, like the other parameterless events in
    ''' this file.
    ''' </summary>
    Public Class CServiceStarted

        Inherits CCertSchedulerEvent

        Public Sub New(ByVal strAppName As String)

            MyBase.New(CCertSchedulerEvent.SERVICE_STARTED, strAppName)

        End Sub

    End Class

    Public Class CServiceStopped

        Inherits CCertSchedulerEvent

        Public Sub New(ByVal strAppName As String)

            MyBase.New(CCertSchedulerEvent.SERVICE_STOPPED, strAppName)

        End Sub

    End Class

    Public Class CCredentialEnabled

        Inherits CCertSchedulerEvent

        ''' <summary>
        ''' The integer IDs are stored as text: credential 17 and user 4 give P1 "17" and P2 "4".
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal intCredentialId As Integer, ByVal intUserId As Integer)

            MyBase.New(CCertSchedulerEvent.CREDENTIAL_ENABLED, strAppName)

            MyBase.P1 = CStr(intCredentialId)
            MyBase.P2 = CStr(intUserId)

        End Sub

    End Class

    Public Class CCredentialDisabled

        Inherits CCertSchedulerEvent

        ''' <summary>
        ''' Same P1 and P2 layout as the enabled event, with its own event ID.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal intCredentialId As Integer, ByVal intUserId As Integer)

            MyBase.New(CCertSchedulerEvent.CREDENTIAL_DISABLED, strAppName)

            MyBase.P1 = CStr(intCredentialId)
            MyBase.P2 = CStr(intUserId)

        End Sub

    End Class

    Public Class CEnableCredentialError

        Inherits CCertSchedulerEvent

        ''' <summary>
        ''' P1 holds the credential ID as text, for example 17 becomes "17", and P2 holds the error
        ''' message.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal intCredentialId As Integer, ByVal strError As String)

            MyBase.New(CCertSchedulerEvent.ERROR_ENABLING_CREDENTIAL, strAppName)

            MyBase.P1 = CStr(intCredentialId)
            MyBase.P2 = strError

        End Sub

    End Class

    Public Class CDisableCredentialError

        Inherits CCertSchedulerEvent

        ''' <summary>
        ''' Same layout as the enable error: the credential ID as text in P1 and the error message
        ''' in P2.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal intCredentialId As Integer, ByVal strError As String)

            MyBase.New(CCertSchedulerEvent.ERROR_DISABLING_CREDENTIAL, strAppName)

            MyBase.P1 = CStr(intCredentialId)
            MyBase.P2 = strError

        End Sub

    End Class

    ''' <summary>
    ''' Marks the start of a round of certificate checks; only the event ID and address are set.
    ''' </summary>
    Public Class CBeginningCertChecks

        Inherits CCertSchedulerEvent

        Public Sub New(ByVal strAppName As String)

            MyBase.New(CCertSchedulerEvent.BEGINNING_CERT_CHECKS, strAppName)

        End Sub

    End Class

    ''' <summary>
    ''' The finished and finished-failed events differ only in the event ID they set.
    ''' </summary>
    Public Class CFinishedCertChecks

        Inherits CCertSchedulerEvent

        Public Sub New(ByVal strAppName As String)

            MyBase.New(CCertSchedulerEvent.FINISHED_CERT_CHECKS, strAppName)

        End Sub

    End Class

    Public Class CFinishedCertChecksFailed

        Inherits CCertSchedulerEvent

        Public Sub New(ByVal strAppName As String)

            MyBase.New(CCertSchedulerEvent.FINISHED_CERT_CHECKS_FAILED, strAppName)

        End Sub

    End Class

End Class
