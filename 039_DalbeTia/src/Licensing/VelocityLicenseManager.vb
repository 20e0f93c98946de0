Imports System.Data.SqlClient

Namespace Licensing
''' <summary>
''' Finds a component's licence in the Velocity database (table Licenses). The stored licence is
''' encrypted and this manager holds no key for it, so a licence that is found comes back with its
''' store fields set and StatusCode STATUS_BAD_DECRYPT; with no row for the component, or no
''' database, it returns Nothing.
''' </summary>
Public NotInheritable Class VelocityLicenseManager

    Private Const REG_DB As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database"

    Public Function GetLicenseDetails(ByVal component As String) As License
        Dim strServer As String = CStr(Registry.GetValue(REG_DB, "ServerName", ""))
        Dim strDb As String = CStr(Registry.GetValue(REG_DB, "Database", ""))
        If String.IsNullOrEmpty(strServer) OrElse String.IsNullOrEmpty(strDb) Then Return Nothing

        Try
            Using conn As New SqlConnection("Server=" & strServer & ";Database=" & strDb & ";Trusted_Connection=yes;Pooling=False")
                conn.Open()
                Dim cmd As New SqlCommand("SELECT LicenseID, EncryptedLicense, SEN, PurchaseDate, Deactivated, DeactivationKey FROM Licenses WHERE Component = @component", conn)
                cmd.Parameters.AddWithValue("@component", component)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    If Not rdr.Read() Then Return Nothing
                    Dim lic As New License
                    lic.SetLicenseId(CInt(rdr("LicenseID")))
                    lic.SetEncryptedLicense(CStr(rdr("EncryptedLicense")))
                    If Not IsDBNull(rdr("SEN")) Then lic.SetSEN(CStr(rdr("SEN")))
                    If Not IsDBNull(rdr("PurchaseDate")) Then lic.SetPurchaseDate(CDate(rdr("PurchaseDate")))
                    If Not IsDBNull(rdr("Deactivated")) Then lic.SetDeactivated(CBool(rdr("Deactivated")))
                    If Not IsDBNull(rdr("DeactivationKey")) Then lic.SetDeactivationKey(CStr(rdr("DeactivationKey")))
                    ' No key to decrypt the licence text with: nothing is parsed from it.
                    lic.StatusCode = StatusCode.STATUS_BAD_DECRYPT
                    Return lic
                End Using
            End Using
        Catch ex As SqlException
            Return Nothing
        End Try
    End Function

End Class
End Namespace
