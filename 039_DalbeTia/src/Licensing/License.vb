' Holds one license's details, filled mainly by ParseLicenseXml from a compact XML string whose
' root L element carries the license fields and whose child P elements become LicenseParam
' objects. Demo and full licenses read different root attributes. A demo gets its purchase and
' expiration dates later through SetDemoExpiration, while a full license reads them from the XML.
' Other Friend setters let the licensing assembly attach the id, encrypted text and deactivation
' state. GetStatusString combines the deactivation flag with the expiration date for display.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.String
Imports System.Xml

Namespace Licensing
Public NotInheritable Class License

    Private licenseId As Integer
    Private name As String
    Private component As String
    Private description As String
    Private sen As String
    Private serverId As String
    Private purchaseDate As Date
    Private expirationDate As Date
    Private params As New List(Of LicenseParam)

    Private demoLicense As Boolean
    Private daysValid As Integer
    Private encryptedLicense As String
    Private deactivated As Boolean
    Private deactivationKey As String
    Private isPerpetual As Boolean = False

    ' Needed because its not a good idea to reference a type defined inside a DLL in an ASMX 
    Public StatusCode As StatusCode

    ''' <summary>
    ''' Purchase and expiration attributes must match this pattern exactly, two-digit month and day
    ''' then four-digit year, parsed with the invariant culture.
    ''' </summary>
    Public Const dateFormat As String = "MM/dd/yyyy"

    ''' <summary>
    ''' Returns False instead of throwing on malformed input. Any exception, such as a missing
    ''' attribute that makes GetNamedItem return Nothing, is caught. Fields and params assigned
    ''' before the failure keep their values. Params are appended, so parsing twice into one
    ''' instance duplicates them.
    ''' </summary>
    Friend Function ParseLicenseXml(ByVal xmlString As String) As Boolean
        Dim success As Boolean = True
        Dim doc As New XmlDocument
        ' Clearing the resolver stops LoadXml from fetching external DTDs or entities named in the
        ' string.
        doc.XmlResolver = Nothing

        Try
            doc.LoadXml(xmlString)

            Dim nodes As XmlNodeList = doc.SelectNodes("/L/P")

            For Each node As XmlNode In nodes
                ' A P element with no attributes marks the parse as failed, but the loop still
                ' goes on to read the remaining elements and the root.
                If node.Attributes.Count > 0 Then
                    Dim param As New LicenseParam
                    param.SetName(node.Attributes.GetNamedItem("N").Value)
                    param.SetDisplayName(node.Attributes.GetNamedItem("DN").Value)
                    param.SetValue(node.Attributes.GetNamedItem("V").Value)
                    ' The T text is converted implicitly to ParamType. If it cannot be converted,
                    ' the exception lands in the Catch.
                    param.SetType(node.Attributes.GetNamedItem("T").Value)
                    params.Add(param)
                Else
                    success = False
                End If

            Next

            nodes = doc.SelectNodes("/L")
            Dim rootNode As XmlNode
            ' If there is no L root, Item(0) is Nothing, and the attribute access throws into the
            ' Catch.
            rootNode = nodes.Item(0)
            If (rootNode.Attributes.Count > 0) Then

                demoLicense = Boolean.Parse(rootNode.Attributes.GetNamedItem("DM").Value)

                component = rootNode.Attributes.GetNamedItem("CP").Value
                name = rootNode.Attributes.GetNamedItem("LN").Value
                description = rootNode.Attributes.GetNamedItem("D").Value

                ' A demo has no SEN or purchase or expiration attributes. It keeps only its day
                ' count, and its dates stay unset until SetDemoExpiration runs.
                If (demoLicense) Then
                    daysValid = Int32.Parse(rootNode.Attributes.GetNamedItem("DV").Value)
                    sen = "N/A"
                    serverId = rootNode.Attributes.GetNamedItem("SID").Value
                    ' An SID of "N/A", in any letter case, is stored as an empty server id. Any
                    ' other value is kept as it is.
                    If Not serverId.Equals("N/A", StringComparison.CurrentCultureIgnoreCase) Then
                        ' Do nothing
                    Else
                        serverId = String.Empty
                    End If
                Else
                    sen = rootNode.Attributes.GetNamedItem("SEN").Value
                    purchaseDate = DateTime.ParseExact(rootNode.Attributes.GetNamedItem("PD").Value, dateFormat, CultureInfo.InvariantCulture)
                    expirationDate = DateTime.ParseExact(rootNode.Attributes.GetNamedItem("ED").Value, dateFormat, CultureInfo.InvariantCulture)
                    ' UL is optional. Only the exact value "1" marks the license perpetual, and a
                    ' missing or different value leaves it False.
                    Dim perpetualValue As XmlNode = rootNode.Attributes.GetNamedItem("UL")
                    If perpetualValue IsNot Nothing Then
                        If perpetualValue.Value = "1" Then isPerpetual = True
                    End If
                    serverId = rootNode.Attributes.GetNamedItem("SID").Value
                End If

            Else
                success = False
            End If

        Catch ex As Exception
            success = False
        End Try

        Return success
    End Function

    Public Function GetServerId() As String
        Return serverId
    End Function

    Public Function GetComponent() As String
        Return component
    End Function

    Public Function GetName() As String
        Return name
    End Function

    Public Sub SetName(ByVal s As String)
        name = s
    End Sub

    Public Function GetDescription() As String
        Return description
    End Function

    Public Sub SetDescription(ByVal s As String)
        description = s
    End Sub


    Public Function GetSEN() As String
        Return sen
    End Function

    Public Function GetPurchaseDate() As Date
        Return purchaseDate
    End Function

    Public Function GetExpirationDate() As Date
        Return expirationDate
    End Function

    Public Sub SetExpirationDate(ByVal newDate As Date)
        expirationDate = newDate
    End Sub

    ''' <summary>
    ''' Returns the internal list itself, so changes made by callers change this license's
    ''' parameters.
    ''' </summary>
    Public Function GetLicenseParams() As List(Of LicenseParam)
        Return params
    End Function

    ''' <summary>
    ''' Gives back the first parameter whose name matches case-insensitively under the current
    ''' culture, or Nothing when none matches.
    ''' </summary>
    Public Function GetLicenseParamByName(ByVal name As String) As LicenseParam
        Dim param As LicenseParam = Nothing
        For Each p As LicenseParam In params
            If p.GetName.Equals(name, StringComparison.CurrentCultureIgnoreCase) Then
                param = p
                Exit For
            End If
        Next
        Return param
    End Function

    Friend Sub SetLicenseId(ByVal licenseId As Integer)
        Me.licenseId = licenseId
    End Sub

    Friend Sub SetSEN(ByVal sen As String)
        Me.sen = sen
    End Sub

    Friend Sub SetPurchaseDate(ByVal newDate As Date)
        purchaseDate = newDate
    End Sub

    Friend Function GetLicenseId() As Integer
        Return licenseId
    End Function

    Public Function IsDemoLicense() As Boolean
        Return demoLicense
    End Function

    Friend Function IsPerpetualLicense() As String
        Return isPerpetual
    End Function

    Friend Function GetValidDemoDays() As Integer
        Return daysValid
    End Function

    Friend Sub SetEncryptedLicense(ByVal encryptedLicense As String)
        Me.encryptedLicense = encryptedLicense
    End Sub

    Friend Function GetEncryptedLicense() As String
        Return encryptedLicense
    End Function

    ''' <summary>
    ''' Does nothing for non-demo licenses. For a demo with DV of 30, a start date S gives a
    ''' purchase date of S and an expiration of S plus 30 days.
    ''' </summary>
    Friend Sub SetDemoExpiration(ByVal demoStartDate As Date)
        If IsDemoLicense() Then
            expirationDate = demoStartDate.AddDays(daysValid)
            purchaseDate = demoStartDate
        End If
    End Sub

    Friend Function IsDeactivated() As Boolean
        Return deactivated
    End Function

    Friend Sub SetDeactivated(ByVal deactivated As Boolean)
        Me.deactivated = deactivated
    End Sub

    Friend Function GetDeactivationKey() As String
        Return deactivationKey
    End Function

    Friend Sub SetDeactivationKey(ByVal deactivationKey As String)
        Me.deactivationKey = deactivationKey
    End Sub

    ''' <summary>
    ''' Deactivation takes priority over the dates. The one-day grace means an expiration at
    ''' midnight starting day D stays "Active" through all of day D, and becomes "Expired" just
    ''' after midnight ending it.
    ''' </summary>
    Public Function GetStatusString() As String
        Dim status As String = String.Empty

        If IsDeactivated() Then
            status = "Deactivated"
        Else
            If (GetExpirationDate() < DateTime.Now.AddDays(-1)) Then
                status = "Expired"
            Else
                status = "Active"
            End If
        End If

        Return status
    End Function
End Class
End Namespace
