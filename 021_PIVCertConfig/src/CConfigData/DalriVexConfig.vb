' Keeps the listener settings (enabled flag, IP, port, certificate-check port) in one shared
' object and moves them to and from the pivcertcheckingserviceconfig table. Instance creates the
' object under a lock, fills in defaults, then hands it to ConfigRows.LoadInstance together with
' GetConfigData, which reads the 'braveVan' rows and overwrites only the values it finds. Callers
' change the properties on that object, then call SaveConfigData, which replaces the stored rows
' with the current values inside one transaction. DataLoaded reports whether the last read found
' any rows at all.
Imports DalbeTia.Common.Log
Imports DalbeTia.Common.Database
Imports System.Data.SqlClient

Namespace CConfigData
    ''' <summary>
    ''' Holds the listener settings as a single shared instance: defaults are set first, then
    ''' overwritten by any stored rows for the 'braveVan' application.
    ''' </summary>
    Public NotInheritable Class DalriVexConfig

#Region " Class data "

        ''' <summary>
        ''' Set once inside Instance; GetConfigData and SaveConfigData read and write the settings
        ''' through this field rather than through Me.
        ''' </summary>
        Private Shared _Instance As DalriVexConfig

        Private _enabled As Boolean
        Private _ip As String
        ''' <summary>
        ''' Ports are kept as text, exactly as read from the table and written back, and are not
        ''' checked as numbers here.
        ''' </summary>
        Private _port As String
        Private _certcheckPort As String

        '//Keep track if the data has been loaded
        Private _dataloaded As Boolean

#Region " Constant Settings "

        ''' <summary>
        ''' These names must match the Application and Property values that SaveConfigData writes,
        ''' which it spells out as literals in its INSERT statements.
        ''' </summary>
        Private Const BRAVEVAN_CONFIG_NODE As String = "braveVan"
        Private Const BRAVEVAN_ENABLED As String = "enabled"
        Private Const BRAVEVAN_IP As String = "ip"
        Private Const BRAVEVAN_PORT As String = "port"
        Private Const BRAVEVAN_CERTCHECKPPORT As String = "certCheckPort"

#End Region


#End Region

#Region " Properties "

        Public Property Enabled() As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        Public Property IP() As String
            Get
                Return _ip
            End Get
            Set(ByVal value As String)
                _ip = value
            End Set
        End Property

        Public Property Port() As String
            Get
                Return _port
            End Get
            Set(ByVal value As String)
                _port = value
            End Set
        End Property

        Public Property CertCheckPort() As String
            Get
                Return _certcheckPort
            End Get
            Set(ByVal value As String)
                _certcheckPort = value
            End Set
        End Property

        ''' <summary>
        ''' True only when the last GetConfigData read returned at least one row, even if none of
        ''' them named a known property; False before any read.
        ''' </summary>
        Public ReadOnly Property DataLoaded() As Boolean
            Get
                Return _dataloaded
            End Get
        End Property

#End Region

#Region " Methods "

        '// Thread safety data
#Region " Singleton Implementation and thread safety "

        '//We keep a synclock object
        Private Shared ReadOnly padlock As New Object

        '//Since I will need control over the creation of the instance
        '//I will mask the constructor as Protected (To allow inheritance)
        Protected Sub New()
        End Sub

        Public Shared Function Instance() As DalriVexConfig
            Try
                ' Creation and loading both happen inside the lock, so concurrent first callers
                ' wait and the table is read once per process; a load that throws clears
                ' _Instance, so the next call reads it again.
                SyncLock (padlock)
                    '//If we never created an instance
                    If _Instance Is Nothing Then

                        '//Create a new instance
                        _Instance = New DalriVexConfig

                        ' Defaults are set before loading so any property with no stored row keeps
                        ' them, as do enabled and both ports when their stored value is empty:
                        ' with no 'port' row, Port stays "9006".
                        _Instance.Enabled = False
                        _Instance.IP = ""
                        _Instance.Port = "9006"
                        _Instance.CertCheckPort = "6041"

                        '//Load the data
                        ConfigRows.LoadInstance(_Instance, AddressOf _Instance.GetConfigData)
                    End If
                    Return _Instance
                End SyncLock

            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region


        Private Sub GetConfigData()
            Try
                ' The WHERE clause already limits rows to 'braveVan'; NOLOCK lets the read go
                ' ahead without waiting on locks held by a save in progress.
                Dim sqlSELECT As String = "SELECT * FROM pivcertcheckingserviceconfig (NOLOCK) WHERE Application='braveVan'"
                Using dbOp As New DalbeTia.Common.Database.SqlServerDatabaseOperation

                    dbOp.CommandType = CommandType.Text
                    dbOp.CommandText = sqlSELECT

                    Using dt As DataTable = dbOp.ExecuteDataTable()
                        '//keep track if the database read a configuration
                        If dt.Rows.Count = 0 Then
                            _dataloaded = False
                        Else
                            _dataloaded = True
                        End If

                        For Each oRow As DataRow In dt.Rows
                            ' A row whose Application differs ends the loop and leaves the
                            ' remaining rows unread, while rows with an unknown Property name are
                            ' simply skipped by the Select Case.
                            If oRow("Application").ToString() <> BRAVEVAN_CONFIG_NODE Then Exit For
                            Select Case oRow("Property").ToString()
                                Case BRAVEVAN_ENABLED
                                    ' CBool parses the stored text: "True" or "False", as written
                                    ' by SaveConfigData, both work, and text it cannot convert
                                    ' throws, which reaches the caller through the rethrow below.
                                    If Not String.IsNullOrEmpty(oRow("Value").ToString()) Then _Instance.Enabled = CBool(oRow("Value").ToString())
                                Case BRAVEVAN_IP
                                    ' Unlike the other properties, IP takes the stored value even
                                    ' when it is empty.
                                    _Instance.IP = oRow("Value").ToString()
                                Case BRAVEVAN_PORT
                                    If Not String.IsNullOrEmpty(oRow("Value").ToString()) Then _Instance.Port = oRow("Value").ToString()
                                Case BRAVEVAN_CERTCHECKPPORT
                                    If Not String.IsNullOrEmpty(oRow("Value").ToString()) Then _Instance.CertCheckPort = oRow("Value").ToString()
                            End Select
                        Next
                    End Using
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Writes the shared instance's current values as four rows, one per property, replacing
        ''' whatever rows 'braveVan' had. The same dbOp runs every statement, from BEGIN TRANSACTION
        ''' through COMMIT.
        ''' </summary>
        Public Sub SaveConfigData()
            Dim resul As Boolean

            Try
                Using dbOp As New DalbeTia.Common.Database.SqlServerDatabaseOperation

                    '// Delete current Dalrivex configuration 
                    dbOp.CommandType = CommandType.Text
                    ' Rows are deleted before the inserts, in one transaction. If a later step fails,
                    ' XACT_ABORT rolls it back, so the rows stored before the save stay.
                    dbOp.CommandText = "SET XACT_ABORT ON; BEGIN TRANSACTION"
                    dbOp.ExecuteNonQuery()

                    dbOp.CommandText = "DELETE FROM pivcertcheckingserviceconfig WHERE Application='braveVan'"

                    ' Each result is held as a Boolean, and a False result logs a message and
                    ' leaves the sub at once, so no later statement, the COMMIT included, runs.
                    resul = dbOp.ExecuteNonQuery()
                    If Not resul Then
                        DalbeTia.Common.Log.Logger.Instance.WriteLog("Error deleting BraveVan Configuration")
                        Exit Sub
                    End If

                    '// Save DalriVex enabled
                    dbOp.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'braveVan', 'enabled', '" & _Instance.Enabled.ToString & "')"
                    resul = dbOp.ExecuteNonQuery()
                    If Not resul Then
                        DalbeTia.Common.Log.Logger.Instance.WriteLog("Error saving BraveVan 'Enabled' Configuration")
                        Exit Sub
                    End If

                    ' Replace doubles each single quote so the value stays inside its SQL literal:
                    ' an IP of a'b is sent as 'a''b'.
                    dbOp.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'braveVan', 'ip', '" & Replace(_Instance.IP, "'", "''") & "')"
                    resul = dbOp.ExecuteNonQuery()
                    If Not resul Then
                        DalbeTia.Common.Log.Logger.Instance.WriteLog("Error saving BraveVan IP Configuration")
                        Exit Sub
                    End If

                    dbOp.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'braveVan', 'port', '" & Replace(_Instance.Port, "'", "''") & "')"
                    resul = dbOp.ExecuteNonQuery()
                    If Not resul Then
                        DalbeTia.Common.Log.Logger.Instance.WriteLog("Error saving BraveVan Port Configuration")
                        Exit Sub
                    End If

                    dbOp.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'braveVan', 'certCheckPort', '" & Replace(_Instance.CertCheckPort, "'", "''") & "')"
                    resul = dbOp.ExecuteNonQuery()
                    If Not resul Then
                        DalbeTia.Common.Log.Logger.Instance.WriteLog("Error saving BraveVan CertCheck Port Configuration")
                        Exit Sub
                    End If

                    ' Reached only when the delete and all four inserts returned True; XACT_ABORT
                    ' is switched back off in the same batch.
                    dbOp.CommandText = "COMMIT TRANSACTION; SET XACT_ABORT OFF"
                    resul = dbOp.ExecuteNonQuery()
                    If Not resul Then
                        DalbeTia.Common.Log.Logger.Instance.WriteLog("Error committing BraveVan Configuration")
                    End If

                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

#End Region

    End Class
End Namespace
