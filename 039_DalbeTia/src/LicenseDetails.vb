' Shows one component's license in a read-only two-column grid, one label/value pair per row, with
' a title above it. Init must be called before the form loads, because the Load handler passes the
' stored component to VelocityLicenseManager.GetLicenseDetails. Each optional row (the
' deactivation key and every license parameter) goes through ExpandGrid, which grows the grid and
' the form and moves the OK button down. If no license comes back, the grid stays empty.
Imports DalbeTia.Licensing

Public Class LicenseDetails


    ''' <summary>
    ''' Parameter values equal to this exact string are shown as "Unlimited". The match is on the
    ''' text, so "0999999999" would be shown as it is.
    ''' </summary>
    Const UNLIMITED_NUMERIC_VALUE = "999999999"
    Private component As String

    ''' <summary>
    ''' Stores the component key that the Load handler will look up. Call it before Show or
    ''' ShowDialog, or the lookup gets Nothing.
    ''' </summary>
    Public Sub Init(ByVal component As String)
        Me.component = component
    End Sub

    Private Sub LicenseDetails_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim licenseMgr As New VelocityLicenseManager
        Dim currentLicense As License = licenseMgr.GetLicenseDetails(component)

        ' Rows are cleared and the user edits are turned off, so the grid only ever holds the rows
        ' built below, in this order.
        LicenseDetailGrid.Rows.Clear()

        LicenseDetailGrid.AllowUserToAddRows = False
        LicenseDetailGrid.AllowUserToResizeColumns = False
        LicenseDetailGrid.AllowUserToDeleteRows = False
        LicenseDetailGrid.AllowUserToResizeRows = False

        Dim idx As Integer

        If currentLicense IsNot Nothing Then

            Label2.Text = currentLicense.GetComponent() & " - " & currentLicense.GetDescription()

            idx = LicenseDetailGrid.Rows.Add()
            LicenseDetailGrid.Rows(idx).Cells(0).Value = "License"
            LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetComponent()

            idx = LicenseDetailGrid.Rows.Add()
            LicenseDetailGrid.Rows(idx).Cells(0).Value = "Name"
            LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetName()

            idx = LicenseDetailGrid.Rows.Add()
            LicenseDetailGrid.Rows(idx).Cells(0).Value = "Description"
            LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetDescription()

            idx = LicenseDetailGrid.Rows.Add()
            LicenseDetailGrid.Rows(idx).Cells(0).Value = "SEN"
            LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetSEN()

            idx = LicenseDetailGrid.Rows.Add()
            LicenseDetailGrid.Rows(idx).Cells(0).Value = "Status"
            LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetStatusString()

            ' The deactivation-key row is added only for deactivated licenses, so the form grows
            ' by one row to make room for it.
            If currentLicense.IsDeactivated() Then
                ExpandGrid()
                idx = LicenseDetailGrid.Rows.Add()
                LicenseDetailGrid.Rows(idx).Cells(0).Value = "Deactivation Key"
                LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetDeactivationKey()
            End If

            idx = LicenseDetailGrid.Rows.Add()
            LicenseDetailGrid.Rows(idx).Cells(0).Value = "Date Purchased"
            ' The Date is compared with the string literal after it is converted to a Date. A
            ' purchase date that was never set stays at Date.MinValue, which is earlier, so the
            ' row shows "N/A" instead of that date.
            If (currentLicense.GetPurchaseDate() < "1/1/2005") Then
                LicenseDetailGrid.Rows(idx).Cells(1).Value = "N/A"
            Else
                LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetPurchaseDate().ToString("d")
            End If

            idx = LicenseDetailGrid.Rows.Add()
            LicenseDetailGrid.Rows(idx).Cells(0).Value = "Expiration Date"
            LicenseDetailGrid.Rows(idx).Cells(1).Value = currentLicense.GetExpirationDate().ToString("d")

            Dim displayValue As String
            For Each param As LicenseParam In currentLicense.GetLicenseParams()

                idx = LicenseDetailGrid.Rows.Add()
                LicenseDetailGrid.Rows(idx).Cells(0).Value = param.GetDisplayName()
                displayValue = String.Empty
                If param.GetParamType() = ParamType.TYPE_BOOLEAN Then
                    ' Boolean
                    Dim bval As Boolean = Boolean.Parse(param.GetValue())
                    If (bval) Then
                        displayValue = "Yes"
                    Else
                        displayValue = "No"
                    End If

                Else
                    ' Must be an int
                    If (UNLIMITED_NUMERIC_VALUE = param.GetValue()) Then
                        displayValue = "Unlimited"
                    Else
                        displayValue = param.GetValue()
                    End If

                End If

                LicenseDetailGrid.Rows(idx).Cells(1).Value = displayValue
                ' Each parameter adds a row that the grid's starting size does not cover, so the
                ' grid is grown once for every one of them.
                ExpandGrid()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Makes room for one more row by adding the height of the first row to the grid and the form,
    ''' and moving OK down by the same amount. It relies on row 0 existing, which holds because
    ''' every caller runs after rows are added.
    ''' </summary>
    Private Sub ExpandGrid()
        Dim rowHeight As Integer = LicenseDetailGrid.Rows(0).Height
        LicenseDetailGrid.Height = LicenseDetailGrid.Height + rowHeight
        Me.Height = Me.Height + rowHeight
        OK.Top = OK.Top + rowHeight
    End Sub

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        Me.Close()
    End Sub
End Class
