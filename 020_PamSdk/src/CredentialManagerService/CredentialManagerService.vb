' Defines the SOAP message shapes for a remote credential service and a client proxy that sends
' them. Each request and response class wraps its fields in an element named after the operation,
' in the service namespace, and writes the fields as unqualified child elements in their Order
' sequence. The client's plain methods copy their arguments into a new request object and call the
' matching contract method through a cast of Me to the service interface. That implementation
' forwards the request over the channel held by the ClientBase base class. Where the reply has a
' body field, that field is handed back to the caller unchanged.
Option Strict On
Option Explicit On


Namespace CredentialManagerService
    
    ''' <summary>
    ''' IsWrapped puts every body member inside one element named by WrapperName in
    ''' WrapperNamespace, so changing either string changes the XML the service must accept.
    ''' DebuggerStepThrough makes the debugger step over these members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="deleteCredentials", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class deleteCredentialsRequest
        
        ''' <summary>
        ''' XmlElementAttribute on an array writes each entry as its own sibling credentialIds
        ''' element, with no enclosing array element. IsNullable lets a Nothing entry go out as an
        ''' xsi:nil element. Unqualified form keeps the child elements outside the wrapper's
        ''' namespace.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute("credentialIds", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public credentialIds() As CredentialId
        
        ''' <summary>
        ''' The serializer needs this parameterless constructor to create the object before it fills
        ''' the field. credentialIds stays Nothing until it is set.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the caller's array reference, not a copy, so changes made to that array before
        ''' sending show up in the message.
        ''' </summary>
        Public Sub New(ByVal credentialIds() As CredentialId)
            MyBase.New
            Me.credentialIds = credentialIds
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same body layout as findCredentialsRequest; only the wrapper element name differs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="findCredentialIds", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class findCredentialIdsRequest
        
        ''' <summary>
        ''' criterion is sent first (Order 0). IsNullable is not set, so a Nothing criterion is left
        ''' out of the body rather than sent as nil.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public criterion As Criterion
        
        ''' <summary>
        ''' The ordering entries follow criterion as repeated ordering elements. An empty or Nothing
        ''' array produces no ordering elements at all.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute("ordering", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public ordering() As Order
        
        ''' <summary>
        ''' index is a Long value type, so it is always written. If the caller never set it, 0 is
        ''' sent, and there is no way to leave it out of the message.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public index As Long
        
        ''' <summary>
        ''' pageSize is also always sent. A request built with the parameterless constructor carries
        ''' pageSize 0, and the remote side decides what 0 means.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=3),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public pageSize As Long
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Fills the fields in the same sequence as their Order values. For example, criterion c,
        ''' ordering Nothing, index 100 and pageSize 25 give a body of criterion, then index 100,
        ''' then pageSize 25, with no ordering elements.
        ''' </summary>
        Public Sub New(ByVal criterion As Criterion, ByVal ordering() As Order, ByVal index As Long, ByVal pageSize As Long)
            MyBase.New
            Me.criterion = criterion
            Me.ordering = ordering
            Me.index = index
            Me.pageSize = pageSize
        End Sub
    End Class
    
    ''' <summary>
    ''' The reply arrives inside a findCredentialIdsResponse element, and the deserializer reads
    ''' each credentialIds element under it into the array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="findCredentialIdsResponse", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class findCredentialIdsResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute("credentialIds", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public credentialIds() As CredentialId
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal credentialIds() As CredentialId)
            MyBase.New
            Me.credentialIds = credentialIds
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same four fields and Order sequence as findCredentialIdsRequest, but its response
    ''' holds full Credential objects instead of ids.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="findCredentials", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class findCredentialsRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public criterion As Criterion
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute("ordering", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public ordering() As Order
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public index As Long
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=3),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public pageSize As Long
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal criterion As Criterion, ByVal ordering() As Order, ByVal index As Long, ByVal pageSize As Long)
            MyBase.New
            Me.criterion = criterion
            Me.ordering = ordering
            Me.index = index
            Me.pageSize = pageSize
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="findCredentialsResponse", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class findCredentialsResponse
        
        ''' <summary>
        ''' Each returned Credential arrives as a separate credentials element, and the array keeps
        ''' them in the order they appear in the reply.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute("credentials", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public credentials() As Credential
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal credentials() As Credential)
            MyBase.New
            Me.credentials = credentials
        End Sub
    End Class
    
    ''' <summary>
    ''' Requests credentials by id, so its body is only the credentialIds list, laid out as in
    ''' deleteCredentialsRequest.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="getCredentials", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class getCredentialsRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute("credentialIds", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public credentialIds() As CredentialId
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal credentialIds() As CredentialId)
            MyBase.New
            Me.credentialIds = credentialIds
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="getCredentialsResponse", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class getCredentialsResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute("credentials", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public credentials() As Credential
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal credentials() As Credential)
            MyBase.New
            Me.credentials = credentials
        End Sub
    End Class
    
    ''' <summary>
    ''' Holds one CredentialId, sent as a single credentialIds element, followed by the process
    ''' string and then the parameters list.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="performProcess", WrapperNamespace:="http://credential.iasp.service.actividentity.com", IsWrapped:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class performProcessRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public credentialIds As CredentialId
        
        ''' <summary>
        ''' process is a plain string. IsNullable is not set, so a Nothing value is left out of the
        ''' body.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public process As String
        
        ''' <summary>
        ''' The parameters follow process as repeated parameters elements, one for each Parameter.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://credential.iasp.service.actividentity.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute("parameters", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public parameters() As Parameter
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal credentialIds As CredentialId, ByVal process As String, ByVal parameters() As Parameter)
            MyBase.New
            Me.credentialIds = credentialIds
            Me.process = process
            Me.parameters = parameters
        End Sub
    End Class
    
    ''' <summary>
    ''' ClientBase supplies the channel and its Open, Close and Abort lifetime, and this class
    ''' carries out the contract by forwarding to that channel. The first operation call opens the
    ''' channel if the caller has not opened it. Each operation has an advanced member that takes
    ''' and returns message objects, and a plain member that takes ordinary arguments.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class CredentialManagerServiceClient
        Inherits System.ServiceModel.ClientBase(Of PamSdk.CredentialManagerService.CredentialManagerService)
        Implements PamSdk.CredentialManagerService.CredentialManagerService
        
        ''' <summary>
        ''' Uses the endpoint configured for this contract in the application configuration.
        ''' ClientBase throws if there is no such endpoint, or if there is more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the endpoint entry with this name from the configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes the binding and behaviours from the named entry but sends to remoteAddress instead
        ''' of the configured address.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file, because the binding and address are supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' This member carries out the contract's deleteCredentials under a different name, and the
        ''' Advanced browsable state hides it from IntelliSense. It passes the message object
        ''' straight to Channel, so exceptions from the channel reach the caller.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function CredentialManagerService_deleteCredentials(ByVal request As PamSdk.CredentialManagerService.deleteCredentialsRequest) As PamSdk.CredentialManagerService.deleteCredentialsResponse Implements PamSdk.CredentialManagerService.CredentialManagerService.deleteCredentials
            Return MyBase.Channel.deleteCredentials(request)
        End Function
        
        ''' <summary>
        ''' Calls through CType(Me, ...) so that the interface method above runs. The reply is not
        ''' passed on, so success shows only as the call returning without an exception.
        ''' </summary>
        Public Sub deleteCredentials(ByVal credentialIds() As PamSdk.CredentialManagerService.CredentialId)
            Dim inValue As PamSdk.CredentialManagerService.deleteCredentialsRequest = New PamSdk.CredentialManagerService.deleteCredentialsRequest()
            inValue.credentialIds = credentialIds
            Dim retVal As PamSdk.CredentialManagerService.deleteCredentialsResponse = CType(Me,PamSdk.CredentialManagerService.CredentialManagerService).deleteCredentials(inValue)
        End Sub
        
        ''' <summary>
        ''' Forwards the count request over the channel in the same way as the other advanced
        ''' members.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function CredentialManagerService_findCredentialsSize(ByVal request As PamSdk.CredentialManagerService.findCredentialsSizeRequest) As PamSdk.CredentialManagerService.findCredentialsSizeResponse Implements PamSdk.CredentialManagerService.CredentialManagerService.findCredentialsSize
            Return MyBase.Channel.findCredentialsSize(request)
        End Function
        
        ''' <summary>
        ''' Only the criterion is sent, with no ordering or paging fields. The Long in the reply's
        ''' size field is returned as it is.
        ''' </summary>
        Public Function findCredentialsSize(ByVal criterion As PamSdk.CredentialManagerService.Criterion) As Long
            Dim inValue As PamSdk.CredentialManagerService.findCredentialsSizeRequest = New PamSdk.CredentialManagerService.findCredentialsSizeRequest()
            inValue.criterion = criterion
            Dim retVal As PamSdk.CredentialManagerService.findCredentialsSizeResponse = CType(Me,PamSdk.CredentialManagerService.CredentialManagerService).findCredentialsSize(inValue)
            Return retVal.size
        End Function
        
        ''' <summary>
        ''' This contract method keeps its own name, and the plain method below overloads it. VB
        ''' tells the two apart by their parameter lists, and the interface cast in the plain
        ''' overload resolves to this one.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function findCredentialIds(ByVal request As PamSdk.CredentialManagerService.findCredentialIdsRequest) As PamSdk.CredentialManagerService.findCredentialIdsResponse Implements PamSdk.CredentialManagerService.CredentialManagerService.findCredentialIds
            Return MyBase.Channel.findCredentialIds(request)
        End Function
        
        ''' <summary>
        ''' For example, findCredentialIds(c, Nothing, 0, 20) builds a request with criterion c, no
        ''' ordering elements, index 0 and pageSize 20. It sends that request and returns the
        ''' credentialIds array from the reply.
        ''' </summary>
        Public Function findCredentialIds(ByVal criterion As PamSdk.CredentialManagerService.Criterion, ByVal ordering() As PamSdk.CredentialManagerService.Order, ByVal index As Long, ByVal pageSize As Long) As PamSdk.CredentialManagerService.CredentialId()
            Dim inValue As PamSdk.CredentialManagerService.findCredentialIdsRequest = New PamSdk.CredentialManagerService.findCredentialIdsRequest()
            inValue.criterion = criterion
            inValue.ordering = ordering
            inValue.index = index
            inValue.pageSize = pageSize
            Dim retVal As PamSdk.CredentialManagerService.findCredentialIdsResponse = CType(Me,PamSdk.CredentialManagerService.CredentialManagerService).findCredentialIds(inValue)
            ' The array is returned with no null check, so whatever the deserializer produced
            ' reaches the caller, including Nothing.
            Return retVal.credentialIds
        End Function
        
        ''' <summary>
        ''' Follows the same overload pattern as findCredentialIds, with the interface cast in the
        ''' plain overload landing here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function findCredentials(ByVal request As PamSdk.CredentialManagerService.findCredentialsRequest) As PamSdk.CredentialManagerService.findCredentialsResponse Implements PamSdk.CredentialManagerService.CredentialManagerService.findCredentials
            Return MyBase.Channel.findCredentials(request)
        End Function
        
        ''' <summary>
        ''' Takes the same criterion, ordering, index and pageSize as findCredentialIds, but one
        ''' round trip returns whole Credential records instead of their ids.
        ''' </summary>
        Public Function findCredentials(ByVal criterion As PamSdk.CredentialManagerService.Criterion, ByVal ordering() As PamSdk.CredentialManagerService.Order, ByVal index As Long, ByVal pageSize As Long) As PamSdk.CredentialManagerService.Credential()
            Dim inValue As PamSdk.CredentialManagerService.findCredentialsRequest = New PamSdk.CredentialManagerService.findCredentialsRequest()
            inValue.criterion = criterion
            inValue.ordering = ordering
            inValue.index = index
            inValue.pageSize = pageSize
            Dim retVal As PamSdk.CredentialManagerService.findCredentialsResponse = CType(Me,PamSdk.CredentialManagerService.CredentialManagerService).findCredentials(inValue)
            Return retVal.credentials
        End Function
        
        ''' <summary>
        ''' Forwards the lookup by id over the channel. Channel exceptions are not caught.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function CredentialManagerService_getCredentials(ByVal request As PamSdk.CredentialManagerService.getCredentialsRequest) As PamSdk.CredentialManagerService.getCredentialsResponse Implements PamSdk.CredentialManagerService.CredentialManagerService.getCredentials
            Return MyBase.Channel.getCredentials(request)
        End Function
        
        ''' <summary>
        ''' Wraps the ids in a getCredentialsRequest and returns the reply's credentials array,
        ''' again without a null check.
        ''' </summary>
        Public Function getCredentials(ByVal credentialIds() As PamSdk.CredentialManagerService.CredentialId) As PamSdk.CredentialManagerService.Credential()
            Dim inValue As PamSdk.CredentialManagerService.getCredentialsRequest = New PamSdk.CredentialManagerService.getCredentialsRequest()
            inValue.credentialIds = credentialIds
            Dim retVal As PamSdk.CredentialManagerService.getCredentialsResponse = CType(Me,PamSdk.CredentialManagerService.CredentialManagerService).getCredentials(inValue)
            Return retVal.credentials
        End Function
        
        ''' <summary>
        ''' This contract method also shares its name with the plain overload below, and the cast in
        ''' that overload calls this one.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function performProcess(ByVal request As PamSdk.CredentialManagerService.performProcessRequest) As PamSdk.CredentialManagerService.performProcessResponse Implements PamSdk.CredentialManagerService.CredentialManagerService.performProcess
            Return MyBase.Channel.performProcess(request)
        End Function
        
        ''' <summary>
        ''' Sends one process request for a single credential, passing the process name and
        ''' parameters through untouched. As with deleteCredentials, nothing from the reply is
        ''' returned.
        ''' </summary>
        Public Sub performProcess(ByVal credentialIds As PamSdk.CredentialManagerService.CredentialId, ByVal process As String, ByVal parameters() As PamSdk.CredentialManagerService.Parameter)
            Dim inValue As PamSdk.CredentialManagerService.performProcessRequest = New PamSdk.CredentialManagerService.performProcessRequest()
            inValue.credentialIds = credentialIds
            inValue.process = process
            inValue.parameters = parameters
            Dim retVal As PamSdk.CredentialManagerService.performProcessResponse = CType(Me,PamSdk.CredentialManagerService.CredentialManagerService).performProcess(inValue)
        End Sub
        
        ''' <summary>
        ''' Forwards the update message over the channel unchanged.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function CredentialManagerService_updateCredential(ByVal request As PamSdk.CredentialManagerService.updateCredentialRequest) As PamSdk.CredentialManagerService.updateCredentialResponse Implements PamSdk.CredentialManagerService.CredentialManagerService.updateCredential
            Return MyBase.Channel.updateCredential(request)
        End Function
        
        ''' <summary>
        ''' arg0 is the whole Credential to send, and it is carried in the arg0 field of
        ''' updateCredentialRequest. The reply is not passed on, so success shows only as the call
        ''' returning without an exception.
        ''' </summary>
        Public Sub updateCredential(ByVal arg0 As PamSdk.CredentialManagerService.Credential)
            Dim inValue As PamSdk.CredentialManagerService.updateCredentialRequest = New PamSdk.CredentialManagerService.updateCredentialRequest()
            inValue.arg0 = arg0
            Dim retVal As PamSdk.CredentialManagerService.updateCredentialResponse = CType(Me,PamSdk.CredentialManagerService.CredentialManagerService).updateCredential(inValue)
        End Sub
    End Class
End Namespace
