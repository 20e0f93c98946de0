''' <summary>
''' Stores the application role name, role password, database name and SQL Server name passed to its
''' constructor in public fields. The private connection string stays empty.
''' </summary>
Class CVelocityDb
    Private m_strConn As String = ""
    Public m_strAppRole As String = ""
    Public m_strAppRolePassword As String = ""
    Public m_strDbName As String = ""
    Public m_strSqlServerName As String = ""
    Public Sub New(strAppRole As String,
                   strAppRolePassword As String,
                   strDbName As String,
                   strSqlServerName As String)

        m_strAppRole = strAppRole
        m_strAppRolePassword = strAppRolePassword
        m_strDbName = strDbName
        m_strSqlServerName = strSqlServerName
    End Sub
End Class
