' Implements a client proxy for a security-module management service on top of ClientBase, which
' owns the channel and its lifetime. Each operation appears twice. One is an interface
' implementation that takes a whole request message and hands it unchanged to MyBase.Channel. The
' other is a convenience overload that builds that request from plain arguments, calls the
' implementation through the interface, and returns one field of the response. Callers choose a
' constructor that matches their endpoint setup and should close or abort the client when
' finished.
Option Strict On
Option Explicit On


Namespace SecurityModuleManagerImpl
    
    ''' <summary>
    ''' The debugger attribute makes stepping over calls skip these members, so stepping lands in
    ''' service code or back in the caller.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    Public Class SecurityModuleManagerServiceClient
        Inherits System.ServiceModel.ClientBase(Of PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService)
        Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService
        
        ''' <summary>
        ''' Reads the endpoint for this contract from application configuration; ClientBase fails if
        ''' it finds none, or more than one, to choose from.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the configured endpoint element whose name matches, for setups that declare
        ''' several endpoints for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the binding and behaviors of the named configured endpoint but sends calls to the
        ''' given address instead of the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file at all, because both the binding and the address are
        ''' supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Advanced browsability hides this message-level member from default IntelliSense,
        ''' steering callers to the argument-based overload below.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SecurityModuleManagerService_deleteSecurityModule(ByVal request As PamSdk.SecurityModuleManagerImpl.deleteSecurityModuleRequest) As PamSdk.SecurityModuleManagerImpl.deleteSecurityModuleResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.deleteSecurityModule
            Return MyBase.Channel.deleteSecurityModule(request)
        End Function
        
        ''' <summary>
        ''' Wraps the reference in a request and sends it. The response is received but ignored, so
        ''' success means only that no exception came back from the channel.
        ''' </summary>
        Public Sub deleteSecurityModule(ByVal smoRef As PamSdk.SecurityModuleManagerImpl.SecurityModuleRef)
            Dim inValue As PamSdk.SecurityModuleManagerImpl.deleteSecurityModuleRequest = New PamSdk.SecurityModuleManagerImpl.deleteSecurityModuleRequest()
            inValue.smoRef = smoRef
            ' Casting Me to the interface routes the call to the Implements member whatever its
            ' public name is; the request-taking method here is named differently from this
            ' overload.
            Dim retVal As PamSdk.SecurityModuleManagerImpl.deleteSecurityModuleResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).deleteSecurityModule(inValue)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SecurityModuleManagerService_findSecurityModulesSize(ByVal request As PamSdk.SecurityModuleManagerImpl.findSecurityModulesSizeRequest) As PamSdk.SecurityModuleManagerImpl.findSecurityModulesSizeResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.findSecurityModulesSize
            Return MyBase.Channel.findSecurityModulesSize(request)
        End Function
        
        ''' <summary>
        ''' Returns the service's count of modules matching the criterion, taken from the response's
        ''' size field; the criterion is passed through without any check.
        ''' </summary>
        Public Function findSecurityModulesSize(ByVal criterion As PamSdk.SecurityModuleManagerImpl.Criterion) As Long
            Dim inValue As PamSdk.SecurityModuleManagerImpl.findSecurityModulesSizeRequest = New PamSdk.SecurityModuleManagerImpl.findSecurityModulesSizeRequest()
            inValue.criterion = criterion
            Dim retVal As PamSdk.SecurityModuleManagerImpl.findSecurityModulesSizeResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).findSecurityModulesSize(inValue)
            Return retVal.size
        End Function
        
        ''' <summary>
        ''' Unlike most operations, this implementation keeps the plain operation name; it coexists
        ''' with the overload below only because their parameter lists differ.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function findSecurityModuleIds(ByVal request As PamSdk.SecurityModuleManagerImpl.findSecurityModuleIdsRequest) As PamSdk.SecurityModuleManagerImpl.findSecurityModuleIdsResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.findSecurityModuleIds
            Return MyBase.Channel.findSecurityModuleIds(request)
        End Function
        
        ''' <summary>
        ''' Copies criterion, ordering, index and pageSize into the request exactly as given. No
        ''' range or null checks happen here, so any limits on these values are enforced only by the
        ''' service.
        ''' </summary>
        Public Function findSecurityModuleIds(ByVal criterion As PamSdk.SecurityModuleManagerImpl.Criterion, ByVal ordering() As PamSdk.SecurityModuleManagerImpl.Order, ByVal index As Long, ByVal pageSize As Long) As PamSdk.SecurityModuleManagerImpl.SecurityModuleId()
            Dim inValue As PamSdk.SecurityModuleManagerImpl.findSecurityModuleIdsRequest = New PamSdk.SecurityModuleManagerImpl.findSecurityModuleIdsRequest()
            inValue.criterion = criterion
            inValue.ordering = ordering
            inValue.index = index
            inValue.pageSize = pageSize
            ' The interface cast is needed here because, without it, overload resolution would
            ' pick between the two public findSecurityModuleIds methods; the cast makes the
            ' message-level path explicit.
            Dim retVal As PamSdk.SecurityModuleManagerImpl.findSecurityModuleIdsResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).findSecurityModuleIds(inValue)
            ' Returns the response's id array as deserialized; nothing here guards against the
            ' field being absent.
            Return retVal.securityModuleIds
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function findSecurityModules(ByVal request As PamSdk.SecurityModuleManagerImpl.findSecurityModulesRequest) As PamSdk.SecurityModuleManagerImpl.findSecurityModulesResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.findSecurityModules
            Return MyBase.Channel.findSecurityModules(request)
        End Function
        
        ''' <summary>
        ''' Same request shape as findSecurityModuleIds, but it returns full module objects rather
        ''' than ids. For example, if the service caps results at pageSize and
        ''' findSecurityModulesSize reports 45 with pageSize 20, a caller needs three calls to
        ''' collect every module.
        ''' </summary>
        Public Function findSecurityModules(ByVal criterion As PamSdk.SecurityModuleManagerImpl.Criterion, ByVal ordering() As PamSdk.SecurityModuleManagerImpl.Order, ByVal index As Long, ByVal pageSize As Long) As PamSdk.SecurityModuleManagerImpl.SecurityModule()
            Dim inValue As PamSdk.SecurityModuleManagerImpl.findSecurityModulesRequest = New PamSdk.SecurityModuleManagerImpl.findSecurityModulesRequest()
            inValue.criterion = criterion
            inValue.ordering = ordering
            inValue.index = index
            inValue.pageSize = pageSize
            Dim retVal As PamSdk.SecurityModuleManagerImpl.findSecurityModulesResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).findSecurityModules(inValue)
            Return retVal.securityModules
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SecurityModuleManagerService_getSecurityModule(ByVal request As PamSdk.SecurityModuleManagerImpl.getSecurityModuleRequest) As PamSdk.SecurityModuleManagerImpl.getSecurityModuleResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.getSecurityModule
            Return MyBase.Channel.getSecurityModule(request)
        End Function
        
        ''' <summary>
        ''' Fetches one module by reference; the result is the securityModule field of the response,
        ''' unwrapped without checks.
        ''' </summary>
        Public Function getSecurityModule(ByVal smoRef As PamSdk.SecurityModuleManagerImpl.SecurityModuleRef) As PamSdk.SecurityModuleManagerImpl.SecurityModule
            Dim inValue As PamSdk.SecurityModuleManagerImpl.getSecurityModuleRequest = New PamSdk.SecurityModuleManagerImpl.getSecurityModuleRequest()
            inValue.smoRef = smoRef
            Dim retVal As PamSdk.SecurityModuleManagerImpl.getSecurityModuleResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).getSecurityModule(inValue)
            Return retVal.securityModule
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SecurityModuleManagerService_importSecurityModule(ByVal request As PamSdk.SecurityModuleManagerImpl.importSecurityModuleRequest) As PamSdk.SecurityModuleManagerImpl.importSecurityModuleResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.importSecurityModule
            Return MyBase.Channel.importSecurityModule(request)
        End Function
        
        ''' <summary>
        ''' Accepts the same serializable form that exportSecurityModule returns, so an exported
        ''' module can be passed straight back in. It returns the id the service reports for the
        ''' imported module.
        ''' </summary>
        Public Function importSecurityModule(ByVal securityModule As PamSdk.SecurityModuleManagerImpl.SerializableSecurityModule) As PamSdk.SecurityModuleManagerImpl.SecurityModuleId
            Dim inValue As PamSdk.SecurityModuleManagerImpl.importSecurityModuleRequest = New PamSdk.SecurityModuleManagerImpl.importSecurityModuleRequest()
            inValue.securityModule = securityModule
            Dim retVal As PamSdk.SecurityModuleManagerImpl.importSecurityModuleResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).importSecurityModule(inValue)
            Return retVal.securityModuleId
        End Function
        
        ''' <summary>
        ''' This implementation also keeps the plain operation name, since the Sub below takes a
        ''' reference and a string instead of a request.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function performProcess(ByVal request As PamSdk.SecurityModuleManagerImpl.performProcessRequest) As PamSdk.SecurityModuleManagerImpl.performProcessResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.performProcess
            Return MyBase.Channel.performProcess(request)
        End Function
        
        ''' <summary>
        ''' Forwards the process string and module reference to the service without validation. The
        ''' response is discarded, so the caller learns of failure only through an exception.
        ''' </summary>
        Public Sub performProcess(ByVal smoRef As PamSdk.SecurityModuleManagerImpl.SecurityModuleRef, ByVal process As String)
            Dim inValue As PamSdk.SecurityModuleManagerImpl.performProcessRequest = New PamSdk.SecurityModuleManagerImpl.performProcessRequest()
            inValue.smoRef = smoRef
            inValue.process = process
            Dim retVal As PamSdk.SecurityModuleManagerImpl.performProcessResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).performProcess(inValue)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SecurityModuleManagerService_exportSecurityModule(ByVal request As PamSdk.SecurityModuleManagerImpl.exportSecurityModuleRequest) As PamSdk.SecurityModuleManagerImpl.exportSecurityModuleResponse Implements PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService.exportSecurityModule
            Return MyBase.Channel.exportSecurityModule(request)
        End Function
        
        ''' <summary>
        ''' Returns the module in its serializable form, the type importSecurityModule accepts, read
        ''' from the response's serializableSecurityModule field.
        ''' </summary>
        Public Function exportSecurityModule(ByVal smoRef As PamSdk.SecurityModuleManagerImpl.SecurityModuleRef) As PamSdk.SecurityModuleManagerImpl.SerializableSecurityModule
            Dim inValue As PamSdk.SecurityModuleManagerImpl.exportSecurityModuleRequest = New PamSdk.SecurityModuleManagerImpl.exportSecurityModuleRequest()
            inValue.smoRef = smoRef
            Dim retVal As PamSdk.SecurityModuleManagerImpl.exportSecurityModuleResponse = CType(Me,PamSdk.SecurityModuleManagerImpl.SecurityModuleManagerService).exportSecurityModule(inValue)
            Return retVal.serializableSecurityModule
        End Function
    End Class
End Namespace
