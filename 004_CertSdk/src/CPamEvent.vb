' Defines two events that record a security module being activated or deactivated for a user, and
' logs them through a VelocityServer connection. Each nested class inherits the outer class, fixes
' its event ID, and stores the user ID and a strFascn value in P1 and P2. The shared LogEvent
' validates its inputs, connects, sends one event and disconnects. It returns False with a message
' in the ByRef string when any step fails.
Imports VelocityAdapter

Public Class CPamEvent
    Inherits CVelocityEvent

    ''' <summary>
    ''' Event IDs set by the two nested constructors, one each.
    ''' </summary>
    Public Const ACTIVATED_SECURITY_MODULE As Integer = 52519
    Public Const DEACTIVATED_SECURITY_MODULE As Integer = 52520

    ''' <summary>
    ''' Address is \\ plus the machine name, with the app name added as a further segment when
    ''' non-empty: machine WS1 and app Pam give \\WS1\Pam.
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
    ''' Opens a new connection for every call and closes it after sending. True means the send
    ''' completed, and strError is then empty.
    ''' </summary>
    Public Shared Function LogEvent(ByVal objEvent As CPamEvent, ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByRef strError As String) As Boolean

        strError = ""

        ' Only the first failing check is reported, because the first true case returns. A Nothing
        ' string fails the same way an empty one does.
        Select Case True

            Case objEvent Is Nothing
                strError = "CPamEvent data is required"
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

        ' A failure setting the IDs is absorbed: strError is cleared and the call continues.
        Try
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

        ' After a connect, a failed send still disconnects before returning, so the connection is
        ' closed on every path that opened it.
        Try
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
    ''' Disconnect errors are swallowed with On Error Resume Next so they never change the result;
    ''' On Error GoTo 0 restores normal handling. A Nothing argument is skipped.
    ''' </summary>
    Public Shared Sub DoDisconnect(ByVal objVel As VelocityServer)

        If Not objVel Is Nothing Then
            On Error Resume Next
            objVel.Disconnect()
            On Error GoTo 0
        End If

    End Sub

    Public Class CActivatedEvent

        Inherits CPamEvent

        ''' <summary>
        ''' The user ID is stored as text, so 42 becomes "42" in P1, and strFascn goes to P2
        ''' unchanged.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal intUserId As Integer, ByVal strFascn As String)

            MyBase.New(CPamEvent.ACTIVATED_SECURITY_MODULE, strAppName)

            MyBase.P1 = CStr(intUserId)
            MyBase.P2 = strFascn

        End Sub

    End Class

    Public Class CDeactivatedEvent

        Inherits CPamEvent

        ''' <summary>
        ''' Same payload layout as the activated event; only the event ID differs.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal intUserId As Integer, ByVal strFascn As String)

            MyBase.New(CPamEvent.DEACTIVATED_SECURITY_MODULE, strAppName)

            MyBase.P1 = CStr(intUserId)
            MyBase.P2 = strFascn

        End Sub

    End Class

End Class
