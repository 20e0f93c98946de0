' Proxy types of the PAM security module service that the generated files name and no file holds.
Namespace SecurityModuleManagerImpl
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

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/"),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModuleId)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModuleAlias))>
    Public MustInherit Class SecurityModuleRef
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>
    Public Class SecurityModuleId
        Inherits SecurityModuleRef
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property id As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>
    Public Class SecurityModule
        Inherits Managed
        <System.Xml.Serialization.XmlElementAttribute("aliases", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
        Public Property aliases As SecurityModuleAlias()
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>
    Public Class SerializableSecurityModule
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
        Public Property profileId As ProfileId
        <System.Xml.Serialization.XmlElementAttribute("aliases", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>
        Public Property aliases As SecurityModuleAlias()
        <System.Xml.Serialization.XmlElementAttribute("securityModuleComponents", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>
        Public Property securityModuleComponents As SerializableSecurityModuleComponent()
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://credential.iasp.service.actividentity.com/")>
    Public Class Credential
        Inherits Managed
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
        Public Property description As String
        <System.Xml.Serialization.XmlElementAttribute("elements", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>
        Public Property elements As Entry()
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>
        Public Property profileId As ProfileId
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://credential.iasp.service.actividentity.com/")>
    Public Class CredentialId
        Inherits Identifier
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>
    Public Class SecurityModuleComponentId
        Inherits SecurityModuleComponentRef
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>
    Public Class SecurityModuleWorkflowId
        Inherits Identifier
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>
    Public Class KeyVersionAlias
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>
    Public Class ApplicationAlias
        Inherits ApplicationRef
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="deleteSecurityModule", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class deleteSecurityModuleRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public smoRef As SecurityModuleRef
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="exportSecurityModule", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class exportSecurityModuleRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public smoRef As SecurityModuleRef
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="findSecurityModulesSize", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class findSecurityModulesSizeRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public criterion As Criterion
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="getSecurityModule", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class getSecurityModuleRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public smoRef As SecurityModuleRef
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="importSecurityModule", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class importSecurityModuleRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public securityModule As SerializableSecurityModule
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="performProcess", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>
    Public Class performProcessRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public smoRef As SecurityModuleRef
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=1),
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public process As String
    End Class

    ' Fault details named by the contract's FaultContract attributes.
    Namespace smo.iasp.service.actividentity.com
        Public Class AuthorizationException : End Class
        Public Class BusinessProcessException : End Class
        Public Class DuplicateSecurityModuleException : End Class
        Public Class InvalidCriteriaException : End Class
        Public Class InvalidStateException : End Class
        Public Class InvalidTransitionException : End Class
        Public Class MalformedDataException : End Class
        Public Class ManagementException : End Class
        Public Class NoSuchProfileException : End Class
        Public Class NoSuchSecurityModuleComponentTypeException : End Class
        Public Class NoSuchSecurityModuleException : End Class
        Public Class SecurityModuleInUseException : End Class
        Public Class ValidityPeriodException : End Class
    End Namespace
End Namespace
