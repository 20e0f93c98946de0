Public Class AppRolePasswordTests

    ' The app-role password is stored encrypted and decrypted through the late-bound COM object,
    ' exactly as 009, 010 and 024 call it.
    <Fact>
    Public Sub EncryptThenDecryptRoundTripsThroughCreateObject()
        Dim objVelocity As Object = CreateObject("CommonVMO.Velocity", "")
        Dim objPlain As Object = "app role secret"
        Dim strEncrypted As String = objVelocity.EncryptApplicationRole(objPlain)
        Assert.NotEqual("app role secret", strEncrypted)
        Dim objEncrypted As Object = strEncrypted
        Assert.Equal("app role secret", CStr(objVelocity.DecryptApplicationRole(objEncrypted)))
    End Sub

End Class
