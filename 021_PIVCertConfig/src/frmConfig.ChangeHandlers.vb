' Keeps the form's settings groups in step with its controls: each listener or scheduler checkbox
' enables the groups that belong to it, the certificate-check combo chooses between the SCVP URL
' box and the OCSP URL list, and the log-level combo writes its index into the shared
' m_oFICAMOption. A helper finds the host's first IPv4 address.
Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the first IPv4 address for the local host name, or an empty string if there is none
    ''' or the lookup fails; errors are shown and logged, not thrown.
    ''' </summary>
    Private Function LocalIPAddress() As String
        Dim IPHost As System.Net.IPHostEntry
        Dim sRet As String = ""

        Try
            IPHost = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())

            For Each address As System.Net.IPAddress In IPHost.AddressList
                If address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    sRet = address.ToString
                    Exit For
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            DalbeTia.Common.Log.Logger.Instance.WriteException(ex)
        End Try

        Return sRet

    End Function


    Private Sub chkBraveVan_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBraveVan.CheckedChanged
        grpDalrivexSettings.Enabled = chkBraveVan.Checked
    End Sub


    Private Sub chkCertScheduler_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCertScheduler.CheckedChanged
        grpCertCheckSettings.Enabled = chkCertScheduler.Checked
    End Sub


    Private Sub chkEnrollmentListener_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnrollmentListener.CheckedChanged
        grpNetwork.Enabled = chkEnrollmentListener.Checked
        grpUserEnroll.Enabled = chkEnrollmentListener.Checked
        grpPAM.Enabled = chkEnrollmentListener.Checked
        grpFASCN.Enabled = chkEnrollmentListener.Checked
    End Sub


    Private Sub chkTouchSecureListener_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTouchSecureListener.CheckedChanged
        grpTouchSecure.Enabled = chkTouchSecureListener.Checked
    End Sub


    Private Sub cmbCertCheckType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCertCheckType.SelectedIndexChanged
        ' Math.Abs(index - 1) <> 0 means index <> 1, so index 0 enables only the OCSP list, 1 only
        ' the SCVP box, and 2 or more both.
        txtScvpUrl.Enabled = (cmbCertCheckType.SelectedIndex <> 0)
        lstOcspUrls.Enabled = (Math.Abs(cmbCertCheckType.SelectedIndex - 1) <> 0)
    End Sub


    Private Sub cmbLogLevel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbLogLevel.SelectedIndexChanged
        ' The log level is stored as the raw item index, so item order sets the level.
        m_oFICAMOption.LogLevel = cmbLogLevel.SelectedIndex
    End Sub

End Class
