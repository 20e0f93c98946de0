Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Xml.Serialization


Namespace SecurityModuleManagerImpl
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://contract.common.api.iasp.actividentity.com")>  _
    Partial Public Class WalletActionTarget
        Inherits Managed
        
        ''' <summary>
        ''' Lives in the common contract namespace, like Managed. Subclasses in the smo namespace
        ''' still write these inherited elements in this type's namespace.
        ''' </summary>
        Private enabledField As Boolean
        
        ''' <summary>
        ''' String, so Nothing means the element was absent. No values are enforced here.
        ''' </summary>
        Private statusField As String
        
        ''' <summary>
        ''' No XmlElement attribute is applied, so XmlSerializer reads and writes this under the
        ''' property name, enabled. As a Boolean with no enabledSpecified companion, it is written
        ''' on every serialization. A message that leaves it out reads back as False, so an explicit
        ''' false and a missing flag look the same to callers.
        ''' </summary>
        Public Property enabled() As Boolean
            Get
                ' Returns the stored flag with no conversion. This is False until something
                ' assigns it, either a caller or XmlSerializer while reading an incoming element.
                Return Me.enabledField
            End Get
            Set
                ' Stores the value with no check and no side effect. XmlSerializer also sets the
                ' flag through this setter when it reads an enabled element, so any logic added
                ' here would run during deserialization too.
                Me.enabledField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Also written under its property name. For a String member with no IsNullable setting,
        ''' XmlSerializer leaves the element out when the value is Nothing. Absence therefore
        ''' round-trips as Nothing rather than as some default text.
        ''' </summary>
        Public Property status() As String
            Get
                ' Returns the text exactly as stored or as read from the message, with no trimming
                ' or case change. Code that compares status values has to allow for whatever text
                ' the server sent.
                Return Me.statusField
            End Get
            Set
                ' Whatever is assigned is what the serializer emits the next time an object
                ' holding it is written. Assigning Nothing removes the element from the output.
                Me.statusField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="deleteSecurityModuleResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>  _
    Partial Public Class deleteSecurityModuleResponse
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="findSecurityModulesSizeResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>  _
    Partial Public Class findSecurityModulesSizeResponse
        
        ''' <summary>
        ''' Integer with no Specified flag. A missing size element reads as 0, so 0 cannot be told
        ''' apart from an absent value.
        ''' </summary>
        Private sizeField As Integer
        
        ''' <summary>
        ''' MessageBodyMember puts size first (Order 0) inside the findSecurityModulesSizeResponse
        ''' wrapper, and it is the wrapper's only body member. Unlike the other response members in
        ''' this document, it names its element explicitly and sets no Unqualified form. Its element
        ''' is therefore matched in the smo namespace given by MessageBodyMember, not written with
        ''' no namespace. Changing either attribute changes which element the client looks for.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("size")>  _
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0)>  _
        Public Property size() As Integer
            Get
                ' Returns the stored count. As an Integer it cannot hold a total above 2147483647.
                ' XmlSerializer fails while reading a larger size value instead of wrapping it, so
                ' the call throws rather than returning a wrong number.
                Return Me.sizeField
            End Get
            Set
                ' XmlSerializer sets this from the reply. A response built by hand can hold any
                ' Integer, including negatives, because nothing here checks the range.
                Me.sizeField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="getSecurityModuleResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>  _
    Partial Public Class getSecurityModuleResponse
        
        ''' <summary>
        ''' Nothing when the response carries no securityModule element.
        ''' </summary>
        Private securityModuleField As SecurityModule
        
        ''' <summary>
        ''' Form Unqualified makes the securityModule element unqualified, so it carries no
        ''' namespace even though MessageBodyMember names the smo namespace. If a reply qualifies
        ''' the element, XmlSerializer treats it as unknown and skips it, leaving the property
        ''' Nothing. No ElementName is given, so the element name comes from the property name and
        ''' must stay equal to the MessageParameter name securityModule on getSecurityModule.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property securityModule() As SecurityModule
            Get
                ' Returns the stored reference itself. Changes made through the returned object
                ' show up in every later read of this response.
                Return Me.securityModuleField
            End Get
            Set
                ' Assigns the reference without copying. Afterwards the response and the caller
                ' share one SecurityModule object, so a later change by either side is seen by
                ' both.
                Me.securityModuleField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="importSecurityModuleResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>  _
    Partial Public Class importSecurityModuleResponse
        
        ''' <summary>
        ''' The id the server assigned to the imported module. It can be passed to the other
        ''' operations that take a module id.
        ''' </summary>
        Private securityModuleIdField As SecurityModuleId
        
        ''' <summary>
        ''' Like securityModule, this element is unqualified and is the only body member, at Order
        ''' 0. Its name comes from the property and must match the MessageParameter name
        ''' securityModuleId on importSecurityModule. The property is Nothing when the reply has no
        ''' matching element. Check it before passing it to operations that take a module id.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property securityModuleId() As SecurityModuleId
            Get
                ' Returns the stored SecurityModuleId reference as is. A caller that keeps the id
                ' while modifying the object also changes what this response holds.
                Return Me.securityModuleIdField
            End Get
            Set
                ' Stores the reference with no validation. XmlSerializer uses this setter when
                ' reading the reply, so any check added here would also reject incoming data.
                Me.securityModuleIdField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="performProcessResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>  _
    Partial Public Class performProcessResponse
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="exportSecurityModuleResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com", IsWrapped:=True)>  _
    Partial Public Class exportSecurityModuleResponse
        
        ''' <summary>
        ''' Holds what the exportSecurityModule reply carried. It is Nothing if the element was
        ''' missing, or if it arrived namespace-qualified when the unqualified form declared on the
        ''' property was expected.
        ''' </summary>
        Private serializableSecurityModuleField As SerializableSecurityModule
        
        ''' <summary>
        ''' Uses the same pattern as the other response members: unqualified element, Order 0, and
        ''' the only body member of the exportSecurityModuleResponse wrapper. With no ElementName
        ''' given, the element is named after the property, which keeps it equal to the
        ''' MessageParameter name serializableSecurityModule on the interface. Renaming the property
        ''' would change which element is read.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property serializableSecurityModule() As SerializableSecurityModule
            Get
                ' Returns the stored reference. Under DebuggerStepThrough on the class, stepping
                ' in the debugger passes over this accessor.
                Return Me.serializableSecurityModuleField
            End Get
            Set
                ' Assigns the reference directly with no copy or check. XmlSerializer calls this
                ' setter once it has built the object from the reply.
                Me.serializableSecurityModuleField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' XmlSerializerFormat is on every operation, so the Xml attributes on the types above define
    ''' the wire format, not DataContract rules. ConfigurationName must match the contract name used
    ''' in the endpoint configuration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", ConfigurationName:="SecurityModuleManagerService")>  _
    Public Interface SecurityModuleManagerService
        
        ''' <summary>
        ''' The Action and ReplyAction strings are split across lines with &amp; _. The concatenated
        ''' text must equal the server's action exactly, or the call is not dispatched.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/deleteSecur"& _ 
            "ityModuleRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/deleteSecur"& _ 
            "ityModuleResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.NoSuchSecurityModuleException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchSecurityModuleException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.InvalidStateException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidStateException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.SecurityModuleInUseException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="SecurityModuleInUseException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>  _
        Function deleteSecurityModule(ByVal request As deleteSecurityModuleRequest) As deleteSecurityModuleResponse
        
        ''' <summary>
        ''' Uses the same fault Action and Name matching as deleteSecurityModule. MessageParameter
        ''' names the returned part "size", which must match the element the server returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/findSecurit"& _ 
            "yModulesSizeRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/findSecurit"& _ 
            "yModulesSizeResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.InvalidCriteriaException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidCriteriaException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>  _
        Function findSecurityModulesSize(ByVal request As findSecurityModulesSizeRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="size")> findSecurityModulesSizeResponse
        
        ''' <summary>
        ''' ServiceKnownType registers the Managed hierarchy so xsi:typed instances in these
        ''' messages can be read. Dropping one breaks deserialization of that subtype.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/findSecurit"& _ 
            "yModuleIdsRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/findSecurit"& _ 
            "yModuleIdsResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.InvalidCriteriaException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidCriteriaException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>   _
        Function findSecurityModuleIds(ByVal request As findSecurityModuleIdsRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="securityModuleIds")> findSecurityModuleIdsResponse
        
        ''' <summary>
        ''' Modules come back typed as SecurityModuleComponentRef. The known types listed here cover
        ''' its base classes as well.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/findSecurit"& _ 
            "yModulesRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/findSecurit"& _ 
            "yModulesResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.InvalidCriteriaException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidCriteriaException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>  _
        Function findSecurityModules(ByVal request As findSecurityModulesRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="securityModules")> findSecurityModulesResponse
        
        ''' <summary>
        ''' A missing module is reported as a fault, not as an empty response.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/getSecurityM"& _ 
            "oduleRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/getSecurityM"& _ 
            "oduleResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.NoSuchSecurityModuleException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchSecurityModuleException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>   _
        Function getSecurityModule(ByVal request As getSecurityModuleRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="securityModule")> getSecurityModuleResponse
        
        ''' <summary>
        ''' Import declares the widest set of faults, including duplicate, malformed-data and
        ''' validity-period faults. Each must keep its Name in step with the server's detail
        ''' element.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/importSecuri"& _ 
            "tyModuleRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/importSecuri"& _ 
            "tyModuleResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.DuplicateSecurityModuleException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="DuplicateSecurityModuleException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.NoSuchProfileException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchProfileException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.MalformedDataException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="MalformedDataException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ValidityPeriodException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ValidityPeriodException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.NoSuchSecurityModuleComponentTypeException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchSecurityModuleComponentTypeException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>   _
        Function importSecurityModule(ByVal request As importSecurityModuleRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="securityModuleId")> importSecurityModuleResponse
        
        ''' <summary>
        ''' The response carries no data, as with delete. A rejected state change arrives as a
        ''' fault.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/performProce"& _ 
            "ssRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/performProce"& _ 
            "ssResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.NoSuchSecurityModuleException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchSecurityModuleException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.InvalidTransitionException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidTransitionException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>   _
        Function performProcess(ByVal request As performProcessRequest) As performProcessResponse
        
        ''' <summary>
        ''' The module comes back as base64 bytes in a single element. The whole payload is held in
        ''' memory and must fit within the binding's message size limits.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/exportSecuri"& _ 
            "tyModuleRequest", ReplyAction:="http://smo.iasp.service.actividentity.com/SecurityModuleManagerService/exportSecuri"& _ 
            "tyModuleResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException"),  _
         System.ServiceModel.FaultContractAttribute(GetType(PamSdk.SecurityModuleManagerImpl.smo.iasp.service.actividentity.com.NoSuchSecurityModuleException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchSecurityModuleException"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(SecurityModuleComponentRef)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(WalletActionTarget))>   _
        Function exportSecurityModule(ByVal request As exportSecurityModuleRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="serializableSecurityModule")> exportSecurityModuleResponse
        
    End Interface
    
End Namespace
