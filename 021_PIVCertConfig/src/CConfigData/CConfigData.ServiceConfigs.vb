Imports DalbeTia.Common.Database

Namespace CConfigData

    ''' <summary>
    ''' Reads and replaces the default (CardProfileID 0) Property/Value rows of one Application in
    ''' pivcertcheckingserviceconfig, for the singletons below; a card profile's own rows stay.
    ''' </summary>
    Friend Class ConfigRows

        ''' <summary>
        ''' Runs the first load of a singleton; if it throws, the instance is cleared, so the next
        ''' call creates and loads it again.
        ''' </summary>
        Public Shared Sub LoadInstance(Of T As Class)(ByRef objInstance As T, ByVal load As Action)
            Try
                load()
            Catch
                objInstance = Nothing
                Throw
            End Try
        End Sub

        Public Shared Function Load(ByVal strApplication As String) As DataTable
            Using Ops As New SqlServerDatabaseOperation
                Ops.CommandType = CommandType.Text
                Ops.CommandText = "SELECT * FROM pivcertcheckingserviceconfig WHERE Application=@Application AND CardProfileID=0"
                Ops.Parameters.AddWithValue("@Application", strApplication)
                Return Ops.ExecuteDataTable()
            End Using
        End Function

        ''' <summary>
        ''' Replaces the application's row of each pair (name, value, name, value...); rows of other
        ''' properties, such as the service's own settings, stay. Each row's delete and insert run
        ''' in one transaction, so a failed insert keeps the row's old value. The first failure is
        ''' logged and ends the save.
        ''' </summary>
        Public Shared Sub Save(ByVal strApplication As String, ByVal ParamArray values() As Object)
            Using Ops As New SqlServerDatabaseOperation
                Ops.CommandType = CommandType.Text
                Ops.CommandText = "SET XACT_ABORT ON; BEGIN TRANSACTION;" &
                    "DELETE FROM pivcertcheckingserviceconfig WHERE Application=@Application AND Property=@Property AND CardProfileID=0;" &
                    "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values(@Application, @Property, @Value);" &
                    "COMMIT TRANSACTION; SET XACT_ABORT OFF"
                For i As Integer = 0 To values.Length - 2 Step 2
                    Ops.Parameters.Clear()
                    Ops.Parameters.AddWithValue("@Application", strApplication)
                    Ops.Parameters.AddWithValue("@Property", CStr(values(i)))
                    Ops.Parameters.AddWithValue("@Value", If(values(i + 1) Is Nothing, "", CStr(values(i + 1))))
                    If Not Ops.ExecuteNonQuery() Then
                        DalbeTia.Common.Log.Logger.Instance.WriteLog("Error saving " & strApplication & " '" & CStr(values(i)) & "' Configuration")
                        Exit Sub
                    End If
                Next
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Points 015's GlobalResource, which every SqlServerDatabaseOperation connects through, at the
    ''' Velocity database named in the registry, with its application-role password when one is
    ''' set. This program's start and the service's (008) call it before any settings are read.
    ''' </summary>
    Public NotInheritable Class VelocityDatabase
        Public Shared Sub SetGlobalResource()
            Const strDbKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database"
            Const strClientKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client"

            With DalbeTia.Common.GlobalResource.Instance
                .ConnectionString = "Server=" & CStr(Microsoft.Win32.Registry.GetValue(strDbKey, "ServerName", "")) &
                    ";Database=" & CStr(Microsoft.Win32.Registry.GetValue(strDbKey, "Database", "")) & ";Trusted_Connection=yes"
                Dim strRole As String = CStr(Microsoft.Win32.Registry.GetValue(strClientKey, "ApplicationRole", ""))
                If strRole <> "" Then
                    .ApplicationRole = New CommonVMO.Velocity().DecryptApplicationRole(strRole)
                End If
            End With
        End Sub
    End Class

    ''' <summary>
    ''' TouchSecure listener settings (application 'touchSecureListener'), one shared instance.
    ''' </summary>
    Public NotInheritable Class TouchSecureConfig
        Private Shared _Instance As TouchSecureConfig
        Private Shared ReadOnly padlock As New Object()

        Public Property Enabled As Boolean
        Public Property IP As String
        Public Property Port As String

        Private Const CONFIG_NODE As String = "touchSecureListener"

        Protected Sub New()
        End Sub

        Public Shared Function Instance() As TouchSecureConfig
            SyncLock padlock
                If _Instance Is Nothing Then
                    _Instance = New TouchSecureConfig()
                    _Instance.Enabled = False
                    _Instance.IP = ""
                    _Instance.Port = ""
                    ConfigRows.LoadInstance(_Instance, AddressOf _Instance.GetConfigData)
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub GetConfigData()
            Using dt As DataTable = ConfigRows.Load(CONFIG_NODE)
                For Each row As DataRow In dt.Rows
                    Dim strValue As String = row("Value").ToString()
                    Select Case row("Property").ToString()
                        Case "enabled"
                            If strValue <> "" Then Enabled = CBool(strValue)
                        Case "ip"
                            IP = strValue
                        Case "port"
                            If strValue <> "" Then Port = strValue
                    End Select
                Next
            End Using
        End Sub

        Public Sub SaveConfigData()
            ConfigRows.Save(CONFIG_NODE, "enabled", Enabled.ToString(), "ip", IP, "port", Port)
        End Sub
    End Class

    ''' <summary>
    ''' Cert scheduler settings (application 'certScheduler'). Enums are stored as their integer
    ''' values, which 010 reads back.
    ''' </summary>
    Public NotInheritable Class CertSchedulerConfig
        Private Shared _Instance As CertSchedulerConfig
        Private Shared ReadOnly padlock As New Object()

        Public Property Enabled As Boolean
        Public Property UserCertType As enUserCertType
        Public Property IntervalHours As Integer
        Public Property IntervalMinutes As Integer
        Public Property InvalidCertCheckAction As enInvalidCertCheckAction
        Public Property ValidCertCheckAction As enValidCertCheckAction
        Public Property IncludeCreds As enIncludeCreds
        Public Property IgnoreCreds As String
        Public Property TextLog As Boolean

        Private Const CONFIG_NODE As String = "certScheduler"

        Protected Sub New()
        End Sub

        Public Shared Function Instance() As CertSchedulerConfig
            SyncLock padlock
                If _Instance Is Nothing Then
                    _Instance = New CertSchedulerConfig()
                    _Instance.IntervalHours = 24
                    _Instance.IgnoreCreds = ""
                    ConfigRows.LoadInstance(_Instance, AddressOf _Instance.GetConfigData)
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub GetConfigData()
            Using dt As DataTable = ConfigRows.Load(CONFIG_NODE)
                For Each row As DataRow In dt.Rows
                    Dim strValue As String = row("Value").ToString()
                    If strValue = "" Then Continue For
                    Select Case row("Property").ToString()
                        Case "enabled"
                            Enabled = CBool(strValue)
                        Case "userCertType"
                            UserCertType = CType(CInt(strValue), enUserCertType)
                        Case "checkIntervalHours"
                            IntervalHours = CInt(strValue)
                        Case "checkIntervalMinutes"
                            IntervalMinutes = CInt(strValue)
                        Case "invalidCertAction"
                            InvalidCertCheckAction = CType(CInt(strValue), enInvalidCertCheckAction)
                        Case "validCertAction"
                            ValidCertCheckAction = CType(CInt(strValue), enValidCertCheckAction)
                        Case "credentialDescriptions"
                            IncludeCreds = CType(CInt(strValue), enIncludeCreds)
                        Case "ignoreCredentialDescription"
                            IgnoreCreds = strValue
                        Case "textLog"
                            TextLog = CBool(strValue)
                    End Select
                Next
            End Using
        End Sub

        Public Sub SaveConfigData()
            ConfigRows.Save(CONFIG_NODE, "enabled", Enabled.ToString(), "userCertType", CInt(UserCertType),
                            "checkIntervalHours", IntervalHours, "checkIntervalMinutes", IntervalMinutes,
                            "invalidCertAction", CInt(InvalidCertCheckAction), "validCertAction", CInt(ValidCertCheckAction),
                            "credentialDescriptions", CInt(IncludeCreds), "ignoreCredentialDescription", IgnoreCreds,
                            "textLog", TextLog.ToString())
        End Sub
    End Class

    ''' <summary>
    ''' Enrollment listener settings (application 'enrollmentListener') and the FASC-N UDF
    ''' mapping (application 'FASCNUdfConfig', which 024 reads).
    ''' </summary>
    Public NotInheritable Class EnrollmentConfig
        Private Shared _Instance As EnrollmentConfig
        Private Shared ReadOnly padlock As New Object()

        Public Property Enabled As Boolean
        Public Property IP As String
        Public Property Port As String
        Public Property CertCheckPort As String
        Public Property EnrollmentCertCheck As Boolean
        Public Property PamEnrollment As Boolean
        Public Property FASCN_AgencyCode As Integer
        Public Property FASCN_SystemCode As Integer
        Public Property FASCN_CredentialNumber As Integer
        Public Property FASCN_CredentialSeries As Integer
        Public Property FASCN_CredentialCode As Integer
        Public Property FASCN_PersonID As Integer
        Public Property FASCN_OrgCategory As Integer
        Public Property FASCN_OrgID As Integer
        Public Property FASCN_PersonOrgAssoc As Integer

        Private Const CONFIG_NODE As String = "enrollmentListener"
        Private Const FASCN_NODE As String = "FASCNUdfConfig"

        Protected Sub New()
        End Sub

        Public Shared Function Instance() As EnrollmentConfig
            SyncLock padlock
                If _Instance Is Nothing Then
                    _Instance = New EnrollmentConfig()
                    _Instance.IP = ""
                    _Instance.Port = ""
                    _Instance.CertCheckPort = ""
                    ConfigRows.LoadInstance(_Instance, AddressOf _Instance.GetConfigData)
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub GetConfigData()
            Using dt As DataTable = ConfigRows.Load(CONFIG_NODE)
                For Each row As DataRow In dt.Rows
                    Dim strValue As String = row("Value").ToString()
                    Select Case row("Property").ToString()
                        Case "enabled"
                            If strValue <> "" Then Enabled = CBool(strValue)
                        Case "ip"
                            IP = strValue
                        Case "port"
                            If strValue <> "" Then Port = strValue
                        Case "certCheckPort"
                            If strValue <> "" Then CertCheckPort = strValue
                        Case "enrollmentCertCheck"
                            If strValue <> "" Then EnrollmentCertCheck = CBool(strValue)
                        Case "pamEnrollment"
                            If strValue <> "" Then PamEnrollment = CBool(strValue)
                    End Select
                Next
            End Using
            Using dt As DataTable = ConfigRows.Load(FASCN_NODE)
                For Each row As DataRow In dt.Rows
                    Dim strValue As String = row("Value").ToString()
                    If strValue = "" Then Continue For
                    Select Case row("Property").ToString()
                        Case "agencyCode" : FASCN_AgencyCode = CInt(strValue)
                        Case "systemCode" : FASCN_SystemCode = CInt(strValue)
                        Case "credentialNumber" : FASCN_CredentialNumber = CInt(strValue)
                        Case "credentialSeries" : FASCN_CredentialSeries = CInt(strValue)
                        Case "credentialCode" : FASCN_CredentialCode = CInt(strValue)
                        Case "personId" : FASCN_PersonID = CInt(strValue)
                        Case "orgCategory" : FASCN_OrgCategory = CInt(strValue)
                        Case "orgId" : FASCN_OrgID = CInt(strValue)
                        Case "personOrgAssoc" : FASCN_PersonOrgAssoc = CInt(strValue)
                    End Select
                Next
            End Using
        End Sub

        Public Sub SaveConfigData()
            ConfigRows.Save(CONFIG_NODE, "enabled", Enabled.ToString(), "ip", IP, "port", Port,
                            "certCheckPort", CertCheckPort, "enrollmentCertCheck", EnrollmentCertCheck.ToString(),
                            "pamEnrollment", PamEnrollment.ToString())
            ConfigRows.Save(FASCN_NODE, "agencyCode", FASCN_AgencyCode, "systemCode", FASCN_SystemCode,
                            "credentialNumber", FASCN_CredentialNumber, "credentialSeries", FASCN_CredentialSeries,
                            "credentialCode", FASCN_CredentialCode, "personId", FASCN_PersonID,
                            "orgCategory", FASCN_OrgCategory, "orgId", FASCN_OrgID, "personOrgAssoc", FASCN_PersonOrgAssoc)
        End Sub
    End Class

    ''' <summary>
    ''' FICAM/FRTC card validation options (application 'FRTCValidationOptions'), read by 014
    ''' and 011 under the same property names; X509Flags is stored as CPVFlags.
    ''' </summary>
    Public NotInheritable Class FRTCValidationOptions
        Private Shared _Instance As FRTCValidationOptions
        Private Shared ReadOnly padlock As New Object()

        Public Property RequiredDataValidator_PIV As Boolean
        Public Property RequiredDataValidator_CAC As Boolean
        Public Property RequiredDataValidator_CHUID As Boolean
        Public Property RequiredDataValidator_PHOTO As Boolean
        Public Property RequiredDataValidator_SECURITYOBJ As Boolean
        Public Property CertExpiryAfterChuidExpiryValidator As Boolean
        Public Property CHUIDExpiryValidator As Boolean
        Public Property CHUIDToCertValidator As Boolean
        Public Property CHUIDSignatureInvalidValidator As Boolean
        Public Property PhotoSignatureInvalidValidator As Boolean
        Public Property SecurityObjectSignatureInvalidValidator As Boolean
        Public Property PAKCertCheck As Boolean
        Public Property CAKCertCheck As Boolean
        Public Property CHUIDCertCheck As Boolean
        Public Property PHOTOCertCheck As Boolean
        Public Property UseStrictAKIDSKIDChaining As Boolean
        Public Property UseStrictNameChaining As Boolean
        Public Property LogLevel As Integer
        Public Property X509Flags As Integer

        Private Const CONFIG_NODE As String = "FRTCValidationOptions"
        Private Shared ReadOnly BoolNames() As String = {"RequiredDataValidator_PIV", "RequiredDataValidator_CAC",
            "RequiredDataValidator_CHUID", "RequiredDataValidator_PHOTO", "RequiredDataValidator_SECURITYOBJ",
            "CertExpiryAfterChuidExpiryValidator", "CHUIDExpiryValidator", "CHUIDToCertValidator",
            "CHUIDSignatureInvalidValidator", "PhotoSignatureInvalidValidator", "SecurityObjectSignatureInvalidValidator",
            "PAKCertCheck", "CAKCertCheck", "CHUIDCertCheck", "PHOTOCertCheck", "UseStrictAKIDSKIDChaining",
            "UseStrictNameChaining"}

        Protected Sub New()
        End Sub

        Public Shared Function Instance() As FRTCValidationOptions
            SyncLock padlock
                If _Instance Is Nothing Then
                    _Instance = New FRTCValidationOptions()
                    ConfigRows.LoadInstance(_Instance, AddressOf _Instance.GetConfigData)
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub GetConfigData()
            Using dt As DataTable = ConfigRows.Load(CONFIG_NODE)
                For Each row As DataRow In dt.Rows
                    Dim strProperty As String = row("Property").ToString()
                    Dim strValue As String = row("Value").ToString().Trim()
                    If strValue = "" Then Continue For
                    If strProperty = "LogLevel" Then
                        LogLevel = CInt(strValue)
                    ElseIf strProperty = "CPVFlags" Then
                        X509Flags = CInt(strValue)
                    ElseIf Array.IndexOf(BoolNames, strProperty) >= 0 Then
                        CallByName(Me, strProperty, CallType.Let, CBool(strValue))
                    End If
                Next
            End Using
        End Sub

        Public Sub SaveConfigData()
            Dim values As New List(Of Object) From {"LogLevel", LogLevel, "CPVFlags", X509Flags}
            For Each strName As String In BoolNames
                values.Add(strName)
                values.Add(CallByName(Me, strName, CallType.Get).ToString())
            Next
            ConfigRows.Save(CONFIG_NODE, values.ToArray())
        End Sub
    End Class

End Namespace
