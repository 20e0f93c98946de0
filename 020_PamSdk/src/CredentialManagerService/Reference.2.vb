' Declares the client-side WCF contract for a remote SOAP credential-management service, along
' with XML-serializable enums. The enums name credential, application, security-module and
' component fields, key subtypes and sort directions. Each of the seven operations takes one
' request message object and returns one response message object, and WCF routes each call by its
' Action and ReplyAction strings. Errors come back as SOAP faults whose detail element picks one
' of the declared exception types. Option Strict and Option Explicit make every conversion and
' variable in the file explicit, so a type mismatch against these contracts fails at compile time
' instead of at run time.
Option Strict On
Option Explicit On


Namespace CredentialManagerService
    
    ''' <summary>
    ''' The Namespace value is the contract namespace the messages use, so it has to match what the
    ''' service publishes. ConfigurationName is the key an endpoint in the application configuration
    ''' must give as its contract. If this value is renamed without also changing the config, WCF
    ''' cannot find the endpoint for this interface. The .NET name of the interface can differ from
    ''' ConfigurationName, because WCF uses only the attribute value for that lookup.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://credential.iasp.service.actividentity.com", ConfigurationName:="CredentialManagerService")>  _
    Public Interface CredentialManagerService
        
        ''' <summary>
        ''' The Action and ReplyAction URIs are sent in the message headers and must match the
        ''' service's strings character for character, or the call is rejected as an unknown action.
        ''' Every fault contract here uses the same generic SOAP fault action. WCF therefore tells
        ''' the faults apart by the detail element name, not by the action. For example, a fault
        ''' whose detail is named NoSuchCredentialException surfaces as FaultException(Of
        ''' NoSuchCredentialException), and its Detail property holds the deserialized object. A
        ''' fault whose detail matches none of the five declared names arrives as a plain
        ''' FaultException.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://credential.iasp.service.actividentity.com/CredentialManagerService/deleteCredentialsRequest", ReplyAction:="http://credential.iasp.service.actividentity.com/CredentialManagerService/deleteCredentialsResponse")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.NoSuchCredentialException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchCredentialException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidStateException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidStateException")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute()>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier))>  _
        Function deleteCredentials(ByVal request As deleteCredentialsRequest) As deleteCredentialsResponse
        
        ''' <summary>
        ''' XmlSerializerFormatAttribute makes WCF use XmlSerializer rather than
        ''' DataContractSerializer for this operation's messages. As a result, the request and
        ''' response classes are shaped by their XML serialization attributes, and they need public
        ''' settable members for those attributes to work. The ServiceKnownType entries for Managed
        ''' and Identifier are handed to the serializer as extra types. This lets instances of those
        ''' classes appear in the messages where a more general type is declared; if either entry is
        ''' removed, such an instance fails to serialize or deserialize. The fault list here has
        ''' InvalidCriteriaException in place of the not-found and state faults that the delete
        ''' operation declares.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://credential.iasp.service.actividentity.com/CredentialManagerService/findCredentialsSizeRequest", ReplyAction:="http://credential.iasp.service.actividentity.com/CredentialManagerService/findCredentialsSizeResponse")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidCriteriaException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidCriteriaException")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute()>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier))>  _
        Function findCredentialsSize(ByVal request As findCredentialsSizeRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="size")> findCredentialsSizeResponse
        
        ''' <summary>
        ''' This operation declares the same four faults as findCredentialsSize, only in a different
        ''' order. The order of FaultContract attributes does not affect matching, because each
        ''' incoming fault is matched by its detail element name alone. AuthorizationException,
        ''' BusinessProcessException and ManagementException are declared on every operation in this
        ''' contract. That means a caller that handles those three generically covers them for any
        ''' call. The MessageParameterAttribute on the return supplies the wire name credentialIds
        ''' for the result. It changes no .NET type or member name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://credential.iasp.service.actividentity.com/CredentialManagerService/findCredentialIdsRequest", ReplyAction:="http://credential.iasp.service.actividentity.com/CredentialManagerService/findCredentialIdsResponse")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidCriteriaException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidCriteriaException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute()>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier))>  _
        Function findCredentialIds(ByVal request As findCredentialIdsRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="credentialIds")> findCredentialIdsResponse
        
        ''' <summary>
        ''' This operation shares its fault set with the other two find operations: BusinessProcess,
        ''' InvalidCriteria, Authorization and Management. Code that wraps all three find calls can
        ''' therefore use one catch pattern for them. Its result takes the wire name credentials,
        ''' which is the same name that getCredentials uses. Even so, the two operations are told
        ''' apart by their Action strings, so the shared name causes no clash. Like every operation
        ''' here, it relies on XmlSerializer and on Managed and Identifier being registered as known
        ''' types.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://credential.iasp.service.actividentity.com/CredentialManagerService/findCredentialsRequest", ReplyAction:="http://credential.iasp.service.actividentity.com/CredentialManagerService/findCredentialsResponse")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidCriteriaException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidCriteriaException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute()>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier))>  _
        Function findCredentials(ByVal request As findCredentialsRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="credentials")> findCredentialsResponse
        
        ''' <summary>
        ''' This is the only operation in the contract that declares InvalidIdException. It also
        ''' declares NoSuchCredentialException but not InvalidCriteriaException, so its fault set
        ''' differs from that of the find operations. A caller must handle both the invalid-id and
        ''' the not-found detail types here. Otherwise those faults surface through their own typed
        ''' FaultException classes and skip a handler written for the find operations. The result is
        ''' named credentials on the wire, as it is for findCredentials.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://credential.iasp.service.actividentity.com/CredentialManagerService/getCredentialsRequest", ReplyAction:="http://credential.iasp.service.actividentity.com/CredentialManagerService/getCredentialsResponse")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.NoSuchCredentialException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchCredentialException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidIdException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidIdException")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute()>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier))>  _
        Function getCredentials(ByVal request As getCredentialsRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="credentials")> getCredentialsResponse
        
        ''' <summary>
        ''' This operation declares exactly the same five faults as deleteCredentials:
        ''' Authorization, NoSuchCredential, InvalidState, BusinessProcess and Management. Because
        ''' of that, the same error handling serves both operations. InvalidStateException is
        ''' declared only here, on deleteCredentials and on updateCredential. Its return carries no
        ''' MessageParameterAttribute, so the result keeps the default name WCF derives for it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://credential.iasp.service.actividentity.com/CredentialManagerService/performProcessRequest", ReplyAction:="http://credential.iasp.service.actividentity.com/CredentialManagerService/performProcessResponse")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.NoSuchCredentialException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchCredentialException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidStateException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidStateException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute()>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier))>  _
        Function performProcess(ByVal request As performProcessRequest) As performProcessResponse
        
        ''' <summary>
        ''' This operation declares six faults, more than any other in the contract. It is the only
        ''' one that declares InvalidCredentialException, alongside the not-found, state,
        ''' authorization, business-process and management faults. Adding or removing a
        ''' FaultContract here changes which detail types reach the caller as typed
        ''' FaultException(Of T). Any fault left undeclared comes through as an untyped
        ''' FaultException instead. Its Action pair has to stay in step with the service, just as it
        ''' does for the other six operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://credential.iasp.service.actividentity.com/CredentialManagerService/updateCredentialRequest", ReplyAction:="http://credential.iasp.service.actividentity.com/CredentialManagerService/updateCredentialResponse")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.NoSuchCredentialException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="NoSuchCredentialException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidStateException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidStateException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.ManagementException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="ManagementException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.BusinessProcessException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="BusinessProcessException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.AuthorizationException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="AuthorizationException")>  _
        <System.ServiceModel.FaultContractAttribute(GetType(PamSdk.CredentialManagerService.http.credential.iasp.service.actividentity.com.InvalidCredentialException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="InvalidCredentialException")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute()>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Managed))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Identifier))>  _
        Function updateCredential(ByVal request As updateCredentialRequest) As updateCredentialResponse
    End Interface
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://query.util.iasp.service.actividentity.com/")>  _
    Public Enum OrderDirection
        
        '''<remarks/>
        Ascending
        
        '''<remarks/>
        Descending
    End Enum
End Namespace

Namespace SecurityModuleManagerImpl
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://smo.iasp.service.actividentity.com/")>  _
    Public Enum ApplicationEnum
        
        '''<remarks/>
        id
        
        '''<remarks/>
        type
        
        '''<remarks/>
        state
        
        '''<remarks/>
        created
        
        '''<remarks/>
        modified
        
        '''<remarks/>
        validityStart
        
        '''<remarks/>
        validityEnd
        
        '''<remarks/>
        credentials
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://credential.iasp.service.actividentity.com/")>  _
    Public Enum CredentialEnum
        
        '''<remarks/>
        id
        
        '''<remarks/>
        type
        
        '''<remarks/>
        state
        
        '''<remarks/>
        created
        
        '''<remarks/>
        modified
        
        '''<remarks/>
        validityStart
        
        '''<remarks/>
        validityEnd
        
        '''<remarks/>
        parentSecurityModule
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://profile.iasp.service.actividentity.com/")>  _
    Public Enum KeySubType
        
        '''<remarks/>
        KEY_SUBTYPE_AES
        
        '''<remarks/>
        KEY_SUBTYPE_DES
        
        '''<remarks/>
        KEY_SUBTYPE_RSA_PUBLIC
        
        '''<remarks/>
        KEY_SUBTYPE_RSA_PRIVATE
        
        '''<remarks/>
        KEY_SUBTYPE_X509_CERTIFICATE
        
        '''<remarks/>
        KEY_SUBTYPE_CVC_CERTIFICATE
        
        '''<remarks/>
        KEY_SUBTYPE_ECC_PRIVATE
        
        '''<remarks/>
        KEY_SUBTYPE_ECC_PUBLIC
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://query.util.iasp.service.actividentity.com/")>  _
    Public Enum OrderDirection
        
        '''<remarks/>
        Ascending
        
        '''<remarks/>
        Descending
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://smo.iasp.service.actividentity.com/")>  _
    Public Enum SecurityModuleComponentEnum
        
        '''<remarks/>
        id
        
        '''<remarks/>
        type
        
        '''<remarks/>
        state
        
        '''<remarks/>
        created
        
        '''<remarks/>
        modified
        
        '''<remarks/>
        applications
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://smo.iasp.service.actividentity.com/")>  _
    Public Enum SecurityModuleEnum
        
        '''<remarks/>
        id
        
        '''<remarks/>
        type
        
        '''<remarks/>
        state
        
        '''<remarks/>
        created
        
        '''<remarks/>
        modified
        
        '''<remarks/>
        validityStart
        
        '''<remarks/>
        validityEnd
        
        '''<remarks/>
        aliases
        
        '''<remarks/>
        securityModuleComponents
        
        '''<remarks/>
        parentWalletAlias
    End Enum
End Namespace
