' Loads reader message records and thread log text for a date range from a database whose name and
' connection string each instance holds. GetOcspMessageData first finds the reader transaction ids
' whose messages fall in the range, then runs one more query per id and builds a
' CReaderTransaction holding a CReaderMessage for each message row. GetReaderLog and GetOcspLog
' each read one log table and join its messages line by line. Every method routes queries and
' column reads through MyData. Exceptions from the query calls are caught and reported through a
' ByRef error string and a False return.
Imports System.Text

''' <summary>
''' Both fields are set only by the constructor, and every query in the class uses them to qualify
''' table names and to connect.
''' </summary>
Public Class CDb
    Private m_strDbName As String = ""
    Private m_strConnString As String = ""

    Public Sub New(ByVal strDbName As String, ByVal strConnString As String)
        m_strDbName = strDbName
        m_strConnString = strConnString
    End Sub

    ''' <summary>
    ''' Groups the messages that share one reader transaction id; m_arrMessages stays Nothing until
    ''' the first AddMessage call, so callers must check for Nothing before reading Length.
    ''' </summary>
    Class CReaderTransaction
        Public m_lngReaderTransactionId As Long
        Public m_arrMessages As CReaderMessage() = Nothing

        Public Sub New(ByVal lngReaderTransactionId As Long)
            m_lngReaderTransactionId = lngReaderTransactionId
        End Sub

        Public Sub AddMessage(ByVal objMsg As CReaderMessage)
            ' TypeOf on Nothing is False, so a Nothing message is silently ignored rather than
            ' stored.
            If Not TypeOf objMsg Is CReaderMessage Then Exit Sub

            Dim lngSize As Long = 0
            If Not m_arrMessages Is Nothing Then lngSize = m_arrMessages.Length
            ' The array grows by exactly one slot per call: with two messages held, lngSize is 2,
            ' ReDim Preserve (2) gives indices 0 to 2, and the new message lands at index 2. Each
            ' call copies the whole array.
            ReDim Preserve m_arrMessages(lngSize)
            m_arrMessages(lngSize) = objMsg
        End Sub
    End Class

    ''' <summary>
    ''' Plain holder for one row of the Messages table; the constructor copies every column value
    ''' into a public field without checking it.
    ''' </summary>
    Class CReaderMessage
        Public m_lngMessageId As Long
        Public m_lngReaderTransactionId As Long

        Public m_strDateTime As String = ""
        Public m_strReaderIP As String = ""
        Public m_lngReaderPort As Long = 0
        Public m_bRequest As Byte() = Nothing
        Public m_lngMessageNumber As Long = 0
        Public m_docParsedData As Xml.XmlDocument = Nothing
        Public m_strResponseDescription As String = ""
        Public m_bResponse As Byte() = Nothing

        Public m_strCertName As String = ""
        Public m_strCertMsg As String = ""
        Public m_strCertMsgType As String = ""

        Public m_strMessageError As String = ""

        Public Sub New( _
            ByVal lngMessageId As Long, _
            ByVal lngReaderTransactionId As Long, _
            ByVal strDateTime As String, _
            ByVal strReaderIP As String, _
            ByVal lngReaderPort As Long, _
            ByVal bRequest As Byte(), _
            ByVal lngMessageNumber As Long, _
            ByVal docParsedData As Xml.XmlDocument, _
            ByVal strResponseDescription As String, _
            ByVal bResponse As Byte(), _
            ByVal strCertName As String, _
            ByVal strCertMsg As String, _
            ByVal strCertMsgType As String, _
            ByVal strMessageError As String _
            )
            m_lngMessageId = lngMessageId
            m_lngReaderTransactionId = lngReaderTransactionId
            m_strDateTime = strDateTime
            m_strReaderIP = strReaderIP
            m_lngReaderPort = lngReaderPort
            m_bRequest = bRequest
            m_lngMessageNumber = lngMessageNumber
            m_docParsedData = docParsedData
            m_strResponseDescription = strResponseDescription
            m_bResponse = bResponse
            m_strCertName = strCertName
            m_strCertMsg = strCertMsg
            m_strCertMsgType = strCertMsgType
            m_strMessageError = strMessageError
        End Sub
    End Class

    ''' <summary>
    ''' Quotes the database name as a bracketed identifier, doubling any closing bracket so it
    ''' cannot end the quote early: "a]b" becomes "[a]]b]". An empty name is returned unchanged.
    ''' </summary>
    Private Function DbNameForSql() As String
        If m_strDbName = "" Then Return m_strDbName
        Return "[" & m_strDbName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Returns True with arrData left Nothing when no transaction matches. Transactions come back
    ''' newest id first, and each transaction's messages come back in ascending MessageId order.
    ''' </summary>
    Public Function GetOcspMessageData(ByVal dtStart As Date, ByVal dtEnd As Date, ByRef arrData As CReaderTransaction(), ByRef strDbError As String) As Boolean
        strDbError = ""
        arrData = Nothing

        ' Dates are written with the invariant culture so the SQL text is the same whatever the
        ' thread culture; both bounds are inclusive, and a transaction qualifies if any of its
        ' messages lies in the range.
        Dim strSQL As String = "SELECT ReaderTransactionId FROM " & DbNameForSql() & "..ReaderTransactions WHERE " & _
                "MessageId IN (SELECT MessageId FROM " & DbNameForSql() & "..Messages WHERE [DateTime] >= " & MyData.SqlForString(dtStart.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & _
                " AND [DateTime] <= " & MyData.SqlForString(dtEnd.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & ") ORDER BY ReaderTransactionId DESC"
        Dim ds As DataSet
        Try
            ds = MyData.GetDataSet(strSQL, m_strConnString, Nothing, True)
        Catch ex As Exception
            strDbError = "Exception querying ReaderTransactions: " & ex.Message
            Return (False)
        End Try

        Dim rws As DataRowCollection = Nothing
        ' When GetRows reports no rows, the loop is skipped and the method still returns True.
        If (MyData.GetRows(ds, rws)) Then
            For Each rw As DataRow In rws
                Dim lngReaderTransactionId As Long
                If (MyData.GetLongDBValue(rw, "ReaderTransactionID", lngReaderTransactionId)) Then
                    Dim objReaderTrans As New CReaderTransaction(lngReaderTransactionId)
                    Dim lngSize As Long = 0
                    If (Not arrData Is Nothing) Then lngSize = arrData.Length
                    ' The transaction is stored before its messages are read, so one whose message
                    ' query returns no usable rows still appears, with m_arrMessages Nothing.
                    ReDim Preserve arrData(lngSize)
                    arrData(lngSize) = objReaderTrans

                    ' The id is a Long concatenated as a number, so it adds only digits to the SQL
                    ' text.
                    strSQL = "SELECT MessageId, ReaderTransactionId, [DateTime], ReaderIP, ReaderPort, BinaryMessage, MessageNumber, ParsedData, ResponseDescription, BinaryResponse, CertName, CertMsg, CertMsgType, MessageError" & _
                        " FROM " & DbNameForSql() & "..Messages WHERE ReaderTransactionId=" & lngReaderTransactionId & " ORDER BY MessageId"
                    Dim ds2 As DataSet
                    Try
                        ds2 = MyData.GetDataSet(strSQL, m_strConnString, Nothing, True)
                    Catch ex As Exception
                        ' arrData is ByRef and already holds the transactions built so far, so on
                        ' this False return the caller sees a partial array, not Nothing.
                        strDbError = "Exception querying Messages: " & ex.Message
                        ds = Nothing
                        rws = Nothing
                        Return (False)
                    End Try

                    Dim rws2 As DataRowCollection = Nothing
                    If (MyData.GetRows(ds2, rws2)) Then
                        For Each rw2 As DataRow In rws2
                            Dim lngMessageId As Long
                            Dim lngMsgReaderTransactionId As Long
                            Dim lngReaderPort As Long
                            Dim strDateTime As String
                            Dim strReaderIP As String
                            Dim bRequest As Byte()
                            Dim lngMessageNumber As Long
                            Dim docParsedData As Xml.XmlDocument
                            Dim strResponseDescription As String
                            Dim bResponse As Byte()
                            Dim strCertName As String
                            Dim strCertMsg As String
                            Dim strCertMsgType As String
                            Dim strMessageError As String
                            ' A row is skipped entirely unless both ids can be read; because And
                            ' is used rather than AndAlso, both reads always run.
                            If ( _
                                MyData.GetLongDBValue(rw2, "MessageId", lngMessageId) And _
                                MyData.GetLongDBValue(rw2, "ReaderTransactionId", lngMsgReaderTransactionId) _
                                ) Then
                                ' Port and message number are optional: an unreadable value
                                ' becomes 0 instead of dropping the row.
                                If (Not MyData.GetLongDBValue(rw2, "ReaderPort", lngReaderPort)) Then lngReaderPort = 0
                                If (Not MyData.GetLongDBValue(rw2, "MessageNumber", lngMessageNumber)) Then lngMessageNumber = 0
                                strDateTime = MyData.GetDBValue(rw2, "DateTime")
                                strReaderIP = MyData.GetDBValue(rw2, "ReaderIP")
                                bRequest = MyData.GetBinaryDBValue(rw2, "BinaryMessage")
                                docParsedData = MyData.GetXmlDBValue(rw2, "ParsedData")
                                strResponseDescription = MyData.GetDBValue(rw2, "ResponseDescription")
                                bResponse = MyData.GetBinaryDBValue(rw2, "BinaryResponse")
                                strCertName = MyData.GetDBValue(rw2, "CertName")
                                strCertMsg = MyData.GetDBValue(rw2, "CertMsg")
                                strCertMsgType = MyData.GetDBValue(rw2, "CertMsgType")
                                strMessageError = MyData.GetDBValue(rw2, "MessageError")
                                Dim objReaderMsg As New CReaderMessage( _
                                    lngMessageId, _
                                    lngMsgReaderTransactionId, _
                                    strDateTime, _
                                    strReaderIP, _
                                    lngReaderPort, _
                                    bRequest, _
                                    lngMessageNumber, _
                                    docParsedData, _
                                    strResponseDescription, _
                                    bResponse, _
                                    strCertName, _
                                    strCertMsg, _
                                    strCertMsgType, _
                                    strMessageError)
                                objReaderTrans.AddMessage(objReaderMsg)
                            End If
                        Next
                    End If
                End If
            Next
        End If
        ' True means only that no query threw; rows with unreadable ids may have been skipped
        ' without any error text.
        Return (True)
    End Function

    ''' <summary>
    ''' Builds sbLog from the Message column of Log_ReaderThread in DateTime order, one AppendLine
    ''' per row. sbLog is replaced with a new builder before querying, so a caller gets an empty
    ''' builder on failure or when no rows match.
    ''' </summary>
    Public Function GetReaderLog(ByVal dtStart As Date, ByVal dtEnd As Date, ByRef sbLog As StringBuilder, ByRef strDbError As String) As Boolean
        strDbError = ""
        sbLog = New StringBuilder

        Dim strSQL As String = "SELECT Message FROM " & DbNameForSql() & "..Log_ReaderThread WHERE " & _
            "[DateTime] >= " & MyData.SqlForString(dtStart.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & _
                " AND [DateTime] <= " & MyData.SqlForString(dtEnd.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & _
                " ORDER BY [DateTime]"
        Dim ds As DataSet
        Try
            ds = MyData.GetDataSet(strSQL, m_strConnString, Nothing, True)
        Catch ex As Exception
            ' The error text carries only the exception message; sbLog is still the empty builder
            ' created above.
            strDbError = "Exception: " & ex.Message
            Return (False)
        End Try

        Dim rws As DataRowCollection = Nothing
        If (MyData.GetRows(ds, rws)) Then
            For Each rw As DataRow In rws
                Dim strMessage As String = MyData.GetDBValue(rw, "Message")
                sbLog.AppendLine(strMessage)
            Next
        End If
        rws = Nothing
        ds = Nothing
        Return (True)
    End Function

    ''' <summary>
    ''' Same pattern as GetReaderLog, but reads Log_OcspThread; both inclusive date bounds are
    ''' written with the invariant culture.
    ''' </summary>
    Public Function GetOcspLog(ByVal dtStart As Date, ByVal dtEnd As Date, ByRef sbLog As StringBuilder, ByRef strDbError As String) As Boolean
        strDbError = ""
        sbLog = New StringBuilder

        Dim strSQL As String = "SELECT Message FROM " & DbNameForSql() & "..Log_OcspThread WHERE " & _
            "[DateTime] >= " & MyData.SqlForString(dtStart.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & _
                " AND [DateTime] <= " & MyData.SqlForString(dtEnd.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & _
                " ORDER BY [DateTime]"
        Dim ds As DataSet
        Try
            ds = MyData.GetDataSet(strSQL, m_strConnString, Nothing, True)
        Catch ex As Exception
            strDbError = "Exception: " & ex.Message
            Return (False)
        End Try

        Dim rws As DataRowCollection = Nothing
        ' Each row adds exactly one line, so the line count equals the number of rows GetRows
        ' returned.
        If (MyData.GetRows(ds, rws)) Then
            For Each rw As DataRow In rws
                Dim strMessage As String = MyData.GetDBValue(rw, "Message")
                sbLog.AppendLine(strMessage)
            Next
        End If
        rws = Nothing
        ds = Nothing
        Return (True)
    End Function

End Class
