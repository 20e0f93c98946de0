''' <summary>
''' Opens 039's LicenseDetails dialog for 008's component, "VelCertCheckService": the dialog shows
''' what VelocityLicenseManager finds in table Licenses of the Velocity database that the registry
''' names (Velocity\Database ServerName and Database).
''' </summary>
Module Program
    Sub Main()
        Dim frm As New DalbeTia.LicenseDetails
        frm.Init("VelCertCheckService")
        System.Windows.Forms.Application.Run(frm)
    End Sub
End Module
