' Proxy types of the PAM credential service that the generated files name and no file holds.
Namespace CredentialManagerService
    ' Query criteria and orderings named by the XmlInclude lists of Criterion and Order.
    Public Class EqualCriterion : Inherits EvaluationCriterion : End Class
    Public Class NotEqualCriterion : Inherits EvaluationCriterion : End Class
    Public Class LesserCriterion : Inherits EvaluationCriterion : End Class
    Public Class LesserEqualCriterion : Inherits EvaluationCriterion : End Class
    Public Class GreaterCriterion : Inherits EvaluationCriterion : End Class
    Public Class GreaterEqualCriterion : Inherits EvaluationCriterion : End Class
    Public Class StartsWithCriterion : Inherits EvaluationCriterion : End Class
    Public Class EndsWithCriterion : Inherits EvaluationCriterion : End Class
    Public Class ContainsCriterion : Inherits EvaluationCriterion : End Class
    Public Class EqualPropertyCriterion : Inherits ComparisonCriterion : End Class
    Public Class NotEqualPropertyCriterion : Inherits ComparisonCriterion : End Class
    Public Class LesserPropertyCriterion : Inherits ComparisonCriterion : End Class
    Public Class LesserEqualPropertyCriterion : Inherits ComparisonCriterion : End Class
    Public Class GreaterPropertyCriterion : Inherits ComparisonCriterion : End Class
    Public Class GreaterEqualPropertyCriterion : Inherits ComparisonCriterion : End Class
    Public Class IsNullCriterion : Inherits LogicEvaluationCriterion : End Class
    Public Class IsNotNullCriterion : Inherits LogicEvaluationCriterion : End Class
    Public Class AndCriterion : Inherits LogicalCriterion : End Class
    Public Class OrCriterion : Inherits LogicalCriterion : End Class
    Public Class MappedCriterion : Inherits RestrictionCriterion : End Class
    Public Class AnyCriterion : Inherits Criterion : End Class
    Public Class AscendingOrder : Inherits Order : End Class
    Public Class DescendingOrder : Inherits Order : End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://lifecycle.iasp.service.actividentity.com/"),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Credential))>
    Public MustInherit Class Managed
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property state As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://credential.iasp.service.actividentity.com/")>
    Public Class Credential
        Inherits Managed
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property id As CredentialId
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property description As String
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property parentSecurityModule As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://credential.iasp.service.actividentity.com/")>
    Public Class CredentialId
        Inherits Identifier
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://profile.iasp.service.actividentity.com/")>
    Public Class ProfileId
        Inherits ConfigurationId
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://bean.util.iasp.service.actividentity.com/")>
    Public Class Parameter
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property id As String
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property value As String
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="deleteCredentialsResponse", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class deleteCredentialsResponse
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="findCredentialsSize", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class findCredentialsSizeRequest
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public criterion As Criterion
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="findCredentialsSizeResponse", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class findCredentialsSizeResponse
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public size As Long
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="performProcessResponse", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class performProcessResponse
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="updateCredential", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class updateCredentialRequest
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public arg0 As Credential
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="updateCredentialResponse", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class updateCredentialResponse
    End Class

    ' Fault details named by the contract's FaultContract attributes.
    Namespace http.credential.iasp.service.actividentity.com
        Public Class AuthorizationException : End Class
        Public Class BusinessProcessException : End Class
        Public Class InvalidCredentialException : End Class
        Public Class InvalidCriteriaException : End Class
        Public Class InvalidIdException : End Class
        Public Class InvalidStateException : End Class
        Public Class ManagementException : End Class
        Public Class NoSuchCredentialException : End Class
    End Namespace
End Namespace
