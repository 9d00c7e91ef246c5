' Registers the program as a LocalSystem Windows service with delayed automatic start, then starts
' it once installation completes.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer

    Dim process As ServiceProcessInstaller
    Dim service As ServiceInstaller

    Sub New()
        process = New ServiceProcessInstaller()
        process.Account = ServiceAccount.LocalSystem

        service = New ServiceInstaller()
        service.ServiceName = "LanleVel Data Sync Service"
        service.StartType = ServiceStartMode.Automatic
        service.Description = "Manages syncing of LanleVel Data"
        service.DelayedAutoStart = True

        ' Automatic start only triggers at boot, so this starts the service immediately after
        ' install.
        AddHandler service.AfterInstall, AddressOf ProjectInstaller_AfterInstall

        Me.Installers.Add(process)
        Me.Installers.Add(service)
    End Sub

    Private Sub ProjectInstaller_AfterInstall()
        ' Start returns without waiting for the Running state; the controller is disposed
        ' afterwards.
        Using sc As New ServiceController(service.ServiceName)
            sc.Start()
        End Using
    End Sub

End Class
