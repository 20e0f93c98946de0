Option Explicit On

''' <summary>
''' The Windows service that hosts the components: OnStart runs ServiceFunctions.RunService on its
''' own thread, OnStop and OnShutdown ask it to stop and wait for the components to shut down.
''' </summary>
Public Class CCServerService
    Inherits ServiceProcess.ServiceBase

    Private m_thService As Threading.Thread

    Public Sub New()
        ServiceName = MyGlobals.APP_NAME
        CanShutdown = True
    End Sub

    Public Shared Sub Main()
        ServiceProcess.ServiceBase.Run(New CCServerService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        m_thService = New Threading.Thread(AddressOf ServiceFunctions.RunService)
        m_thService.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ServiceFunctions.DoServerShutdown(False)
        m_thService.Join()
    End Sub

    Protected Overrides Sub OnShutdown()
        ServiceFunctions.DoServerShutdown(True)
        m_thService.Join()
    End Sub
End Class
