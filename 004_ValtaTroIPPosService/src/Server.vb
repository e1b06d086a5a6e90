Imports System.ServiceModel
Imports System.ServiceModel.Web

Public Class Server
    Private Shared Active As Boolean
    Private Shared host As ServiceHost
    Private Shared serviceProperties As Properties

    Public Shared ReadOnly Property IsAlive() As Boolean
        Get
            Return Active
        End Get
    End Property

    Public Shared Sub Start()
        Logger.Debug("Service starting ... ")
        serviceProperties = Properties.Load()
        serviceProperties.Save()
        Server.host = New CorsEnabledWebServiceHost(GetType(PosWebService), New Uri() {New Uri(String.Format("http://localhost:{0}/", serviceProperties.Port))})
        Dim binding = New WebHttpBinding()

        ' None means plain HTTP, with no TLS and no transport credentials.
        binding.Security.Mode = WebHttpSecurityMode.None
        Server.host.AddServiceEndpoint(GetType(IPosWebService), binding, "")

        Server.host.Open()
        ' Active is set once the host is open, so IsAlive reads False if Open throws.
        Server.Active = True
        Logger.Debug("Service is started.")
    End Sub

    Public Shared Sub [Stop]()
        Logger.Info("Service is stoping ...")
        ' Active is cleared before Close, so IsAlive already reads False while the host is
        ' shutting down.
        Server.Active = False

        If Server.host IsNot Nothing Then
            Server.host.Close()
            ' Clearing the reference makes a second Stop skip Close.
            Server.host = Nothing
        End If
        Logger.Info("Service is stopped.")
    End Sub
End Class
