''' <summary>
''' Holds application-role credentials, a database name and a server name in public fields set by
''' the constructor. m_strConn is never assigned here.
''' </summary>
Class CVelocityDb
    Private m_strConn As String = ""

    Public Sub New(strAppRole As String, strAppRolePassword As String, strDbName As String, strSqlServerName As String)
        m_strAppRole = strAppRole
        m_strAppRolePassword = strAppRolePassword
        m_strDbName = strDbName
        m_strSqlServerName = strSqlServerName
    End Sub

    Public m_strAppRole As String = ""
    Public m_strAppRolePassword As String = ""
    Public m_strDbName As String = ""
    Public m_strSqlServerName As String = ""

End Class
