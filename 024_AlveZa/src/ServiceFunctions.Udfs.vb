' Turns configured UDF records into CertSdk value arrays and saves them to the enrollment
' database. It also creates credentials from templates, stores a user's photo as JPEG, and shares
' init info between threads under a mutex. SaveUDFValues runs GetSdkUdfs and then
' CApi.SaveUdfValuesAndAffiliate. SaveUuidUDFValue does the same for a single record through
' GetSdkUdf and CApi.SaveUdfValues. The save and create helpers report failure by returning False
' with text in the ByRef strError. They log their progress to a StringBuilder the caller supplies.
' SetInitInfo and GetInitInfo are the only members here that touch g_objInit, and both do so while
' holding g_mInitInfo.
Imports VelocityCertCheck.XmlFunctions
Imports PamSdk.CPam
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.ServiceModel
Imports System.Drawing
Imports VelocityCertCheck
Imports CertSdk.CApi

Partial Class ServiceFunctions
    ''' <summary>
    ''' The Dalrivex and Nornetro handler sets take the same arguments in the same order. Only the name of the
    ''' first one, the unit's IP, differs.
    ''' </summary>
    Public Delegate Sub DalrivexUserAlreadyRegisteredCertUpdateFailedEventHandler(ByVal strDalrivexIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal strError As String)
    ''' <summary>
    ''' The two update flags report separately whether the PIV certificate and the card certificate
    ''' were changed for an already registered user.
    ''' </summary>
    Public Delegate Sub DalrivexUserAlreadyRegisteredCertsUpdatedEventHandler(ByVal strDalrivexIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal fPivCertUpdated As Boolean, ByVal fCardCertUpdated As Boolean)
    Public Delegate Sub DalrivexUserAlreadyRegisteredEventHandler(ByVal strDalrivexIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long)
    ''' <summary>
    ''' A successful registration also carries the id of the credential just created.
    ''' </summary>
    Public Delegate Sub DalrivexUserRegisteredEventHandler(ByVal strDalrivexIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal lngNewCredentialId As Long)
    ''' <summary>
    ''' A failed registration carries no host user id, only the unit IP, card name and error text.
    ''' </summary>
    Public Delegate Sub DalrivexUserRegistrationFailedEventHandler(ByVal strDalrivexIP As String, ByVal strPivCardName As String, ByVal strError As String)
    Public Delegate Sub NornetroUserAlreadyRegisteredCertUpdateFailedEventHandler(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal strError As String)
    Public Delegate Sub NornetroUserAlreadyRegisteredCertsUpdatedEventHandler(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal fPivCertUpdated As Boolean, ByVal fCardCertUpdated As Boolean)
    Public Delegate Sub NornetroUserAlreadyRegisteredEventHandler(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long)
    Public Delegate Sub NornetroUserRegisteredEventHandler(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal lngHostUserId As Long, ByVal lngNewCredentialId As Long)
    Public Delegate Sub NornetroUserRegistrationFailedEventHandler(ByVal strNornetroIP As String, ByVal strPivCardName As String, ByVal strError As String)

    ''' <summary>
    ''' Builds one CUdfValue per input record, in the same order and at the same index, so three
    ''' records fill slots 0 to 2. If arrUdfs is Nothing it still returns True but leaves arrNewUdfs
    ''' as Nothing. An empty array gives a zero-length result, not Nothing.
    ''' </summary>
    Private Function GetSdkUdfs(ByVal arrUdfs() As CConfig.CFascnUDF, ByRef arrNewUdfs() As CertSdk.CApi.CUdfValue, ByRef strError As String) As Boolean
        Dim intUdf As Integer

        strError = ""
        arrNewUdfs = Nothing

        If arrUdfs IsNot Nothing Then
            ReDim arrNewUdfs(arrUdfs.Length - 1)

            For iIndex As Integer = 0 To arrUdfs.Length - 1
                With arrUdfs(iIndex)
                    ' When GetInt cannot convert the number, the function returns False at once
                    ' and leaves the earlier slots filled and the later ones Nothing.
                    If GetInt(.m_lngUdf, intUdf) = False Then
                        strError = "Error converting long udf number '" & .m_lngUdf & "' to integer value"
                        GetSdkUdfs = False
                        Exit Function
                    End If
                    arrNewUdfs(iIndex) = New CertSdk.CApi.CUdfValue(intUdf, .m_strValue)
                End With
            Next
        End If

        GetSdkUdfs = True
    End Function

    ''' <summary>
    ''' Passes the database's server, database name and app-role password straight to SaveSingleUDF,
    ''' and returns whatever error text it sets.
    ''' </summary>
    Private Function SaveUDFValue(ByVal objDb As EnrollmentDatabase, ByVal intUserId As Integer, ByRef strError As String, udfID As Integer, ByRef strValue As String) As Boolean
        strError = ""
        If SaveSingleUDF(udfID, strValue, strError, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, intUserId) = False Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Requires at least a non-Nothing array of records. The affiliate value saved alongside comes
    ''' from the m_AffiliateUDF field, not from the arguments.
    ''' </summary>
    Private Function SaveUDFValues(ByVal objDb As EnrollmentDatabase, ByVal intUserId As Integer, ByVal sbInfo As System.Text.StringBuilder, ByVal arrUdfs() As CConfig.CFascnUDF, ByRef strError As String) As Boolean
        Dim arrNewUdfs() As CertSdk.CApi.CUdfValue = Nothing
        Dim objNewUdf As CertSdk.CApi.CUdfValue

        strError = ""

        If GetSdkUdfs(arrUdfs, arrNewUdfs, strError) = False Then
            strError = "GetSdkUdfs failed: " & strError
            Return False
        End If

        ' This is reached when arrUdfs was Nothing, because GetSdkUdfs succeeds in that case.
        ' Saving nothing is treated as an error here.
        If arrNewUdfs Is Nothing Then
            strError = "No udf values found"
            Return False
        End If

        ' The values are logged before the save, so sbInfo shows what was attempted even when the
        ' save fails.
        sbInfo.Append("About to save the following UDF values for person id = '" & intUserId & "': ")
        For Each objNewUdf In arrNewUdfs
            sbInfo.Append("UDF Number='" & objNewUdf.m_intUdf & "', Value='" & objNewUdf.m_strValue & "'; ")
        Next
        sbInfo.AppendLine("")

        With objDb

            WriteToLog("Calling SaveUdfValuesAndAffiliate with Affiliate set to : " & m_AffiliateUDF.ToString, True)

            If CertSdk.CApi.SaveUdfValuesAndAffiliate(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword, intUserId, arrNewUdfs, strError, m_AffiliateUDF) = False Then
                strError = "SaveUDFValues failed: " & strError
                Return False
            End If

        End With

        Return True
    End Function

    ''' <summary>
    ''' Same flow as SaveUDFValues but for one record and without the affiliate value, using
    ''' CApi.SaveUdfValues instead.
    ''' </summary>
    Private Function SaveUuidUDFValue(ByVal objDb As EnrollmentDatabase, ByVal intUserId As Integer, ByVal sbInfo As System.Text.StringBuilder, ByVal objUuidUdf As CConfig.CUuidUDF, ByRef strError As String) As Boolean
        Dim arrNewUdfs() As CertSdk.CApi.CUdfValue = Nothing
        Dim objNewUdf As CertSdk.CApi.CUdfValue

        strError = ""

        If GetSdkUdf(objUuidUdf, arrNewUdfs, strError) = False Then
            strError = "GetSdkUdfs failed: " & strError
            Return False
        End If

        ' This happens when objUuidUdf is Nothing, because GetSdkUdf then returns True without
        ' filling the array, which this method initialised to Nothing.
        If arrNewUdfs Is Nothing Then
            strError = "No udf values found"
            Return False
        End If

        sbInfo.Append("About to save the following UDF values for person id = '" & intUserId & "': ")
        For Each objNewUdf In arrNewUdfs
            sbInfo.Append("UDF Number='" & objNewUdf.m_intUdf & "', Value='" & objNewUdf.m_strValue & "'; ")
        Next
        sbInfo.AppendLine("")

        With objDb
            If CertSdk.CApi.SaveUdfValues(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword, intUserId, arrNewUdfs, strError) = False Then
                strError = "SaveUDFValues failed: " & strError
                Return False
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' Unlike GetSdkUdfs, this does not reset arrNewUdfs, so a caller that passes Nothing gets
    ''' Nothing back when objUdf is Nothing.
    ''' </summary>
    Private Function GetSdkUdf(ByVal objUdf As CConfig.CUuidUDF, ByRef arrNewUdfs() As CertSdk.CApi.CUdfValue, ByRef strError As String) As Boolean
        Dim intIndex As Integer
        Dim intUdf As Integer
        strError = ""
        If Not objUdf Is Nothing Then
            ReDim arrNewUdfs(0)
            ' since we are only handling one udf value for now, the array is one element
            If GetInt(objUdf.m_lngUdf, intUdf) = False Then
                strError = "Error converting long udf number '" & objUdf.m_lngUdf & "' to integer value"
                Return False
            End If
            ' intIndex is never assigned, so it is 0 and the value goes into the only slot of the
            ' one-element array.
            arrNewUdfs(intIndex) = New CertSdk.CApi.CUdfValue(intUdf, objUdf.m_strValue)

        End If
        Return True
    End Function

    ''' <summary>
    ''' intCredentialId is -1 until CreateCredentialFromTemplate succeeds and sets it. A template id
    ''' of zero or less fails before any database call.
    ''' </summary>
    Private Function CreatePivCredential(ByVal objDb As EnrollmentDatabase, ByVal intUserId As Integer, ByVal sbInfo As System.Text.StringBuilder, ByRef intCredentialId As Integer, ByRef strError As String) As Boolean
        strError = ""
        intCredentialId = -1
        If objDb.m_intCredentialTemplateId <= 0 Then
            strError = "Credential template id not found; one is required"
            Return False
        End If
        sbInfo.AppendLine("About to call CreateCredentialFromTemplate for user id: '" & intUserId & "' and template id: '" & objDb.m_intCredentialTemplateId & "'")
        With objDb
            If CertSdk.CApi.CreateCredentialFromTemplate(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword, intUserId, .m_intCredentialTemplateId, intCredentialId, strError) = False Then
                strError = "CreateCredentialFromTemplate failed: " & strError
                Return False
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' Same as CreatePivCredential except that it reads m_intPivICredentialTemplateId, so each
    ''' credential type needs its own positive template id.
    ''' </summary>
    Private Function CreatePivICredential(ByVal objDb As EnrollmentDatabase, ByVal intUserId As Integer, ByVal sbInfo As System.Text.StringBuilder, ByRef intCredentialId As Integer, ByRef strError As String) As Boolean
        strError = ""
        intCredentialId = -1
        If objDb.m_intPivICredentialTemplateId <= 0 Then
            strError = "PIV-I Credential template id not found; one is required"
            Return False
        End If
        sbInfo.AppendLine("About to call CreateCredentialFromTemplate for user id: '" & intUserId & "' and template id: '" & objDb.m_intPivICredentialTemplateId & "'")
        With objDb
            If CertSdk.CApi.CreateCredentialFromTemplate(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword, intUserId, .m_intPivICredentialTemplateId, intCredentialId, strError) = False Then
                strError = "CreateCredentialFromTemplate failed: " & strError
                Return False
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' The bitmap is re-encoded as JPEG by GetBitmapData before saving. An existing primary photo
    ''' is replaced, and its id is only logged.
    ''' </summary>
    Private Function SavePIVPhoto(ByVal objDb As EnrollmentDatabase, ByVal lngUserId As Long, ByVal sbInfo As System.Text.StringBuilder, ByVal bmpPhoto As System.Drawing.Bitmap, ByRef strError As String) As Boolean
        Dim arrPivPhoto() As Byte
        Dim fExists As Boolean
        Dim strConnInfo As String
        Dim lngExistingPrimaryPhotoId As Long
        strError = ""

        If bmpPhoto Is Nothing Then
            strError = "No photo data found"
            Return False
        End If

        arrPivPhoto = GetBitmapData(bmpPhoto)
        sbInfo.AppendLine("About to save PIV photo to primary photo for user id: '" & lngUserId & "'")
        strConnInfo = ""
        ' SavePrimaryPhoto reports its error in strConnInfo, which is copied into strError with a
        ' prefix.
        If objDb.SavePrimaryPhoto(lngUserId, arrPivPhoto, fExists, lngExistingPrimaryPhotoId, strConnInfo) = False Then
            strError = "SavePrimaryPhoto failed with error: " & strConnInfo
            Return False
        End If

        If fExists = True Then
            sbInfo.AppendLine("A previous primary image existed with id: '" & lngExistingPrimaryPhotoId & "' and was overwritten")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Always encodes as JPEG, whatever format the bitmap was loaded from. A Nothing bitmap gives
    ''' Nothing rather than an empty array.
    ''' </summary>
    Public Function GetBitmapData(ByVal bmp As Bitmap) As Byte()
        Dim arrPhoto As Byte()
        Dim ms As IO.MemoryStream

        If bmp Is Nothing Then
            Return Nothing
        End If

        ms = New IO.MemoryStream
        bmp.Save(ms, Imaging.ImageFormat.Jpeg)
        arrPhoto = ms.ToArray
        ms = Nothing

        Return arrPhoto
    End Function

    ''' <summary>
    ''' A Nothing argument is ignored, so the stored info is kept rather than cleared.
    ''' </summary>
    Public Sub SetInitInfo(ByVal objInit As CInitInfo)

        If objInit Is Nothing = False Then
            ' The assignment happens only while the mutex is held, so a concurrent GetInitInfo
            ' reads either the old or the new object.
            g_mInitInfo.WaitOne()
            g_objInit = objInit
            g_mInitInfo.ReleaseMutex()
        End If
    End Sub

    ''' <summary>
    ''' objInit is Nothing when nothing has been set. Otherwise it receives the result of
    ''' g_objInit.MakeCopy, not g_objInit itself.
    ''' </summary>
    Public Sub GetInitInfo(ByRef objInit As CInitInfo)
        objInit = Nothing
        g_mInitInfo.WaitOne()
        If g_objInit IsNot Nothing Then
            objInit = g_objInit.MakeCopy
        End If
        g_mInitInfo.ReleaseMutex()
    End Sub


End Class
