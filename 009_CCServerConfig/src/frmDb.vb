Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Creates or checks the NORNETROListener database named by the NORNETRO listener's connection
''' string, on the server that string names, with the tables of NORNETROListener.sql beside the
''' program.
''' </summary>
Public Class frmDb
    Inherits Form

    Public Const SCRIPT_FILE As String = "NORNETROListener.sql"

    Private m_objDb As CDb
    Private m_strListenerConnString As String = ""
    Private m_fDisableNornetroDb As Boolean
    Friend ReadOnly txtStatus As New TextBox With {.Name = "txtStatus", .Left = 12, .Top = 12, .Width = 460, .Height = 150, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Friend ReadOnly btnInstall As New Button With {.Name = "btnInstall", .Text = "&Install / Check", .Left = 260, .Top = 172, .Width = 120}
    Private ReadOnly btnClose As New Button With {.Text = "&Close", .Left = 392, .Top = 172, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "NORNETROListener Database"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(484, 206)
        AddHandler btnInstall.Click, Sub() InstallDatabase()
        Controls.AddRange(New Control() {txtStatus, btnInstall, btnClose})
        CancelButton = btnClose
    End Sub

    Public Sub InitForDialog(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRole As String, ByVal strAppRolePassword As String,
                             ByVal strNornetroListenerConnString As String, ByVal bDisableNornetroDb As Boolean)
        m_objDb = New CDb(strAppRole, strAppRolePassword, strDatabase, strSqlServer)
        m_strListenerConnString = strNornetroListenerConnString
        m_fDisableNornetroDb = bDisableNornetroDb
        If bDisableNornetroDb Then
            txtStatus.Text = "The NORNETRO listener database is disabled (disableNornetroDb); there is nothing to install."
            btnInstall.Enabled = False
        Else
            txtStatus.Text = "Velocity: " & strSqlServer & ", " & strDatabase & vbCrLf & "NORNETROListener: " & strNornetroListenerConnString
        End If
    End Sub

    ''' <summary>
    ''' Creates the database and its tables when sys.databases lacks it; otherwise reports which of
    ''' the script's tables it holds. Returns False with strMessage naming the step that failed.
    ''' </summary>
    Public Function InstallDatabase(ByRef strMessage As String) As Boolean
        Dim csb As New SqlConnectionStringBuilder(m_strListenerConnString)
        Dim strServer As String = csb.DataSource
        Dim strDbName As String = csb.InitialCatalog
        Dim strError As String = ""
        Dim fExists As Boolean
        If Not m_objDb.CheckIfNornetroListenerDatabaseExists(strServer, strDbName, fExists, strError) Then
            strMessage = "Unable to check for database '" & strDbName & "': " & strError
            Return False
        End If

        Dim strScript As String = File.ReadAllText(AppPath() & SCRIPT_FILE)
        If fExists Then
            strMessage = "The database '" & strDbName & "' already exists on '" & strServer & "'."
        Else
            csb.InitialCatalog = ""
            If Not m_objDb.ExecDbScript("CREATE DATABASE [" & Replace(strDbName, "]", "]]") & "]", True, strError, csb.ConnectionString) OrElse
               Not m_objDb.ExecDbScript(strScript, True, strError, m_strListenerConnString) Then
                strMessage = "Unable to create database '" & strDbName & "': " & strError
                Return False
            End If
            strMessage = "The database '" & strDbName & "' was created on '" & strServer & "'."
        End If

        For Each m As Match In Regex.Matches(strScript, "CREATE\s+TABLE\s+\[?(\w+)", RegexOptions.IgnoreCase)
            If Not m_objDb.CheckIfTableExists(m.Groups(1).Value, True, fExists, strError, m_strListenerConnString, strDbName) Then
                strMessage &= vbCrLf & "Unable to check table " & m.Groups(1).Value & ": " & strError
                Return False
            End If
            strMessage &= vbCrLf & "Table " & m.Groups(1).Value & If(fExists, ": present", ": MISSING")
        Next
        Return True
    End Function

    Private Sub InstallDatabase()
        Dim strMessage As String = ""
        Me.Cursor = Cursors.WaitCursor
        Dim fOk As Boolean = InstallDatabase(strMessage)
        Me.Cursor = Cursors.Default
        txtStatus.Text = strMessage
        If Not fOk Then ShowError(strMessage, "DB Error")
    End Sub
End Class
