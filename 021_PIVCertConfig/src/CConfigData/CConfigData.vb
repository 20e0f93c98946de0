' Holds two lazily created, process-wide configuration objects, one for a listener with its card
' readers and one for the certificate-check API, backed by rows of the
' pivcertcheckingserviceconfig table keyed by Application and Property. Each singleton's Instance
' method sets defaults under a lock, then has ConfigRows.LoadInstance run its private
' GetConfigData, which reads the rows for its Application and overwrites matching properties on
' _Instance. Callers change properties on that shared object and call SaveConfigData, which
' replaces every row for the Application inside one SQL transaction. Reader entries go through
' NORNETROReader, whose comma-separated text form is both parsed on load and rebuilt on save.
Imports DalbeTia.Common.Database
Imports DalbeTia.Common.Log

Namespace CConfigData

#Region "Config"
    ''' <summary>
    ''' One card reader entry, stored inside the listener's nornetroReader row as "ip,port,offset".
    ''' </summary>
    Public Class NORNETROReader
        Private _ip As String
        Private _port As String
        Private _timezoneoffset As String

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

        Public Property TimezoneOffset() As String
            Get
                Return _timezoneoffset
            End Get
            Set(ByVal value As String)
                _timezoneoffset = value
            End Set
        End Property

        ''' <summary>
        ''' Leaves all three fields Nothing; GetDBText and GetUIText then concatenate them as empty
        ''' text, since VB string concatenation treats Nothing as "".
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal strInitialization As String)
            Dim strArray() As String
            strArray = strInitialization.Split(","c)

            Me._ip = strArray(0)
            Me._port = strArray(1)
            Me._timezoneoffset = strArray(2)
        End Sub

        ''' <summary>
        ''' Rebuilds exactly the "ip,port,offset" form the string constructor parses, so a reader
        ''' loaded from the database saves back unchanged.
        ''' </summary>
        Public Function GetDBText() As Object
            Return Me._ip + "," + Me._port + "," + Me._timezoneoffset
        End Function

        Public Function GetUIText() As Object
            Return "IP=" + Me._ip + ", Port=" + Me._port + ", TimezoneOffset=" + Me._timezoneoffset
        End Function
    End Class

    ''' <summary>
    ''' Singleton for the listener settings. The constructor is Protected and the class
    ''' NotInheritable, so Instance is the only way to obtain an object, and every caller shares the
    ''' same one, including its NornetroReaders dictionary.
    ''' </summary>
    Public NotInheritable Class NORNETROConfig
        Private Shared _Instance As NORNETROConfig
        Private _enabled As Boolean
        Private _ip As String
        Private _port As String
        Private _ocspPort As String
        ''' <summary>
        ''' Keyed by the reader's IP, the first field of its text form, so at most one reader per IP
        ''' is kept.
        ''' </summary>
        Private _nornetroReaders As Dictionary(Of String, NORNETROReader)

        ''' <summary>
        ''' True when the last load found at least one row for the Application, even if none of
        ''' those rows matched a known property.
        ''' </summary>
        Private _dataloaded As Boolean

        ''' <summary>
        ''' These strings must match the Application and Property values that SaveConfigData writes
        ''' as literals; changing one side alone means saved rows are no longer read back.
        ''' </summary>
        Private Const NORNETRO_LISTENER_CONFIG_NODE As String = "nornetroListener"
        Private Const NORNETRO_LISTENER_ENABLED As String = "enabled"
        Private Const NORNETRO_LISTENER_IP As String = "ip"
        Private Const NORNETRO_LISTENER_PORT As String = "port"
        Private Const NORNETRO_LISTENER_OCSPPORT As String = "ocspPort"
        Private Const NORNETRO_LISTENER_RUUREADER As String = "nornetroReader"

#Region "Properites"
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

        Public Property OCSPPort() As String
            Get
                Return _ocspPort
            End Get
            Set(ByVal value As String)
                _ocspPort = value
            End Set
        End Property

        Public Property NornetroReaders() As Dictionary(Of String, NORNETROReader)
            Get
                Return _nornetroReaders
            End Get
            Set(ByVal value As Dictionary(Of String, NORNETROReader))
                _nornetroReaders = value
            End Set
        End Property

        ''' <summary>
        ''' Lets callers tell a configuration read from the table apart from one that holds only the
        ''' defaults set in Instance.
        ''' </summary>
        Public ReadOnly Property DataLoaded() As Boolean
            Get
                Return _dataloaded
            End Get
        End Property
#End Region

        Protected Sub New()
            ' Prevent direct instantiation.

        End Sub

        ''' <summary>
        ''' Guards the null check and the load in Instance, so two threads calling it together
        ''' cannot both create and load an object.
        ''' </summary>
        Private Shared ReadOnly padlock As New Object()

        ''' <summary>
        ''' Returns the same object on every call after the first successful load; the table is not
        ''' read again, so changes made to rows by other processes are not seen until the process
        ''' restarts.
        ''' </summary>
        Public Shared Function Instance() As NORNETROConfig

            Try
                'Multithreading Support
                SyncLock padlock

                    If _Instance Is Nothing Then

                        'lazy load class when required
                        _Instance = New NORNETROConfig()

                        'Set up defaults if no Settings exist
                        _Instance.Enabled = False
                        _Instance.IP = ""
                        ' Kept as strings, like the values read from the table, so they are stored
                        ' and compared as text and never parsed here.
                        _Instance.Port = "2001"
                        _Instance.OCSPPort = "2002"
                        _Instance.NornetroReaders = New Dictionary(Of String, NORNETROReader)

                        ' This runs only after _Instance is assigned, because GetConfigData writes
                        ' through _Instance rather than Me; the defaults above stay for any
                        ' property that has no row or an empty value. If it throws, _Instance is
                        ' cleared, so the next call creates and loads it again.
                        ConfigRows.LoadInstance(_Instance, AddressOf _Instance.GetConfigData)
                    End If

                    ' Returning inside the SyncLock still releases the lock, since SyncLock exits
                    ' on any way out of its block.
                    Return _Instance
                End SyncLock

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Reads every row for the listener Application and applies each known Property to
        ''' _Instance; unknown property names fall through the Select and are ignored. Rows are
        ''' applied in the order returned, so if a property appears twice the later row wins, except
        ''' for readers, which accumulate.
        ''' </summary>
        Private Sub GetConfigData()
            Try
                ' The NOLOCK table hint makes SQL Server read without shared locks, so a save
                ' still in progress on another connection can be seen half done.
                Dim SQL As String = "SELECT * FROM pivcertcheckingserviceconfig (NOLOCK) WHERE Application='nornetroListener'"

                Using Ops As New SqlServerDatabaseOperation
                    Ops.CommandType = CommandType.Text
                    Ops.CommandText = SQL

                    Using resultTable As DataTable = Ops.ExecuteDataTable()

                        ' Set before the loop, so DataLoaded is True even when every row is
                        ' skipped or has an empty Value.
                        If resultTable.Rows.Count = 0 Then
                            'Lets not bother with the values as nothing was found
                            _dataloaded = False
                        Else
                            _dataloaded = True
                        End If

                        For Each row As DataRow In resultTable.Rows

                            ' The WHERE clause already limits rows to this Application, so this
                            ' check normally never fires; if it did, all rows after it would be
                            ' skipped, not just the one.
                            If row.Item("Application").ToString <> NORNETRO_LISTENER_CONFIG_NODE Then
                                Exit For
                            End If

                            Select Case row.Item("Property").ToString
                                'Add properties here'
                                Case NORNETRO_LISTENER_ENABLED
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        ' The text written by SaveConfigData is Boolean.ToString,
                                        ' "True" or "False", which converts back; other text such
                                        ' as "yes" throws InvalidCastException and the whole load
                                        ' fails.
                                        _Instance.Enabled = CType(row.Item("Value").ToString, Boolean)
                                    End If
                                    Exit Select
                                Case NORNETRO_LISTENER_IP
                                    ' Unlike the other properties, an empty value is applied too,
                                    ' so a saved empty IP loads as "" rather than keeping a
                                    ' default.
                                    _Instance.IP = row.Item("Value").ToString
                                    Exit Select
                                Case NORNETRO_LISTENER_PORT
                                    ' An empty Value keeps the default "2001"; the same rule holds
                                    ' for ocspPort with "2002".
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        _Instance.Port = row.Item("Value").ToString
                                    End If
                                    Exit Select
                                Case NORNETRO_LISTENER_OCSPPORT
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        _Instance.OCSPPort = row.Item("Value").ToString
                                    End If
                                    Exit Select
                                Case NORNETRO_LISTENER_RUUREADER
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        Dim nornetroReaders() As String = row.Item("Value").ToString.Split("|"c)

                                        For Each reader As String In nornetroReaders
                                            ' Segments without a comma are skipped, which also
                                            ' drops the empty segments left by "||" or a leading
                                            ' or trailing "|".
                                            If reader.Contains(",") Then
                                                ' The first entry for an IP wins; later ones with
                                                ' the same IP are logged and skipped.
                                                If _Instance.NornetroReaders.ContainsKey(reader.Split(","c)(0)) Then
                                                    Logger.Instance.WriteLog("Duplicate nornetroReader entry found for IP '" + reader.Split(","c)(0) + "' duplicate entry will not be loaded")
                                                Else
                                                    Dim nornetroReader As New NORNETROReader(reader)
                                                    _Instance.NornetroReaders.Add(reader.Split(","c)(0), nornetroReader)
                                                End If
                                            End If
                                        Next
                                    End If
                                    Exit Select
                            End Select
                        Next
                    End Using
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Writes the values held by _Instance, not by a separate copy, so edits made through
        ''' Instance by any caller are what get saved. Every row for the Application is rewritten,
        ''' including unchanged ones.
        ''' </summary>
        Public Sub SaveConfigData()
            Try
                Dim result As Boolean

                Using Ops As New SqlServerDatabaseOperation

                    Ops.CommandType = CommandType.Text
                    ' All rows for this application are deleted first, then each property is
                    ' inserted, in one transaction. If a step reports failure the method returns at
                    ' once; XACT_ABORT has rolled the transaction back, so the table keeps the rows
                    ' it had before the save.
                    Ops.CommandText = "SET XACT_ABORT ON; BEGIN TRANSACTION"
                    Ops.ExecuteNonQuery()

                    ' Removing the old rows first means properties that no longer have a value,
                    ' such as an emptied reader list, leave no stale row behind.
                    Ops.CommandText = "DELETE FROM pivcertcheckingserviceconfig WHERE Application='nornetroListener'"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error deleting NORNETRO Listener Configuration")
                        Exit Sub
                    End If

                    ' Boolean.ToString gives only "True" or "False", so no quote escaping is
                    ' needed here, unlike the string properties below.
                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'nornetroListener', 'enabled', '" + _Instance.Enabled.ToString() + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving NORNETRO Listener Enabled Configuration")
                        Exit Sub
                    End If

                    ' SqlText doubles single quotes so a value ends inside the SQL literal; e.g.
                    ' "a'b" is written as 'a''b'.
                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'nornetroListener', 'ip', '" + SqlText(_Instance.IP) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving NORNETRO Listener IP Configuration")
                        Exit Sub
                    End If

                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'nornetroListener', 'port', '" + SqlText(_Instance.Port) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving NORNETRO Listener Port Configuration")
                        Exit Sub
                    End If

                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'nornetroListener', 'ocspPort', '" + SqlText(_Instance.OCSPPort) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving NORNETRO Listener OCSPPort Configuration")
                        Exit Sub
                    End If

                    ' Accumulates each reader's "ip,port,offset" text followed by "|"; the order
                    ' is the dictionary's enumeration order, which is the order in which readers
                    ' were added.
                    Dim Value As String = String.Empty

                    For Each kvp As KeyValuePair(Of String, NORNETROReader) In _Instance.NornetroReaders
                        Value += kvp.Value.GetDBText() + "|"
                    Next

                    ' With no readers, no nornetroReader row is written, and the next load leaves
                    ' NornetroReaders empty. Otherwise the trailing '|' is removed: "a,1,0|b,2,0|"
                    ' becomes "a,1,0|b,2,0".
                    If Not String.IsNullOrEmpty(Value) And Value.EndsWith("|") Then

                        Value = Value.Substring(0, Value.Length - 1)

                        Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'nornetroListener', 'nornetroReader', '" + SqlText(Value) + "')"

                        result = Ops.ExecuteNonQuery()

                        If Not result Then
                            Logger.Instance.WriteLog("Error saving NORNETRO Listener NORNETRO Reader Data")
                            Exit Sub
                        End If
                    End If

                    ' Ends the transaction opened at the start; a failure here is only logged, and
                    ' nothing tells the caller the save did not complete.
                    Ops.CommandText = "COMMIT TRANSACTION; SET XACT_ABORT OFF"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error committing NORNETRO Listener Configuration")
                    End If

                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing unchanged; concatenated into the INSERT text that becomes an empty
        ''' value, since VB concatenation treats Nothing as "".
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then
                Return value
            End If
            Return value.Replace("'", "''")
        End Function
    End Class

    ''' <summary>
    ''' Singleton for the certificate-check API settings, built and loaded like NORNETROConfig but
    ''' reading and writing the certCheckApi Application. Both enum properties are stored as their
    ''' integer values, and the timeout is kept as text.
    ''' </summary>
    Public NotInheritable Class APIConfig
        Private Shared _Instance As APIConfig
        Private _apitype As enCertCheckAPI
        Private _certchecktype As enCertCheckType
        Private _license As String
        Private _evsatorOcspUrl As String
        Private _evsatorScvpUrl As String
        ''' <summary>
        ''' Held as text but read back through an Int32 conversion, so it must be stored as a whole
        ''' number.
        ''' </summary>
        Private _timeout As String

        Private _dataloaded As Boolean

        Private Const CERT_CHECK_API_NODE As String = "certCheckApi"
        ''' <summary>
        ''' Shares its text with the Application name in CERT_CHECK_API_NODE; there is no clash,
        ''' because that one is compared with the Application column and this one with the Property
        ''' column.
        ''' </summary>
        Private Const CERT_CHECK_API_TYPE As String = "certCheckApi"
        Private Const CERT_CHECK_API_LICENSE As String = "evsatorLicense"
        Private Const CERT_CHECK_API_CERTCHECKTYPE As String = "certCheckType"
        Private Const CERT_CHECK_API_SCVPURL As String = "evsatorScvpUrl"
        Private Const CERT_CHECK_API_OCSPURLS As String = "evsatorOcspUrls"
        Private Const CERT_CHECK_API_TIMEOUT As String = "certCheckTimeout"

#Region "Properites"
        Public Property ApiType() As enCertCheckAPI
            Get
                Return _apitype
            End Get
            Set(ByVal value As enCertCheckAPI)
                _apitype = value
            End Set
        End Property

        Public Property License() As String
            Get
                Return _license
            End Get
            Set(ByVal value As String)
                _license = value
            End Set
        End Property

        Public Property CertCheckType() As enCertCheckType
            Get
                Return _certchecktype
            End Get
            Set(ByVal value As enCertCheckType)
                _certchecktype = value
            End Set
        End Property

        Public Property EvsatorOcspUrls() As String
            Get
                Return _evsatorOcspUrl
            End Get
            Set(ByVal value As String)
                _evsatorOcspUrl = value
            End Set
        End Property

        Public Property EvsatorScvpUrl() As String
            Get
                Return _evsatorScvpUrl
            End Get
            Set(ByVal value As String)
                _evsatorScvpUrl = value
            End Set
        End Property

        Public Property TimeOut() As String
            Get
                Return _timeout
            End Get
            Set(ByVal value As String)
                _timeout = value
            End Set
        End Property

        Public ReadOnly Property DataLoaded() As Boolean
            Get
                Return _dataloaded
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Only code inside this NotInheritable class can call this, so Instance is the single
        ''' source of objects.
        ''' </summary>
        Protected Sub New()
            ' Prevent direct instantiation.

        End Sub

        Private Shared ReadOnly padlock As New Object()

        Public Shared Function Instance() As APIConfig

            Try
                'Multithreading Support
                SyncLock padlock

                    If _Instance Is Nothing Then

                        'lazy load class when required
                        _Instance = New APIConfig()

                        'Set up defaults if no Settings exist
                        _Instance.ApiType = enCertCheckAPI.Corestreet
                        _Instance.CertCheckType = enCertCheckType.SCVP
                        _Instance.License = ""
                        _Instance.EvsatorOcspUrls = ""
                        _Instance.EvsatorScvpUrl = ""
                        ' The default is text, matching what GetConfigData stores after converting
                        ' a row value to Int32 and back.
                        _Instance.TimeOut = "30"

                        ' Runs only after _Instance is assigned and the defaults are set, because
                        ' GetConfigData writes through _Instance; missing or empty rows keep those
                        ' defaults. If it throws, _Instance is cleared, so the next call creates
                        ' and loads it again.
                        ConfigRows.LoadInstance(_Instance, AddressOf _Instance.GetConfigData)
                    End If

                    Return _Instance
                End SyncLock

            Catch ex As Exception
                Throw ex
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Reads every certCheckApi row and applies known properties to _Instance, skipping empty
        ''' values so the defaults from Instance remain. A value that fails conversion throws and
        ''' aborts the load.
        ''' </summary>
        Private Sub GetConfigData()
            Dim SQL As String = "SELECT * FROM pivcertcheckingserviceconfig (NOLOCK) WHERE Application='certCheckApi'"

            Try
                Using Ops As New SqlServerDatabaseOperation
                    Ops.CommandType = CommandType.Text
                    Ops.CommandText = SQL

                    Using resultTable As DataTable = Ops.ExecuteDataTable()

                        If resultTable.Rows.Count = 0 Then
                            'Lets not bother with the values as nothing was found
                            _dataloaded = False
                        Else
                            _dataloaded = True
                        End If

                        For Each row As DataRow In resultTable.Rows

                            ' The query already filters on this Application, so this exit is not
                            ' reached for rows it returns; if it were, the remaining rows would be
                            ' skipped too.
                            If row.Item("Application").ToString <> CERT_CHECK_API_NODE Then
                                Exit For
                            End If

                            Select Case row.Item("Property").ToString
                                'Add properties here'
                                Case CERT_CHECK_API_TYPE
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        ' SaveConfigData writes the enum as its integer text, e.g.
                                        ' "1", and this converts that value back to the enum; the
                                        ' same round trip applies to CertCheckType.
                                        _Instance.ApiType = CType(row.Item("Value"), enCertCheckAPI)
                                    End If
                                    Exit Select
                                Case CERT_CHECK_API_CERTCHECKTYPE
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        _Instance.CertCheckType = CType(row.Item("Value"), enCertCheckType)
                                    End If
                                    Exit Select
                                Case CERT_CHECK_API_LICENSE
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        _Instance.License = row.Item("Value").ToString
                                    End If
                                    Exit Select
                                Case CERT_CHECK_API_SCVPURL
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        _Instance.EvsatorScvpUrl = row.Item("Value").ToString
                                    End If
                                    Exit Select
                                Case CERT_CHECK_API_OCSPURLS
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        _Instance.EvsatorOcspUrls = row.Item("Value").ToString
                                    End If
                                    Exit Select
                                Case CERT_CHECK_API_TIMEOUT
                                    If Not String.IsNullOrEmpty(row.Item("Value").ToString) Then
                                        ' Converting through Int32 normalises the text, so "030"
                                        ' loads as "30"; non-numeric text throws
                                        ' InvalidCastException and the load fails.
                                        _Instance.TimeOut = CStr(CType(row.Item("Value"), Int32))
                                    End If
                                    Exit Select
                            End Select
                        Next
                    End Using
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Saves the values of the shared _Instance, replacing all rows for certCheckApi, with the
        ''' same delete-then-insert order and early return on a failed step as the listener's save.
        ''' </summary>
        Public Sub SaveConfigData()
            Try
                Dim result As Boolean

                Using Ops As New SqlServerDatabaseOperation

                    Ops.CommandType = CommandType.Text
                    ' All certCheckApi rows are deleted before the inserts, in one transaction.
                    ' Returning at the first failed step leaves the rows stored before the save,
                    ' because XACT_ABORT has rolled the transaction back.
                    Ops.CommandText = "SET XACT_ABORT ON; BEGIN TRANSACTION"
                    Ops.ExecuteNonQuery()

                    Ops.CommandText = "DELETE FROM pivcertcheckingserviceconfig WHERE Application='certCheckApi'"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error deleting Cert Check API Configuration")
                        Exit Sub
                    End If

                    ' Stored as the enum's integer value rather than its name, matching the
                    ' conversion in GetConfigData; reordering or renumbering the enum members
                    ' would change what saved rows mean.
                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'certCheckApi', 'certCheckApi', '" + CStr(CType(_Instance.ApiType, Int32)) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving Cert Check API Type Configuration")
                        Exit Sub
                    End If

                    ' Unlike the load, which keeps defaults for empty values, empty strings are
                    ' saved as-is; on the next load they are skipped, so the defaults set in
                    ' Instance still apply.
                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'certCheckApi', 'evsatorLicense', '" + SqlText(_Instance.License) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving Cert Check API License Configuration")
                        Exit Sub
                    End If

                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'certCheckApi', 'certCheckType', '" + CStr(CType(_Instance.CertCheckType, Int32)) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving Cert Check API CertCheckType Configuration")
                        Exit Sub
                    End If

                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'certCheckApi', 'evsatorScvpUrl', '" + SqlText(_Instance.EvsatorScvpUrl) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving Cert Check API SCVP URL Configuration")
                        Exit Sub
                    End If

                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'certCheckApi', 'evsatorOcspUrls', '" + SqlText(_Instance.EvsatorOcspUrls) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving Cert Check API SCVP URL Configuration")
                        Exit Sub
                    End If

                    ' The timeout text is escaped like any other string even though the load
                    ' expects a number; a value that is not a whole number saves without error but
                    ' makes the next load throw.
                    Ops.CommandText = "INSERT INTO pivcertcheckingserviceconfig (Application, Property, Value) Values( 'certCheckApi', 'certCheckTimeout', '" + SqlText(_Instance.TimeOut) + "')"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error saving Cert Check API CertCheck Timeout Configuration")
                        Exit Sub
                    End If

                    ' Commits the delete and all inserts together; a failure is logged without any
                    ' indication to the caller.
                    Ops.CommandText = "COMMIT TRANSACTION; SET XACT_ABORT OFF"

                    result = Ops.ExecuteNonQuery()

                    If Not result Then
                        Logger.Instance.WriteLog("Error committing Cert Check API Configuration")
                    End If
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Same quote doubling as in NORNETROConfig: "a'b" becomes "a''b", and Nothing is passed
        ''' through and ends up as an empty value in the statement.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then
                Return value
            End If
            Return value.Replace("'", "''")
        End Function
    End Class
#End Region

End Namespace
