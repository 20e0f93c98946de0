' Loads the unattended enrollment settings into this class's fields and into process-wide globals.
' The settings come from an XML document, or from stored settings when the enrollment database
' reports DB mode. LoadRequiredConfig reads the sections in a fixed order: FASCN-to-UDF mappings,
' the UUID UDF, message numbers, database connection, credential templates, transaction and
' certificate-check flags, the certificate-check API with its license and URLs, and log limits.
' AddFASCNFld registers each DB-mode FASCN mapping in the shared m_htFascnUdfs table, which later
' steps use to reject UDF number collisions. Any failure sets strError and returns False at once,
' so values already loaded by earlier steps keep their new contents.
Imports System.Configuration
Imports System.Text
Imports System.Xml
Imports VelocityCertCheck


Partial Friend Class ServiceFunctions

    ' holds configuration values

    Private Function LoadRequiredConfig(ByVal doc As XmlDocument, ByRef strError As String) As Boolean

        ' strError is cleared first because several later steps, such as LoadVelocityDbConfig,
        ' report failure only by leaving text in it.
        strError = ""

        Dim db As New EnrollmentDatabase
        ' This one flag decides, for every section below, whether values come from the XML
        ' document or from database settings, so the two branches of each section must be kept in
        ' step.
        Dim fDbMode As Boolean = db.GetVelocityDBMode

        ' The root node is passed to every XML lookup. It is still fetched in DB mode, where it is
        ' mostly unused.
        Dim xmlElement As XmlNode = MyXmlFunctions.GetRootNode(doc)

        If fDbMode = False Then
            GetChildValue(xmlElement, "newUserPersonGroup", MyGlobals.g_strNewUserPersonGroup)
        Else
            ' In DB mode the new-user person group is read directly, with no fallback when the
            ' setting is empty.
            MyGlobals.g_strNewUserPersonGroup = db.GetPIVCertCheckSetting("UnattendedAlveZa", "newUserPersonGroup")
        End If

        ' The variable is declared As Object, so the ChildNodes access below is late-bound. It is
        ' reused further down for the uuidUdfs node.
        Dim fascnUdfsElement As Object = MyXmlFunctions.GetChildNode(xmlElement, "fascnUdfs")

        If fDbMode = False Then
            If (fascnUdfsElement IsNot Nothing) Then

                ' Only element children are considered, which skips comments and whitespace nodes.
                ' A node that LoadFascnUdfNode rejects is skipped silently rather than treated as
                ' an error.
                For Each xn As XmlNode In fascnUdfsElement.ChildNodes

                    If xn.NodeType = XmlNodeType.Element Then

                        Dim field As CConfig.enFascnFields
                        Dim udf As Long
                        If CConfig.LoadFascnUdfNode(xn, field, udf) Then
                            ' m_htFascnUdfs is keyed by UDF number, so two FASCN fields mapped to
                            ' the same UDF fail here, and the message names both fields.
                            If m_htFascnUdfs.ContainsKey(udf) Then
                                Dim prevFascnUdf As CConfig.CFascnUDF = m_htFascnUdfs(udf)
                                strError = "FASCN field '" & CConfig.CFascnUDF.GetFieldName(field) & "' with UDF #" & udf & _
                                    " conflicts with previously set FASCN field '" & CConfig.CFascnUDF.GetFieldName(prevFascnUdf.m_eField) & _
                                    "'; both have the same UDF"
                                Return False
                            Else
                                Dim fascnUDF As New CConfig.CFascnUDF(field, udf)
                                m_htFascnUdfs.Add(udf, fascnUDF)
                            End If

                        End If

                    End If

                Next xn

            End If
        Else
            ' DB mode builds the same FASCN table through AddFASCNFld, one field at a time, and
            ' also loads extra UDF numbers and filter options that the XML branch does not set.
            MyGlobals.WriteToLog("In DB Mode LoadRequiredConfig for Unattended Enrollment", True)
            'Load values from the UnattendedExtraUDF section for additional udfs
            Dim strPrintedInfoExpiryUDF As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "printedInfoExpiry")
            Dim strExpiryUDF As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "certExpiry")
            Dim strSubjectAlternativeUDF As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "subjectAlternative")
            Dim strFilterbyAgencyCode As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "filterbyAgencyCodeBool")
            Dim strPersonalIDUnique As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "personalIDUnique")
            Dim strAgencycodeFilterval As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "agencycodeFilter")

            ' Integer.TryParse sets its output to 0 when parsing fails, so a missing or
            ' non-numeric setting such as "abc" maps the UDF to 0 instead of raising an error.
            Integer.TryParse(strPrintedInfoExpiryUDF, m_printedInfoExpiryUDF)
            MyGlobals.WriteToLog("PrintedInfo Expiry UDF mapped to UDF: " & m_printedInfoExpiryUDF.ToString, True)
            Integer.TryParse(strExpiryUDF, m_expiryUDF)
            MyGlobals.WriteToLog("Expiry UDF Mapped to UDF: " & m_expiryUDF, True)
            Integer.TryParse(strSubjectAlternativeUDF, m_subjectAlternativeUDF)
            MyGlobals.WriteToLog("Subject Alternative UDF mapped to UDF: " & m_subjectAlternativeUDF, True)
            ' The filter flag is parsed first and then may be overridden below. With "True" but an
            ' empty filter value, filtering is turned off, because the empty check runs after the
            ' parse.
            Boolean.TryParse(strFilterbyAgencyCode, m_filterByAgencyCode)
            If Not (String.IsNullOrWhiteSpace(strAgencycodeFilterval)) Then
                m_agencycodeFilter = strAgencycodeFilterval
                MyGlobals.WriteToLog("Agency Code Filter: " & strAgencycodeFilterval, True)
            Else
                MyGlobals.WriteToLog("Agency Code Filter field empty.", True)
                m_filterByAgencyCode = False
            End If
            If m_filterByAgencyCode = True Then
                MyGlobals.WriteToLog("Filtering by Agency Code: " & m_agencycodeFilter, True)
            Else
                MyGlobals.WriteToLog("Not filtering by Agency Code", True)
            End If
            ' Boolean.TryParse yields False for anything other than a case-insensitive "true" or
            ' "false", so a blank setting disables the personal-ID-first check.
            Boolean.TryParse(strPersonalIDUnique, m_personalIDUnique)
            If m_personalIDUnique Then
                MyGlobals.WriteToLog("Personal ID check first for unique value before other fascn fields", True)
            Else
                MyGlobals.WriteToLog("Personal ID check will not occur before other fascn fields", True)
            End If
            MyGlobals.WriteToLog("Loading FASCN fields from database for Unattended Enrollment", True)
            Dim strCompireCareAboutAgencyCode As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutAgencyCode")
            ' When parsing fails, the care-about flag becomes False. The field is then still
            ' registered, but with ignore set to True, so it keeps its UDF slot for collision
            ' detection without being used to match existing users.
            Boolean.TryParse(strCompireCareAboutAgencyCode, m_careAboutAgencyCode)
            Dim AgencyCodeField As CConfig.enFascnFields = CConfig.enFascnFields.ffAgencyCode
            ' The setting is converted implicitly to Long outside any Try block, so a non-numeric
            ' value raises an exception out of this method rather than a strError message.
            Dim intUDFNumberAgencyCodePC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "agencyCode")
            If Not m_careAboutAgencyCode Then
                ' Each FASCN field follows this same pattern: a UDF collision with an already
                ' registered field ends loading with the message built by AddFASCNFld. For
                ' example, agencyCode on UDF 5 followed by orgId on UDF 5 fails at the orgId step.
                If Not AddFASCNFld(AgencyCodeField, intUDFNumberAgencyCodePC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using agency code for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(AgencyCodeField, intUDFNumberAgencyCodePC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompireCredentialCodePC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutCredentialCode")
            Boolean.TryParse(strCompireCredentialCodePC, m_careAboutCredentialCode)
            Dim CredentialCodeField As CConfig.enFascnFields = CConfig.enFascnFields.ffCredentialCode
            Dim intUDFNumberCredentialCodePC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "credentialCode")
            If Not m_careAboutCredentialCode Then
                If Not AddFASCNFld(CredentialCodeField, intUDFNumberCredentialCodePC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using credential code for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(CredentialCodeField, intUDFNumberCredentialCodePC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompireCredentialNumberPC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutCredentialNumber")
            Boolean.TryParse(strCompireCredentialNumberPC, m_careAboutCredentialNumber)
            Dim CredentialNumberField As CConfig.enFascnFields = CConfig.enFascnFields.ffCredentialNumber
            Dim intUDFNumberCredentialNumberPC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "credentialNumber")
            If Not m_careAboutCredentialNumber Then
                If Not AddFASCNFld(CredentialNumberField, intUDFNumberCredentialNumberPC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using Credential Number for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(CredentialNumberField, intUDFNumberCredentialNumberPC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompireCredentialSeriesPC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutCredentialSeries")
            Boolean.TryParse(strCompireCredentialSeriesPC, m_careAboutCredentialSeries)
            Dim CredentialSeriesField As CConfig.enFascnFields = CConfig.enFascnFields.ffCredentialSeries
            Dim intUDFNumberCredentialSeriesPC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "credentialSeries")
            If Not m_careAboutCredentialSeries Then
                If Not AddFASCNFld(CredentialSeriesField, intUDFNumberCredentialSeriesPC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using Credential Series for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(CredentialSeriesField, intUDFNumberCredentialSeriesPC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompireCategoryPC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutCategory")
            Boolean.TryParse(strCompireCategoryPC, m_careAboutCategory)
            Dim CategoryField As CConfig.enFascnFields = CConfig.enFascnFields.ffOrgCategory
            Dim intUDFNumberCategoryPC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "orgCategory")
            If Not m_careAboutCategory Then
                If Not AddFASCNFld(CategoryField, intUDFNumberCategoryPC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using Category for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(CategoryField, intUDFNumberCategoryPC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompireOrgIDPC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutOrgID")
            Boolean.TryParse(strCompireOrgIDPC, m_careAboutOrgID)
            Dim OrgIDField As CConfig.enFascnFields = CConfig.enFascnFields.ffOrgId
            Dim intUDFNumberOrgIDPC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "orgId")
            If Not m_careAboutOrgID Then
                If Not AddFASCNFld(OrgIDField, intUDFNumberOrgIDPC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using OrgID for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(OrgIDField, intUDFNumberOrgIDPC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompirePersonIDPC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutPersonID")
            Boolean.TryParse(strCompirePersonIDPC, m_careAboutPersonID)
            Dim PersonIDField As CConfig.enFascnFields = CConfig.enFascnFields.ffPersonId
            Dim intUDFNumberPersonIDPC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "personId")
            If Not m_careAboutPersonID Then
                If Not AddFASCNFld(PersonIDField, intUDFNumberPersonIDPC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using personID for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(PersonIDField, intUDFNumberPersonIDPC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompirePersonOrgAssocPC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutPersonOrgAssoc")
            Boolean.TryParse(strCompirePersonOrgAssocPC, m_careAboutPersonOrgAssoc)
            Dim PersonOrgAssocField As CConfig.enFascnFields = CConfig.enFascnFields.ffPersonOrgAssoc
            Dim intUDFNumberPersonOrgAssocPC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "personOrgAssoc")
            MyGlobals.WriteToLog("Setting AffiliateUDF field to : " & intUDFNumberPersonOrgAssocPC.ToString, True)
            ' The person/org association UDF number is also kept separately in m_AffiliateUDF,
            ' whether or not that field is used for the existing-user check.
            m_AffiliateUDF = intUDFNumberPersonOrgAssocPC
            If Not m_careAboutPersonOrgAssoc Then
                If Not AddFASCNFld(PersonOrgAssocField, intUDFNumberPersonOrgAssocPC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using PersonOrgAssoc for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(PersonOrgAssocField, intUDFNumberPersonOrgAssocPC, strError, False) Then
                    Return False
                End If
            End If
            Dim strCompireSystemCodePC As String = db.GetPIVCertCheckSetting("UnattendedExtraUDF", "careAboutSystemCode")
            Boolean.TryParse(strCompireSystemCodePC, m_careAboutSystemCode)
            Dim SystemCodeField As CConfig.enFascnFields = CConfig.enFascnFields.ffSystemCode
            Dim intUDFNumberSystemCodePC As Long = db.GetPIVCertCheckSetting("FASCNUdfConfig", "systemCode")
            If Not m_careAboutSystemCode Then
                If Not AddFASCNFld(SystemCodeField, intUDFNumberSystemCodePC, strError, True) Then
                    Return False
                Else
                    MyGlobals.WriteToLog("Not using system code for existing user check", True)
                End If
            Else
                If Not AddFASCNFld(SystemCodeField, intUDFNumberSystemCodePC, strError, False) Then
                    Return False
                End If
            End If
        End If

        ' This check covers both modes. An empty table means no usable FASCN mapping was loaded,
        ' and the UUID collision check below depends on the table being filled first.
        If (m_htFascnUdfs.Count = 0) Then
            strError = "'fascnUdfs' values not loaded from config file"
            Return False
        End If

        ' The UUID UDF must differ from every FASCN UDF, which is why this section runs after the
        ' FASCN table is complete.
        fascnUdfsElement = MyXmlFunctions.GetChildNode(xmlElement, "uuidUdfs")

        If fDbMode = False Then
            If (fascnUdfsElement IsNot Nothing) Then

                For Each xn As XmlNode In fascnUdfsElement.ChildNodes

                    If xn.NodeType = XmlNodeType.Element Then

                        Dim udf As Long
                        ' The UUID UDF is not added to m_htFascnUdfs. When several valid uuidUdfs
                        ' elements are present, each one replaces m_objUuidUdf, so the last one
                        ' wins.
                        If CConfig.LoadUuidUdfNode(xn, udf) Then
                            If m_htFascnUdfs.ContainsKey(udf) Then
                                Dim prevFascnUdf As CConfig.CFascnUDF = m_htFascnUdfs(udf)
                                strError = "UUID UDF #" & udf & _
                                    " conflicts with previously set FASCN field '" & CConfig.CFascnUDF.GetFieldName(prevFascnUdf.m_eField) & _
                                    "'; both have the same UDF"
                                Return False
                            Else
                                m_objUuidUdf = New CConfig.CUuidUDF(udf)
                            End If
                        End If

                    End If

                Next xn

            End If
        Else
            ' DB mode reads a single UUID UDF and applies the same collision check against the
            ' FASCN table.
            Dim udfs As Long = db.GetPIVCertCheckSetting("UUIDUdfConfig", "UUIDUDFField")
            If m_htFascnUdfs.ContainsKey(udfs) Then
                Dim prevFascnUdf As CConfig.CFascnUDF = m_htFascnUdfs(udfs)
                strError = "UUID UDF #" & udfs & _
                    " conflicts with previously set FASCN field '" & CConfig.CFascnUDF.GetFieldName(prevFascnUdf.m_eField) & _
                    "'; both have the same UDF"
                Return False
            Else
                m_objUuidUdf = New CConfig.CUuidUDF(udfs)
            End If
        End If

        Dim fUseDefaultMsgNumbers As Boolean
        Dim arrMessageNumbers() As Long = Nothing

        If fDbMode = False Then
            Dim sList As String = ""
            GetChildValue(xmlElement, "nornetroMessageNumbers", sList)
            ' LoadMessageNumbers may ask for the defaults through fUseDefaultMsgNumbers. Its own
            ' error text is prefixed so the failing setting can be identified.
            If Not (CConfig.LoadMessageNumbers(sList, arrMessageNumbers, fUseDefaultMsgNumbers, strError)) Then
                strError = "Error loading 'nornetroMessageNumbers' value: " & strError
                Return False
            End If
        Else
            ' DB mode has no message-number setting and always uses the defaults.
            fUseDefaultMsgNumbers = True
        End If

        If fUseDefaultMsgNumbers Then
            ' ReDim with an upper bound of 1 gives a two-element array that holds the default
            ' message numbers.
            ReDim arrMessageNumbers(1)
            arrMessageNumbers(0) = 2006
            arrMessageNumbers(1) = 2010
        End If
        m_arrMessageNumbers = arrMessageNumbers

        If fDbMode = False Then
            ' The return value of LoadVelocityDbConfig is not checked. A non-empty strError is the
            ' failure signal, which relies on strError having been cleared at the start.
            CConfig.LoadVelocityDbConfig(xmlElement, m_strDb, m_strSqlServer, m_strAppRole, m_strAppRolePassword, strError)
            If (strError <> "") Then
                strError = "LoadVelocityDbConfig failed with error: " & strError
                Return False
            End If
        Else
            ' In DB mode the connection details are copied from the enrollment database object
            ' already in use, rather than read from configuration.
            m_strDb = db.m_strDbName
            m_strSqlServer = db.m_strSqlServerName
            m_strAppRole = db.m_strAppRole
            m_strAppRolePassword = db.m_strAppRolePassword
        End If
        ' An empty database name falls back to a default, but an empty SQL server name is fatal in
        ' both modes.
        If m_strDb = "" Then
            m_strDb = "Velocity"
        End If
        If m_strSqlServer = "" Then
            strError = "'sqlServer' value not found"
            Return False
        End If

        ' Credential creation is always on, so the check under it in the XML branch always runs.
        g_fCreateCredentials = True

        If fDbMode = False Then
            If g_fCreateCredentials Then
                If Not GetIntChildValue(xmlElement, "credentialTemplateId", m_intCredentialTemplateId) Then
                    strError = "'credentialTemplateId' value not found"
                    Return False
                End If
                ' Zero and negative template ids are rejected. The PIV-I template is optional in
                ' XML mode and is checked only when present.
                If m_intCredentialTemplateId <= 0 Then
                    strError = "'credentialTemplateId' value: '" & m_intCredentialTemplateId & "' is not valid; (must be > 0)"
                    Return False
                End If
                If GetIntChildValue(xmlElement, "pivICredentialTemplateId", m_intPivICredentialTemplateId) Then
                    If m_intPivICredentialTemplateId <= 0 Then
                        strError = "'pivICredentialTemplateId' value: " & m_intPivICredentialTemplateId & "' is not valid; (must be > 0)"
                        Return False
                    End If
                End If
            End If
        Else
            Dim TemplateId As Integer = db.GetPIVCertCheckSetting("UnattendedAlveZa", "PIVCredentialTemplateId")
            m_intCredentialTemplateId = TemplateId
            If m_intCredentialTemplateId <= 0 Then
                strError = "'credentialTemplateId' value: '" & m_intCredentialTemplateId & "' is not valid; (must be > 0)"
                Return False
            End If
            ' In DB mode both template ids are required and must be positive. A stored 0 fails
            ' here even though XML mode would accept a missing PIV-I template.
            Dim intPivICredentialTemplateId As Integer = db.GetPIVCertCheckSetting("UnattendedAlveZa", "PIV-ICredentialTemplateId")
            m_intPivICredentialTemplateId = intPivICredentialTemplateId
            If m_intPivICredentialTemplateId <= 0 Then
                strError = "'pivICredentialTemplateId' value: " & m_intPivICredentialTemplateId & "' is not valid; (must be > 0)"
                Return False
            End If
        End If

        If fDbMode = False Then
            ' A missing or unreadable uuidAgencyCodeOnly element leaves the flag False rather than
            ' failing.
            If Not GetBoolChildValue(xmlElement, "uuidAgencyCodeOnly", m_fCheckPivIAgencyCodeOnly) Then
                m_fCheckPivIAgencyCodeOnly = False
            End If

        Else
            Dim CheckAgencyCodeOnly As Boolean = db.GetPIVCertCheckSetting("UUIDUdfConfig", "CheckAgencyCodeOnly")
            m_fCheckPivIAgencyCodeOnly = CheckAgencyCodeOnly
        End If

        If fDbMode = False Then
            ' Each transaction and certificate flag defaults to False when GetBoolChildValue
            ' returns False, so certificate checking is off unless it is enabled explicitly.
            If Not GetBoolChildValue(xmlElement, "logAllTransactions", g_fLogAllTransactions) Then
                g_fLogAllTransactions = False
            End If
            If Not GetBoolChildValue(xmlElement, "checkPivCert", g_fCheckPivCert) Then
                g_fCheckPivCert = False
            End If
            If Not GetBoolChildValue(xmlElement, "checkCardCert", g_fCheckCardCert) Then
                g_fCheckCardCert = False
            End If
            If Not GetBoolChildValue(xmlElement, "updateExistingCerts", g_fUpdateExistingUserCerts) Then
                g_fUpdateExistingUserCerts = False
            End If

        Else
            ' The settings are converted implicitly to Boolean here. A value that cannot be
            ' converted throws, and the Catch turns that into a strError failure.
            Try
                Dim fLogAllTransactions As Boolean = db.GetPIVCertCheckSetting("UnattendedAlveZa", "logAllTransactions")
                g_fLogAllTransactions = fLogAllTransactions
                Dim fCheckPivCert As Boolean = db.GetPIVCertCheckSetting("UnattendedAlveZa", "checkPivCert")
                g_fCheckPivCert = fCheckPivCert

                Dim fCheckCardCert As Boolean = db.GetPIVCertCheckSetting("UnattendedAlveZa", "checkCardCert")
                g_fCheckCardCert = fCheckCardCert

                Dim fUpdateExistingCerts As Boolean = db.GetPIVCertCheckSetting("UnattendedAlveZa", "updateExistingCerts")
                g_fUpdateExistingUserCerts = fUpdateExistingCerts

                ' DB mode always uses the CertValidator folder under the application path. There
                ' is no setting that overrides it.
                g_strCertValidatorAssemblyPath = MyFunctions.AppPath & "CertValidator\"
            Catch ex As Exception
                strError = "Error loading transaction and certificate check settings: " & ex.Message
                Return False

            End Try
        End If

        ' The API, license and URL settings below are required only when at least one certificate
        ' check is enabled. Otherwise the whole block is skipped.
        If (g_fCheckPivCert = True) Or (g_fCheckCardCert = True) Then

            If fDbMode = False Then
                ' The global is cleared before reading so that a value from an earlier load cannot
                ' survive. A blank or invalid path from GetValidPathString falls back to the
                ' application folder.
                g_strCertValidatorAssemblyPath = "" ' release value
                Dim certValidatorPath As String = ""
                GetChildValue(xmlElement, "certValidatorPath", certValidatorPath)
                certValidatorPath = GetValidPathString(certValidatorPath)
                If (certValidatorPath <> "") Then
                    g_strCertValidatorAssemblyPath = certValidatorPath
                End If
                If g_strCertValidatorAssemblyPath = "" Then
                    ' default to app directory
                    g_strCertValidatorAssemblyPath = AppPath() & "CertValidator\"
                End If
            End If

            Dim strCheckCertApi As String = ""
            Dim strCheckCertType As String = ""
            Dim elCheckCertApi As XmlNode = MyXmlFunctions.GetChildNode(xmlElement, "certCheckApi")


            If fDbMode = False Then
                If (elCheckCertApi Is Nothing) Then
                    strError = "'certCheckApi' value not found; must be one of either '" & _
                        "corestreet" & "' or '" & "evsator" & "'"
                    Return False
                End If
                strCheckCertApi = elCheckCertApi.InnerText
                ' The API name is matched case-insensitively against the two accepted names, and
                ' any other text fails with a message listing them.
                Select Case LCase(strCheckCertApi)

                    Case "corestreet"
                        g_eCheckCertApi = enCheckCertApi.cmCorestreet

                    Case "evsator"
                        g_eCheckCertApi = enCheckCertApi.cmEvsator

                    Case Else
                        strError = "Unrecognized value: '" & strCheckCertApi & "' found for '" & _
                            "certCheckApi" & "'; must be one of either '" & _
                            "corestreet" & "' or '" & "evsator" & "'"
                        Return False
                End Select

            Else
                Dim intCheckCertApi As Integer = db.GetPIVCertCheckSetting("certCheckApi", "certCheckApi")
                ' The stored setting is offset by one when it becomes the enum value, so a stored
                ' 0 becomes 1. Stored values are therefore zero-based relative to the enum.
                g_eCheckCertApi = intCheckCertApi + 1
            End If


            ' Check type, timeout, system id, license and URLs are loaded only for the second API
            ' choice. The first API needs nothing further here.
            If (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then

                If fDbMode = False Then
                    elCheckCertApi = MyXmlFunctions.GetChildNode(xmlElement, "certCheckType")
                    If (elCheckCertApi Is Nothing) Then
                        strError = "'certCheckType' value not found; must be one of either '" & _
                            "ocsp" & "' or '" & "scvp" & "'"
                        Return False
                    End If
                    strCheckCertType = elCheckCertApi.InnerText
                    Select Case LCase(strCheckCertType)
                        Case "ocsp"
                            g_eCheckCertType = enCheckCertType.ctOcsp


                        Case "scvp"
                            g_eCheckCertType = enCheckCertType.ctScvp

                        Case Else
                            strError = "Unrecognized value '" & strCheckCertType & "' found for '" & _
                                "checkCertType" & "'; must be one of either '" & _
                                "ocsp" & "' or '" & "scvp" & "'"
                            Return False
                    End Select

                    ' The timeout is taken only when it parses as an integer greater than zero.
                    ' Otherwise g_intEvsatorTimeout keeps its earlier value.
                    elCheckCertApi = xmlElement.SelectSingleNode("certCheckTimeout")
                    Dim intTimeout As Integer
                    If (elCheckCertApi IsNot Nothing) Then
                        If MyFunctions.GetInt(elCheckCertApi.InnerText, intTimeout) Then
                            If (intTimeout > 0) Then
                                g_intEvsatorTimeout = intTimeout
                            End If
                        End If
                    End If
                Else
                    Dim intCheckCertType As Integer = db.GetPIVCertCheckSetting("certCheckApi", "certCheckType")
                    ' The check type uses the same offset of one as the API setting. The DB
                    ' timeout is assigned without the greater-than-zero check used in XML mode.
                    g_eCheckCertType = intCheckCertType + 1
                    Dim intTimeout As Integer = db.GetPIVCertCheckSetting("certCheckApi", "certCheckTimeout")
                    g_intEvsatorTimeout = intTimeout
                End If

                ' The system id is fetched after the validator path has been settled above. It is
                ' then included in the license error messages so the correct license can be
                ' requested.
                If Not CEvsaTor.GetEvsatorSystemId(MyGlobals.GetCertValidatorFile, g_strEvsatorSystemId, strError) Then

                    strError = "GetEvsatorSystemId failed: " & strError
                    Return False
                End If

                If fDbMode = False Then
                    elCheckCertApi = MyXmlFunctions.GetChildNode(xmlElement, "evsatorLicense")
                    If (elCheckCertApi Is Nothing) Then
                        strError = "'evsatorLicense' value not found; current API system id is: " & g_strEvsatorSystemId
                        Return False
                    End If
                    g_strEvsatorLicense = elCheckCertApi.InnerText
                    ' An element that is present but empty is rejected the same way as a missing
                    ' one.
                    If g_strEvsatorLicense = "" Then
                        strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                        Return False
                    End If
                Else
                    g_strEvsatorLicense = db.GetPIVCertCheckSetting("certCheckApi", "evsatorLicense")
                    If g_strEvsatorLicense = "" Then
                        strError = "'evsatorLicense' value is blank; current API system id is: " & g_strEvsatorSystemId
                        Return False
                    End If
                End If


                Dim evsatorScvpUrl As String = ""
                Dim evsatorOcspUrl As String = ""

                If fDbMode = False Then
                    GetChildValue(xmlElement, "evsatorScvpUrl", evsatorScvpUrl)
                    GetChildValue(xmlElement, "evsatorOcspUrls", evsatorOcspUrl)
                Else
                    evsatorScvpUrl = db.GetPIVCertCheckSetting("certCheckApi", "evsatorScvpUrl")
                    evsatorOcspUrl = db.GetPIVCertCheckSetting("certCheckApi", "evsatorOcspUrls")
                End If

                If (g_eCheckCertType = enCheckCertType.ctScvp) Then
                    If IsHttpUrl(evsatorScvpUrl) Then g_strEvsatorScvpUrl = evsatorScvpUrl
                    If (g_strEvsatorScvpUrl = "") Then
                        strError = "'evsatorScvpUrl' value not loaded for Evsator scvp mode"
                        Return False
                    End If
                ElseIf (g_eCheckCertType = enCheckCertType.ctOcsp) Then
                    If (evsatorOcspUrl <> "") Then
                        Dim arr() As String = Split(evsatorOcspUrl, "|")
                        Dim i As Integer

                        Dim col As New Collection
                        For i = 0 To UBound(arr)
                            If IsHttpUrl(arr(i)) Then
                                col.Add(arr(i))
                            End If
                        Next i
                        If (col.Count > 0) Then
                            ' The Collection is 1-based while the target array is 0-based, so item
                            ' i is copied to index i - 1.
                            ReDim g_arrEvsatorOcspUrls(col.Count - 1)
                            For i = 1 To col.Count
                                g_arrEvsatorOcspUrls(i - 1) = col(i)
                            Next i
                        End If

                    End If
                    ' The array is assigned only when at least one valid URL was found. With no
                    ' valid entry, the earlier contents remain, and the error fires only when
                    ' nothing was ever loaded.
                    If (g_arrEvsatorOcspUrls Is Nothing) Then
                        strError = "'evsatorOcspUrls' value not loaded for Evsator ocsp mode; | delimited url string expected"
                        Return False
                    End If
                End If

            End If

        End If

        Dim intVal As Integer

        If fDbMode = False Then
            ' In XML mode the log size must be positive and the backup count zero or more,
            ' otherwise the current globals stay. DB mode assigns both values directly.
            If GetIntChildValue(xmlElement, "maxLogSize", intVal) Then
                If (intVal > 0) Then g_lngMaxLogFileSize = intVal
            End If
            If GetIntChildValue(xmlElement, "logBackupCount", intVal) Then
                If (intVal >= 0) Then g_lngMaxBackupLogFiles = intVal
            End If
        Else
            Dim intmaxLogSize As Long = db.GetPIVCertCheckSetting("UnattendedAlveZa", "maxLogSize")
            g_lngMaxLogFileSize = intmaxLogSize
            Dim intlogBackupCount As Long = db.GetPIVCertCheckSetting("UnattendedAlveZa", "logBackupCount")
            g_lngMaxBackupLogFiles = intlogBackupCount
        End If

        ' PAM enrollment is always disabled by this load, whatever the configuration holds.
        g_fDoPamEnrollment = False


        xmlElement = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Registers one FASCN field under its UDF number. It fails with a message naming both fields
    ''' when that number is already taken. The ignore flag keeps the field in the table for
    ''' collision checks while marking it as unused for matching existing users.
    ''' </summary>
    Private Function AddFASCNFld(ByVal fieldName As CConfig.enFascnFields, ByVal udf As Long, ByRef strError As String, ByVal ignore As Boolean) As Boolean
        If m_htFascnUdfs.ContainsKey(udf) Then
            Dim prevFascnUdf As CConfig.CFascnUDF = m_htFascnUdfs(udf)
            strError = "FASCN field '" & CConfig.CFascnUDF.GetFieldName(fieldName) & "' with UDF #" & udf & _
                " conflicts with previously set FASCN field '" & CConfig.CFascnUDF.GetFieldName(prevFascnUdf.m_eField) & _
                "'; both have the same UDF"
            Return False
        Else
            Dim fascnUDF As New CConfig.CFascnUDF(fieldName, udf)
            ' Only this DB-mode path sets m_ignore. Entries added from XML keep whatever default
            ' CFascnUDF gives them.
            fascnUDF.m_ignore = ignore
            m_htFascnUdfs.Add(udf, fascnUDF)
        End If
        Return True
    End Function

    Private Function IsHttpUrl(ByVal strUrl As String) As Boolean
        If (InStr(strUrl, "http://", CompareMethod.Text) = 1) Then Return True
        If (InStr(strUrl, "https://", CompareMethod.Text) = 1) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Joins the ids with commas and no spaces. For example, {3, 7, 9} becomes "3,7,9", and Nothing
    ''' or an empty array becomes "".
    ''' </summary>
    Private Function GetIgnoreDoorGroupIdsString(ByVal arrIds() As Long) As String
        If (arrIds Is Nothing) Then Return ""
        Dim sb As New StringBuilder
        Dim i As Integer
        For i = 0 To arrIds.Length - 1
            If (i > 0) Then sb.Append(",")
            sb.Append(arrIds(i))
        Next i
        Return sb.ToString
    End Function


End Class
