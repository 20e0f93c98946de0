' Holds one license parameter read from a P element: its key, the label users see, its raw string
' value and its type. The setters are Friend, so code inside the licensing assembly fills it, as
' ParseLicenseXml does. Other callers can only read it through the getters.
Namespace Licensing
Public NotInheritable Class LicenseParam

    Private name As String
    Private displayName As String
    ''' <summary>
    ''' The value is kept as text even for boolean and numeric types, so callers must parse it
    ''' themselves.
    ''' </summary>
    Private value As String
    Private type As ParamType

    Public Function GetName() As String
        Return name
    End Function

    Public Function GetDisplayName() As String
        Return displayName
    End Function

    Public Function GetValue() As String
        Return value
    End Function

    Public Function GetParamType() As ParamType
        Return type
    End Function

    Friend Sub SetName(ByVal name As String)
        Me.name = name
    End Sub

    Friend Sub SetDisplayName(ByVal displayName As String)
        Me.displayName = displayName
    End Sub
    Friend Sub SetValue(ByVal value As String)
        Me.value = value
    End Sub
    Friend Sub SetType(ByVal type As ParamType)
        Me.type = type
    End Sub

End Class
End Namespace
