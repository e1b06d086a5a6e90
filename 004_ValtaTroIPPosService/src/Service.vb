''' <summary>
''' The Windows service that ProjectInstaller installs as ValtaTroIPPosSvc: starting it starts the
''' web host, stopping it closes the host.
''' </summary>
Public Class PosService
    Inherits ServiceProcess.ServiceBase

    Public Sub New()
        ServiceName = "ValtaTroIPPosSvc"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Server.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Server.Stop()
    End Sub

    Public Shared Sub Main()
        ServiceProcess.ServiceBase.Run(New PosService())
    End Sub
End Class
