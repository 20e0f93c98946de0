' Turns the program's configuration singletons and a few registry values into small standalone XML
' fragments. There is one builder per listener or service, and each hands its root element back
' through a ByRef node and any failure text through strError. A builder creates its own
' XmlDocument, reads one singleton's Instance inside a Try, then appends child elements through
' the three Set helpers at the bottom. Those helpers create every child from the root's
' OwnerDocument, so each fragment stays inside the document that owns its root. GetCCServerInit
' only reports which services are enabled, and the string helpers convert the server mode to and
' from text.
Imports System.Xml
Imports Microsoft.Win32
Imports PIVCertConfig
Imports PIVCertConfig.CConfigData

Public Class CConfig
    ''' <summary>
    ''' The enum has only two underlying values, 0 and 1. Every alias below shares one of them, so
    ''' comparisons, Select Case and GetServerModeString treat an alias exactly like smDEFAULT or
    ''' smVelocity.
    ''' </summary>
    Enum enCCServerMode
        smDEFAULT
        smVelocity
        ' The names other parts use, one spelling each (VB ignores case).
        ccsmUNDEFINED = smDEFAULT
        cmNOTSET = smDEFAULT
        _UNDEFINED_ = smDEFAULT
        VelocityPIV = smDEFAULT
        Velocity = smVelocity
        cmVelocity = smVelocity
        ccmCCSchedulerSvc = smVelocity
    End Enum
    ''' <summary>
    ''' Lowercases the input first, so "Velocity" and "VELOCITY" both match. An empty or
    ''' unrecognised string still sets eMode to smDEFAULT, but the function returns False, so
    ''' callers must check the result rather than rely on eMode alone.
    ''' </summary>
    Public Shared Function IsCCServerMode(strMode As String, ByRef eMode As enCCServerMode) As Boolean
        strMode = LCase(strMode)
        Select Case strMode
            Case "velocity"
                eMode = enCCServerMode.smVelocity
            Case "default"
                eMode = enCCServerMode.smDEFAULT
            Case Else
                eMode = enCCServerMode.smDEFAULT
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Works as the inverse of IsCCServerMode, so mode strings round-trip. An alias such as
    ''' Velocity yields "velocity" because it has the same value. Only a number outside 0 and 1,
    ''' forced into the enum, reaches Case Else and gives "".
    ''' </summary>
    Public Shared Function GetServerModeString(eMode As enCCServerMode) As String
        Select Case eMode
            Case enCCServerMode.smDEFAULT
                Return "default"
            Case enCCServerMode.smVelocity
                Return "velocity"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Resets every output flag to False and then reads each singleton's Enabled in a fixed order.
    ''' The first Instance that throws stops the method with False and a message naming that
    ''' singleton. Flags read before the failure keep their values: if DalriVexConfig.Instance
    ''' throws, fNornetroListener already holds NORNETROConfig's Enabled.
    ''' </summary>
    Public Shared Function GetCCServerInit(ByRef fNornetroListener As Boolean,
                                            ByRef fBraveVan As Boolean,
                                            ByRef fTouchSecureListener As Boolean,
                                            ByRef fCertScheduler As Boolean,
                                            ByRef fAlveZa As Boolean,
                                            ByRef fEnrollmentListener As Boolean,
                                            ByRef strError As String) As Boolean

        strError = ""
        fNornetroListener = False
        fBraveVan = False
        fTouchSecureListener = False
        fCertScheduler = False
        fAlveZa = False
        fEnrollmentListener = False

        Dim nornetroCfg As NORNETROConfig = Nothing
        Dim dalrivexCfg As DalriVexConfig = Nothing
        Dim tsConfig As TouchSecureConfig = Nothing
        Dim schedulerConfig As CertSchedulerConfig = Nothing
        Dim enrollConfig As EnrollmentConfig = Nothing

        Try
            nornetroCfg = NORNETROConfig.Instance
        Catch ex As Exception
            strError = "NORNETROConfig.Instance exception: " & ex.Message
            nornetroCfg = Nothing
            Return False
        End Try

        fNornetroListener = nornetroCfg.Enabled

        Try
            dalrivexCfg = DalriVexConfig.Instance
        Catch ex As Exception
            strError = "DalriVexConfig.Instance exception: " & ex.Message
            nornetroCfg = Nothing
            dalrivexCfg = Nothing
            Return False
        End Try

        fBraveVan = dalrivexCfg.Enabled

        Try
            tsConfig = TouchSecureConfig.Instance
        Catch ex As Exception
            strError = "TouchSecureConfig.Instance exception: " & ex.Message
            nornetroCfg = Nothing
            dalrivexCfg = Nothing
            tsConfig = Nothing
            Return False
        End Try

        fTouchSecureListener = tsConfig.Enabled

        Try
            schedulerConfig = CertSchedulerConfig.Instance
        Catch ex As Exception
            strError = "CertSchedulerConfig.Instance exception: " & ex.Message
            nornetroCfg = Nothing
            dalrivexCfg = Nothing
            schedulerConfig = Nothing
            Return False
        End Try

        fCertScheduler = schedulerConfig.Enabled

        Try
            enrollConfig = EnrollmentConfig.Instance
        Catch ex As Exception
            strError = "EnrollmentConfig.Instance exception: " & ex.Message
            nornetroCfg = Nothing
            dalrivexCfg = Nothing
            schedulerConfig = Nothing
            enrollConfig = Nothing
            Return False
        End Try

        fEnrollmentListener = enrollConfig.Enabled

        nornetroCfg = Nothing
        dalrivexCfg = Nothing
        tsConfig = Nothing
        schedulerConfig = Nothing
        enrollConfig = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Produces a nornetroListenerConfig root holding ip, port, ocspPort, connString,
    ''' disableNornetroDb, the reader entries and three path elements, in that order. Each setting
    ''' is a child element whose value sits in a "value" attribute, not in inner text.
    ''' </summary>
    Public Shared Function GetNornetroListenerConfig(ByRef ndConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument

        ndConfigRoot = doc.CreateElement("nornetroListenerConfig")
        doc.AppendChild(ndConfigRoot)

        Dim nornetroCfg As NORNETROConfig = Nothing

        Try
            nornetroCfg = NORNETROConfig.Instance
        Catch ex As Exception
            strError = "NORNETROConfig.Instance exception: " & ex.Message
            nornetroCfg = Nothing
            Return False
        End Try

        ' Update NORNETRO database type, connection string
        Dim strDbType As String, strCfgDb As String, strConnString As String
        ' The value named "SQL Server" under this machine-wide key supplies only the server part
        ' of the connection string built below.
        Dim strRegConn As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client"
        strDbType = ""
        strCfgDb = "SQL Server"
        Try
            ' Registry.GetValue can throw, for example when access to the key is denied. In that
            ' case the method returns False before any child element has been added.
            strDbType = CStr(Registry.GetValue(strRegConn, strCfgDb, ""))
        Catch ex As Exception
            strError = "Exception getting '" & strCfgDb & "' registry value: " & ex.Message
            Return False
        End Try

        ' Only the server comes from the registry; the database name is fixed and Windows
        ' authentication is used. With server DBHOST this gives
        ' "Server=DBHOST;Database=NORNETROListener;Trusted_Connection=yes". A missing key or value
        ' leaves the server empty rather than raising an error.
        strConnString = "Server=" & strDbType & ";Database=" & "NORNETROListener" & ";Trusted_Connection=yes"

        ' Add the config params to the config doc
        Try
            With nornetroCfg
                SetConfigValueAttr(ndConfigRoot, "ip", .IP)
                SetConfigValueAttr(ndConfigRoot, "port", .Port)
                SetConfigValueAttr(ndConfigRoot, "ocspPort", .OCSPPort)
                SetConfigValueAttr(ndConfigRoot, "connString", strConnString)

                ' The default mode, db logging is disabled.
                SetConfigValueAttr(ndConfigRoot, "disableNornetroDb", "true") ' value dont matter in default mode.

                ' Each non-null reader becomes a nornetroReader element carrying ip and port
                ' attributes, appended after the value elements in the dictionary's key order. A
                ' null entry is skipped, and a null dictionary adds no reader elements at all.
                If .NornetroReaders IsNot Nothing Then
                    For Each key As String In .NornetroReaders.Keys
                        Dim rdr As NORNETROReader = .NornetroReaders(key)
                        If Not rdr Is Nothing Then
                            Dim ndRdr As XmlNode = doc.CreateElement("nornetroReader")
                            SaveAttr(ndRdr, "ip", rdr.IP)
                            SaveAttr(ndRdr, "port", rdr.Port)
                            ndConfigRoot.AppendChild(ndRdr)
                        End If
                    Next
                End If

                ' The same application path is written for all three file-path settings, so reader
                ' data, XML data and debug output share one folder.
                Dim strDataPath As String = MyFunctions.AppPath

                SetConfigValueAttr(ndConfigRoot, "readerDataFilePath", strDataPath)
                SetConfigValueAttr(ndConfigRoot, "xmlDataFilePath", strDataPath)
                SetConfigValueAttr(ndConfigRoot, "debugFilePath", strDataPath)
            End With
        Catch ex As Exception
            strError = "Exception setting config value attributes: " & ex.Message
            nornetroCfg = Nothing
            Return False
        End Try


        nornetroCfg = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Mixes two encodings: ip, port and certCheckPort go into element inner text, while the two
    ''' path settings go into "value" attributes. Whatever reads this fragment has to read each
    ''' element the matching way.
    ''' </summary>
    Public Shared Function GetBraveVanConfig(ByRef ndConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument

        ndConfigRoot = doc.CreateElement("braveVanConfig")
        doc.AppendChild(ndConfigRoot)

        Dim dalrivexCfg As DalriVexConfig = Nothing

        Try
            dalrivexCfg = DalriVexConfig.Instance
        Catch ex As Exception
            strError = "DalriVexConfig.Instance exception: " & ex.Message
            dalrivexCfg = Nothing
            Return False
        End Try

        Try
            With dalrivexCfg
                SetConfigValueInnerText(ndConfigRoot, "ip", .IP)
                SetConfigValueInnerText(ndConfigRoot, "port", .Port)
                SetConfigValueInnerText(ndConfigRoot, "certCheckPort", .CertCheckPort)

                Dim strDataPath As String = MyFunctions.AppPath

                SetConfigValueAttr(ndConfigRoot, "xmlDataFilePath", strDataPath)
                SetConfigValueAttr(ndConfigRoot, "debugFilePath", strDataPath)
            End With
        Catch ex As Exception
            strError = "Exception setting config attributes: " & ex.Message
            dalrivexCfg = Nothing
            Return False
        End Try

        dalrivexCfg = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Produces the smallest listener fragment, with just ip and port as inner-text elements. Any
    ''' exception while adding them returns False.
    ''' </summary>
    Public Shared Function GetTouchSecureListenerConfig(ByRef ndConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument

        ndConfigRoot = doc.CreateElement("touchSecureListenerConfig")
        doc.AppendChild(ndConfigRoot)

        Dim tsConfig As TouchSecureConfig = Nothing

        Try
            tsConfig = TouchSecureConfig.Instance
        Catch ex As Exception
            strError = "TouchSecureConfig.Instance exception: " & ex.Message
            tsConfig = Nothing
            Return False
        End Try

        Try
            With tsConfig
                SetConfigValueInnerText(ndConfigRoot, "ip", .IP)
                SetConfigValueInnerText(ndConfigRoot, "port", .Port)
            End With
        Catch ex As Exception
            strError = "Exception setting config attributes: " & ex.Message
            tsConfig = Nothing
            Return False
        End Try

        tsConfig = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Writes every setting as inner text. The three Select blocks map enum values to fixed words,
    ''' and a value with no matching Case still produces its element, just with empty text. For
    ''' example, an InvalidCertCheckAction other than Disable writes an empty invalidCertAction
    ''' element.
    ''' </summary>
    Public Shared Function GetCertSchedulerConfig(ByRef ndConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""

        Dim doc As New XmlDocument
        ndConfigRoot = doc.CreateElement("certSchedulerConfig")
        doc.AppendChild(ndConfigRoot)

        Dim config As CertSchedulerConfig = Nothing

        Try
            config = CertSchedulerConfig.Instance
        Catch ex As Exception
            strError = "CertSchedulerConfig.Instance exception: " & ex.Message
            config = Nothing
            Return False
        End Try

        Try
            ' RemoveAll clears both child nodes and attributes, so the settings below are the
            ' root's only content.
            ndConfigRoot.RemoveAll()

            With config
                SetConfigValueInnerText(ndConfigRoot, "userCertType", .UserCertType.ToString)
                SetConfigValueInnerText(ndConfigRoot, "checkIntervalMinutes", .IntervalMinutes)
                SetConfigValueInnerText(ndConfigRoot, "checkIntervalHours", .IntervalHours)

                Dim strChecks As String = ""
                Select Case .InvalidCertCheckAction
                    Case enInvalidCertCheckAction.Disable
                        strChecks = "disable"
                End Select

                SetConfigValueInnerText(ndConfigRoot, "invalidCertAction", strChecks)

                strChecks = ""
                Select Case .ValidCertCheckAction
                    Case enValidCertCheckAction.Enable
                        strChecks = "enable"
                End Select

                SetConfigValueInnerText(ndConfigRoot, "validCertAction", strChecks)

                strChecks = ""
                ' Only All and PIV have a word; any other IncludeCreds value leaves
                ' credentialDescriptions empty.
                Select Case .IncludeCreds
                    Case enIncludeCreds.All
                        strChecks = "all"
                    Case enIncludeCreds.PIV
                        strChecks = "piv"
                End Select

                SetConfigValueInnerText(ndConfigRoot, "credentialDescriptions", strChecks)
                SetConfigValueInnerText(ndConfigRoot, "ignoreCredentialDescription", .IgnoreCreds)
                SetConfigValueInnerText(ndConfigRoot, "textLog", .TextLog)

            End With
        Catch ex As Exception
            strError = "Exception setting config attributes: " & ex.Message
            config = Nothing
            Return False
        End Try

        config = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Unlike the other builders, this one reuses the caller's node when it is not Nothing and only
    ''' creates an enrollmentListenerConfig document when none is given. Because of that, RemoveAll
    ''' below is what stops a second call from appending duplicates to the reused node.
    ''' </summary>
    Public Shared Function GetEnrollmentListenerConfig(ByRef ndConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""

        If ndConfigRoot Is Nothing Then
            Dim doc As New XmlDocument
            ndConfigRoot = doc.CreateElement("enrollmentListenerConfig")
            doc.AppendChild(ndConfigRoot)
        End If

        Dim config As EnrollmentConfig = Nothing

        Try
            config = EnrollmentConfig.Instance
        Catch ex As Exception
            strError = "EnrollmentConfig.Instance exception: " & ex.Message
            config = Nothing
            Return False
        End Try

        Try
            ndConfigRoot.RemoveAll()

            With config
                SetConfigValueInnerText(ndConfigRoot, "ip", .IP)
                SetConfigValueInnerText(ndConfigRoot, "port", .Port)
                ' certCheckPort is always written as an empty element, whatever the enrollment
                ' configuration holds.
                SetConfigValueInnerText(ndConfigRoot, "certCheckPort", "")
                SetConfigValueInnerText(ndConfigRoot, "enrollmentCertCheck", .EnrollmentCertCheck)
            End With
        Catch ex As Exception
            strError = "Exception setting config attributes: " & ex.Message
            config = Nothing
            Return False
        End Try

        config = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Nests the nine FASC-N field settings one level deeper, under fascnUdfConfig/fascnUdfs. Each
    ''' field is an element whose value sits in a "udf" attribute, and all values come from the
    ''' enrollment singleton.
    ''' </summary>
    Public Shared Function GetFascnConfig(ByRef ndConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument

        ndConfigRoot = doc.CreateElement("fascnUdfConfig")
        doc.AppendChild(ndConfigRoot)
        Dim ndUdfs As XmlNode = doc.CreateElement("fascnUdfs")
        ndConfigRoot.AppendChild(ndUdfs)

        Dim config As EnrollmentConfig = Nothing

        Try
            config = EnrollmentConfig.Instance
        Catch ex As Exception
            strError = "EnrollmentConfig.Instance exception: " & ex.Message
            config = Nothing
            Return False
        End Try

        Try
            With config
                SetConfigUdfAttr(ndUdfs, "agencyCode", .FASCN_AgencyCode)
                SetConfigUdfAttr(ndUdfs, "credentialCode", .FASCN_CredentialCode)
                SetConfigUdfAttr(ndUdfs, "credentialNumber", .FASCN_CredentialNumber)
                SetConfigUdfAttr(ndUdfs, "credentialSeries", .FASCN_CredentialSeries)
                SetConfigUdfAttr(ndUdfs, "orgCategory", .FASCN_OrgCategory)
                SetConfigUdfAttr(ndUdfs, "orgId", .FASCN_OrgID)
                SetConfigUdfAttr(ndUdfs, "personId", .FASCN_PersonID)
                SetConfigUdfAttr(ndUdfs, "personOrgAssoc", .FASCN_PersonOrgAssoc)
                SetConfigUdfAttr(ndUdfs, "systemCode", .FASCN_SystemCode)
            End With
        Catch ex As Exception
            strError = "Exception setting config udf attributes: " & ex.Message
            config = Nothing
            Return False
        End Try

        config = Nothing
        Return True

    End Function

    ''' <summary>
    ''' The caller still receives a root containing an empty uuidUdfs element, but the result is
    ''' always False with the message below. Callers must therefore treat the node as unusable.
    ''' </summary>
    Public Shared Function GetUuidConfig(ByRef ndConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument

        ndConfigRoot = doc.CreateElement("uuidUdfConfig")
        doc.AppendChild(ndConfigRoot)
        Dim ndUdfs As XmlNode = doc.CreateElement("uuidUdfs")
        ndConfigRoot.AppendChild(ndUdfs)

        ' Currently Velocity doesnt support UUID.
        strError = "UUID UDF configuration is not yet supported in Velocity"
        Return False
    End Function

    ''' <summary>
    ''' The loop's index fixes the output order: sqlServer, database, appRole, then appRolePassword,
    ''' all as inner-text elements. Three values come from the same client registry key, read as
    ''' strings. A missing value becomes an empty element, because CStr turns a null result into "".
    ''' </summary>
    Public Shared Function GetVelocityConfig(ByRef ndVelocityConfig As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument
        ndVelocityConfig = doc.CreateElement("velocityConfig")
        doc.AppendChild(ndVelocityConfig)

        For i As Integer = 1 To 4
            Dim strConfigKey As String = ""
            Dim strConfigAttr As String = ""
            Dim strConfigVal As String = ""

            Select Case i
                Case 1
                    strConfigKey = "SQL Server"
                    strConfigAttr = "sqlServer"
                Case 2
                    strConfigKey = "Database"
                    strConfigAttr = "database"
                Case 3
                    ' An empty key skips the registry read, so appRole always carries the fixed
                    ' text set in this branch.
                    strConfigKey = ""
                    strConfigAttr = "appRole"
                    strConfigVal = "Velocity Users"
                Case 4
                    strConfigKey = "ApplicationRole"
                    strConfigAttr = "appRolePassword"
            End Select

            If strConfigKey <> "" Then
                Try
                    strConfigVal = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client", strConfigKey, ""))
                Catch ex As Exception
                    ' Elements appended in earlier iterations remain on ndVelocityConfig even
                    ' though the method returns False. A failure reading "Database", for instance,
                    ' leaves sqlServer already present.
                    strError = "Exception checking registry value '" & strConfigKey & "': " & ex.Message
                    Return False
                End Try
            End If

            SetConfigValueInnerText(ndVelocityConfig, strConfigAttr, strConfigVal)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Enum settings are written with ToString, so the text is the enum member's name. The URL,
    ''' license and timeout values are copied as they are.
    ''' </summary>
    Public Shared Function GetCertCheckConfig(ByRef ndCertCheckConfig As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument
        ndCertCheckConfig = doc.CreateElement("certCheckConfig")
        doc.AppendChild(ndCertCheckConfig)

        Dim config As APIConfig = Nothing

        Try
            config = APIConfig.Instance
        Catch ex As Exception
            strError = "APIConfig.Instance exception: " & ex.Message
            config = Nothing
            Return False
        End Try

        Try
            ndCertCheckConfig.RemoveAll()

            With config

                ' certCheckApi and certCheckType hold enum member names, not numbers.
                SetConfigValueInnerText(ndCertCheckConfig, "certCheckApi", .ApiType.ToString)
                SetConfigValueInnerText(ndCertCheckConfig, "evsatorLicense", .License)
                SetConfigValueInnerText(ndCertCheckConfig, "certCheckType", .CertCheckType.ToString)
                SetConfigValueInnerText(ndCertCheckConfig, "evsatorScvpUrl", .EvsatorScvpUrl)
                SetConfigValueInnerText(ndCertCheckConfig, "evsatorOcspUrls", .EvsatorOcspUrls)
                SetConfigValueInnerText(ndCertCheckConfig, "certCheckTimeout", .TimeOut)

            End With
        Catch ex As Exception
            strError = "Exception setting config values: " & ex.Message
            config = Nothing
            Return False
        End Try

        config = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Always succeeds and always reports PAM enrollment as the literal text "False". No singleton
    ''' or registry value is read.
    ''' </summary>
    Public Shared Function GetPAMConfig(ByRef ndPAMConfigRoot As XmlNode, ByRef strError As String) As Boolean
        strError = ""
        Dim doc As New XmlDocument
        ndPAMConfigRoot = doc.CreateElement("pamConfig")
        doc.AppendChild(ndPAMConfigRoot)
        SetConfigValueInnerText(ndPAMConfigRoot, "pamEnrollment", "False")
        Return True
    End Function

    ''' <summary>
    ''' Appends a &lt;strVar value="strVal"/&gt; child to ndRoot. A null root or an empty name is
    ''' silently ignored rather than raising an error. A name that is not a valid XML name makes
    ''' CreateElement throw, and the callers' Try blocks turn that into False.
    ''' </summary>
    Public Shared Sub SetConfigValueAttr(ndRoot As XmlNode, strVar As String, strVal As String)
        If ndRoot IsNot Nothing And strVar <> "" Then
            Dim ndVar As XmlNode

            ' The element must come from ndRoot's own document, because AppendChild rejects a node
            ' created by a different XmlDocument. This also means ndRoot must belong to a
            ' document.
            ndVar = ndRoot.OwnerDocument.CreateElement(strVar)
            SaveAttr(ndVar, "value", strVal)
            ndRoot.AppendChild(ndVar)
        End If
    End Sub

    ''' <summary>
    ''' Works the same as SetConfigValueAttr, except the value becomes the element's text, as in
    ''' &lt;strVar&gt;strVal&lt;/strVar&gt;. An empty strVal still creates the element, just with no
    ''' text.
    ''' </summary>
    Public Shared Sub SetConfigValueInnerText(ndRoot As XmlNode, strVar As String, strVal As String)
        If ndRoot IsNot Nothing And strVar <> "" Then
            Dim ndVar As XmlNode

            ndVar = ndRoot.OwnerDocument.CreateElement(strVar)
            ndVar.InnerText = strVal
            ndRoot.AppendChild(ndVar)
        End If
    End Sub

    ''' <summary>
    ''' Works the same as SetConfigValueAttr, but stores the value in a "udf" attribute;
    ''' GetFascnConfig uses this for its field entries.
    ''' </summary>
    Public Shared Sub SetConfigUdfAttr(ndRoot As XmlNode, strVar As String, strVal As String)
        If ndRoot IsNot Nothing And strVar <> "" Then
            Dim ndVar As XmlNode

            ndVar = ndRoot.OwnerDocument.CreateElement(strVar)
            SaveAttr(ndVar, "udf", strVal)
            ndRoot.AppendChild(ndVar)
        End If
    End Sub
End Class
