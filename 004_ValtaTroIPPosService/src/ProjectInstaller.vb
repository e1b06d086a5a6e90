' Installer type for the service; its constructor only calls InitializeComponent.
Imports System.Configuration.Install

Public Class ProjectInstaller

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
