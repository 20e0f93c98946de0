' Loads an assembly from a file path and creates an instance of a class in it, chosen by name.
' Each function reports failure through a False return and a ByRef error message, and clears its
' outputs first so a failed call leaves Nothing behind. A caller loads the assembly with
' LoadAssemblyFile, then passes it to one GetAssemblyClass overload: one uses the parameterless
' constructor, the other forwards constructor arguments.
Imports System.Reflection

Friend Class CAsmFuncs

    Public Shared Function LoadAssemblyFile(ByVal strFile As String, ByRef objAsm As [Assembly], ByRef strError As String) As Boolean
        strError = ""
        objAsm = Nothing
        ' In VB a Nothing string also equals "", so a null path is rejected here too.
        If strFile = "" Then
            strError = "file is blank"
            Return False
        End If
        Try
            ' LoadFile needs an absolute path; a relative one throws and is reported through
            ' strError. Backslashes become this system's separator, so the rooted path is seen
            ' as one under Mono too.
            objAsm = [Assembly].LoadFile(Replace(strFile, "\", IO.Path.DirectorySeparatorChar))
        Catch ex As Exception
            strError = "Exception loading assembly file: '" & strFile & "': " & ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Shared Function GetAssemblyClass(ByVal asm As [Assembly], ByVal strClass As String, ByRef objClass As Object, ByRef strError As String) As Boolean
        strError = ""
        objClass = Nothing
        If asm Is Nothing Then
            strError = "assembly required"
            Return False
        End If
        Dim arrTypes As Type() = asm.GetTypes()
        Dim strLowerClass As String = LCase(strClass)
        Dim typFound As Type = Nothing
        If arrTypes IsNot Nothing Then
            Dim typ As Type
            For Each typ In arrTypes
                ' Only the short type name is compared, ignoring case and namespace. For example,
                ' "myplugin" matches both A.MyPlugin and B.MYPLUGIN, and the one GetTypes returns
                ' first wins.
                If LCase(typ.Name) = strLowerClass Then
                    typFound = typ
                    Exit For
                End If
            Next
        End If
        If typFound Is Nothing Then
            strError = "'" & strClass & "' not found"
            Return False
        End If
        Try
            ' A type without a public parameterless constructor, or an abstract type, throws here
            ' and is reported through strError.
            objClass = Activator.CreateInstance(typFound)
        Catch ex As Exception
            strError = "Error creating instance of '" & strClass & "': " & ex.Message
            Return False
        End Try
        typFound = Nothing
        arrTypes = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Same lookup as the overload above, but the constructor is chosen at run time to fit the
    ''' types of arrConstructorParams.
    ''' </summary>
    Public Shared Function GetAssemblyClass(ByVal asm As [Assembly], ByVal strClass As String, ByVal arrConstructorParams As Object(), ByRef objClass As Object, ByRef strError As String) As Boolean
        strError = ""
        objClass = Nothing
        If asm Is Nothing Then
            strError = "assembly required"
            Return False
        End If
        Dim arrTypes As Type() = asm.GetTypes()
        Dim strLowerClass As String = LCase(strClass)
        Dim typFound As Type = Nothing
        If arrTypes IsNot Nothing Then
            Dim typ As Type
            For Each typ In arrTypes
                If LCase(typ.Name) = strLowerClass Then
                    typFound = typ
                    Exit For
                End If
            Next
        End If
        If typFound Is Nothing Then
            strError = "'" & strClass & "' not found"
            Return False
        End If
        Try
            ' If no constructor fits the arguments, the exception is caught below, and the call
            ' returns False with the message.
            objClass = Activator.CreateInstance(typFound, arrConstructorParams)
        Catch ex As Exception
            strError = "Error creating instance of '" & strClass & "': " & ex.Message
            Return False
        End Try
        typFound = Nothing
        arrTypes = Nothing
        Return True
    End Function
End Class
