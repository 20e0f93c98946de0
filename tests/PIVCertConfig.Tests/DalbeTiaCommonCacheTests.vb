Imports DalbeTia.Common
Imports DalbeTia.Common.Configuration

''' <summary>
''' 015's caches on the SQL Server stand-in: each reads the database it is given, and a reload
''' whose query fails keeps what the cache held.
''' </summary>
<Collection("Velocity")>
Public Class DalbeTiaCommonCacheTests

    Private ReadOnly m_fx As VelocityFixture

    Public Sub New(fx As VelocityFixture)
        m_fx = fx
    End Sub

    <Fact>
    Public Sub ProductConfigCacheReadsTheDatabaseItIsGiven()
        Using fxOther As New VelocityFixture(False)
            GlobalResource.Instance.ConnectionString = m_fx.ConnString
            fxOther.Exec("INSERT INTO MiscProperties VALUES ('CacheSource','other database')")

            Assert.Equal("other database", New ProductConfigCache(fxOther.ConnString).GetValue("cachesource"))
        End Using
    End Sub

    <Fact>
    Public Sub CustomerCacheKeepsItsCustomersWhenAReloadFails()
        m_fx.Exec("INSERT INTO Customers VALUES ('Acme','http://crm.example/acme')")
        Try
            Dim cache As New CustomerCache(m_fx.ConnString)
            Assert.Equal("Acme", cache.GetList().Single().CustomerName)

            m_fx.Exec("UPDATE StoredProcedures SET Name='sp_GetCustomerNamesGone' WHERE Name='sp_GetCustomerNames'")
            cache.ReloadCache()
            Assert.Equal("Acme", cache.GetList().Single().CustomerName)
        Finally
            m_fx.Exec("UPDATE StoredProcedures SET Name='sp_GetCustomerNames' WHERE Name='sp_GetCustomerNamesGone'")
            m_fx.Exec("DELETE FROM Customers")
        End Try
    End Sub
End Class
