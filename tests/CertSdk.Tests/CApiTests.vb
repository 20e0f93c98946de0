''' <summary>
''' CApi's changes to users and credentials, read back from the Velocity database.
''' </summary>
Public Class CApiTests
    Implements IClassFixture(Of VelocityDbFixture)

    Private ReadOnly m_objDb As VelocityDbFixture
    Private ReadOnly m_strServer As String
    Private Const DB As String = VelocityDbFixture.DATABASE
    Private Const PWD As String = VelocityDbFixture.APP_ROLE_PASSWORD

    Public Sub New(ByVal objDb As VelocityDbFixture)
        m_objDb = objDb
        m_strServer = objDb.m_strSqlServer
    End Sub

    Private Function NewTemplate(ByVal strDescription As String) As Integer
        Return CInt(m_objDb.Scalar("INSERT INTO CredentialTemplates (HostDescription) VALUES (@p0); SELECT @@IDENTITY", strDescription))
    End Function

    <Fact>
    Public Sub AddUserWithACredentialFromATemplateThenDisableIt()
        Dim intTemplateId As Integer = NewTemplate("PIV Card")
        Dim intUserId As Integer = -1, intCredentialId As Integer = -1
        Dim strError As String = ""

        Assert.True(CApi.AddUser(m_strServer, DB, PWD, "Ann", "Lee", intUserId, strError), strError)
        Assert.True(CApi.CreateCredentialFromTemplate(m_strServer, DB, PWD, intUserId, intTemplateId, intCredentialId, strError), strError)
        Assert.True(CApi.SaveUdfValues(m_strServer, DB, PWD, intUserId, {New CApi.CUdfValue(3, "1234"), New CApi.CUdfValue(3, "5678")}, strError), strError)

        Assert.Equal("Lee", m_objDb.Scalar("SELECT LastName FROM Users WHERE HostUserId=@p0", intUserId))
        Assert.Equal("PIV Card", m_objDb.Scalar("SELECT HostDescription FROM UserCredentials WHERE CredentialId=@p0 AND HostUserId=@p1 AND HostIsActivated=1 AND fDeactivated=0", intCredentialId, intUserId))
        Assert.Equal("5678", m_objDb.Scalar("SELECT Value FROM UserDefinedFields WHERE UserID=@p0 AND FieldNo=3", intUserId))

        Assert.True(CApi.DisableCredential(m_strServer, DB, PWD, intUserId, intCredentialId, strError), strError)
        Assert.True(CBool(m_objDb.Scalar("SELECT fDeactivated FROM UserCredentials WHERE CredentialId=@p0", intCredentialId)))

        Assert.True(CApi.UpdateRevokeCredential(m_strServer, DB, PWD, intUserId, intCredentialId, True, strError), strError)
        Assert.True(CBool(m_objDb.Scalar("SELECT IsRevoked FROM UserCredentials WHERE CredentialId=@p0", intCredentialId)))
    End Sub

    <Fact>
    Public Sub CredentialCallsFailForAnUnknownTemplateOrCredential()
        Dim intUserId As Integer = -1, intCredentialId As Integer = -1
        Dim strError As String = ""
        Assert.True(CApi.AddUser(m_strServer, DB, PWD, "Bo", "Ray", intUserId, strError), strError)

        Assert.False(CApi.CreateCredentialFromTemplate(m_strServer, DB, PWD, intUserId, 987654, intCredentialId, strError))
        Assert.Equal(-1, intCredentialId)
        Assert.False(CApi.EnableCredential(m_strServer, DB, PWD, intUserId, 987654, strError))
        Assert.NotEqual("", strError)
    End Sub

    <Fact>
    Public Sub UnattendedEnrolmentCallsSetGroupAffiliationAndDeleteTheCredential()
        Dim intGroupId As Integer = CInt(m_objDb.Scalar("INSERT INTO PersonGroups (GroupName) VALUES ('Staff'); SELECT @@IDENTITY"))
        Dim intUserId As Integer = -1, intCredentialId As Integer = -1
        Dim strError As String = ""
        Assert.True(CApi.AddUser(m_strServer, DB, PWD, "Cy", "Dee", intUserId, strError), strError)

        Assert.True(CApi.AddUserToPersonGroup(m_strServer, DB, PWD, intUserId, intGroupId, strError), strError)
        Assert.True(CApi.SaveUdfValuesAndAffiliate(m_strServer, DB, PWD, intUserId, {New CApi.CUdfValue(5, "1"), New CApi.CUdfValue(6, "E")}, strError, 6), strError)
        Assert.True(CApi.CreateCredentialFromTemplate(m_strServer, DB, PWD, intUserId, NewTemplate("Card"), intCredentialId, strError), strError)
        Assert.True(CApi.DeleteCredential(m_strServer, DB, PWD, intUserId, intCredentialId, strError), strError)

        Assert.Equal(1, CInt(m_objDb.Scalar("SELECT COUNT(*) FROM PersonGroupMembers WHERE PersonGroupID=@p0 AND HostUserId=@p1", intGroupId, intUserId)))
        Assert.Equal("E", m_objDb.Scalar("SELECT Affiliation FROM Users WHERE HostUserId=@p0", intUserId))
        Assert.Equal(0, CInt(m_objDb.Scalar("SELECT COUNT(*) FROM UserCredentials WHERE CredentialId=@p0", intCredentialId)))
    End Sub

End Class
