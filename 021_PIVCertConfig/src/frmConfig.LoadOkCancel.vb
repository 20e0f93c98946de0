' Edits the application's configuration in a tabbed dialog. The constructor fetches each
' configuration object through its Instance() accessor and keeps it in a form field. Load copies
' those objects into the controls, and OK validates the controls before writing each section back.
' Cancel closes without writing anything.
Option Strict On
Option Explicit On
Imports DalbeTia.Common
Imports DalbeTia.Common.Utility.ValidatorFactory


Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs after the constructor, so the Show routines read the config fields set there; detailed
    ''' logging status is cached last.
    ''' </summary>
    Private Sub frmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ShowGeneralConfig()
        ShowNORNETROConfigData()
        ShowDalriVexConfigData()
        ShowSchedulerConfigData()
        ShowEnrollmentConfigData()
        ShowTouchSecureConfigData()
        ShowFICAMOptionsData()
        m_bDetailedLoggingEnabled = MyFunctions.IsDetailedLoggingEnabled()
    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Try
            ' Any exception here is shown and logged but not rethrown, so the form is still
            ' created.
            m_oNORNETROConfig = CConfigData.NORNETROConfig.Instance()
            m_oAPIConfig = CConfigData.APIConfig.Instance()
            m_oDalriVexConfig = CConfigData.DalriVexConfig.Instance()
            m_oEnrollmentConfig = CConfigData.EnrollmentConfig.Instance()
            m_oSchedulerConfig = CConfigData.CertSchedulerConfig.Instance()
            m_oTouchSecureConfig = CConfigData.TouchSecureConfig.Instance()
            m_oFICAMOption = CConfigData.FRTCValidationOptions.Instance()
            'Hide Connection tab page (not used currently)
            tbMain.TabPages.Item(1).Hide()
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
            Log.Logger.Instance.WriteException(ex)
        End Try

    End Sub

    Dim m_colControls As New Collection
    Dim m_colControlInfo As New Collection


    Private Sub cmbCertApi_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCertApi.SelectedIndexChanged
        ' Index 0 disables the group; every other selection enables it.
        If (cmbCertApi.SelectedIndex = 0) Then
            grpEvsatorApi.Enabled = False
        Else
            grpEvsatorApi.Enabled = True
        End If

    End Sub




    Private Sub lstOcspUrls_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstOcspUrls.SelectedIndexChanged

        CheckOcspButtonEnabled()

    End Sub


    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim strErrors As String = Nothing

        Try
            ' CheckConfigData fills strErrors; when validation fails the form stays open for
            ' correction and nothing is saved.
            If Not CheckConfigData(strErrors) Then
                MyFunctions.ShowInfo(strErrors, "Data Invalid")
            Else

                SaveNORNETROConfigData()
                SaveAPIConfigData()
                SaveDalriVexConfigData()
                SaveSchedulerConfigData()
                SaveEnrollmentListenerConfigData()
                SaveTouchSecureConfigData()
                SaveFICAMOptions()
                ' Reached only if every save returns normally; an exception midway leaves earlier
                ' sections saved and the dialog open.
                Me.Close()

            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
            Log.Logger.Instance.WriteException(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Closes without writing any edited values.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub


End Class
