' Declares the abstract base for service identifiers, each holding an id and a type string. The
' XmlInclude attributes let the XML serializer write and read ConfigurationId, ProfileId and
' CredentialId wherever an Identifier is declared.
Namespace CredentialManagerService

<System.Serializable(), _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ConfigurationId)), _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ProfileId)), _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CredentialId)), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://bean.util.iasp.service.dornenor.com/")> _
Public MustInherit Class Identifier

    Private idField As String

    Private typeField As String

    ''' <summary>
    ''' Order 0 and 1 make id serialize before type. Unqualified form means these elements carry no
    ''' namespace prefix.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)> _
    Public Property id() As String
        Get
            Return Me.idField
        End Get
        Set(ByVal value As String)
            Me.idField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)> _
    Public Property [type]() As String
        Get
            Return Me.typeField
        End Get
        Set(ByVal value As String)
            Me.typeField = value
        End Set
    End Property
End Class

End Namespace
