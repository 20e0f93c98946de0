' Checks that a SQL Server name and a database name were given, then calls
' EnrollListener.Install.CreateConfigTable, turning an exception or a False result into False with
' a message in strError.
Option Explicit On
Option Strict On

Public Class CEnrollmentUIConfig
    Public Shared Function CreateEnrollmentUIConfigTable(ByVal strSqlServer As String, ByVal strDb As String, ByRef strError As String) As Boolean
        strError = "" ' initialize error value
        ' In VB a Nothing string also compares equal to "", so a null name fails here too.
        If strSqlServer = "" Then
            strError = "sql server is blank"
            Return False
        End If
        If strDb = "" Then
            strError = "db name is blank"
            Return False
        End If
        ' Let's cal the routine that creates the table in the SQL Db
        Dim fRes As Boolean
        Try
            fRes = EnrollListener.Install.CreateConfigTable(strSqlServer, strDb, strError)
        Catch ex As Exception
            strError = "EnrollListener.Install.CreateConfigTable exception: " & ex.Message
            Return False
        End Try
        If Not fRes Then
            ' strError still holds whatever the install routine wrote, so its message is quoted
            ' inside this one.
            strError = "EnrollListener.Install.CreateConfigTable returned false result; error string returned is: '" & strError & "'"
            Return False
        End If
        Return True
    End Function

End Class
