Imports System.ServiceProcess
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Configuration.Install
''' <summary>
''' Runs the data sync service either under the Windows service manager or as a console program, and
''' installs or uninstalls itself from the command line. Main picks the mode from
''' Environment.UserInteractive and the first argument. Both run modes go through OnStartFunction,
''' which builds a WCF ServiceHost for DataSyncService on a duplex HTTP binding, and through OnStop,
''' which shuts that host down. The host's lifecycle events are only logged. serviceHost holds one
''' host at a time: starting closes any previous host, and stopping clears the field.
''' </summary>
Public Class DataSyncWindowsService
    Inherits System.ServiceProcess.ServiceBase

    Public serviceHost As ServiceHost = Nothing

    Public Sub New()
        MyBase.New()
        Me.ServiceName = "LanleVel Data Sync Service"

    End Sub

    ' The main entry point for the process
    <STAThread()>
    Shared Sub Main(ByVal args() As String)
        'Check if the application is running on windows console.  If so, assume you are installing. Otherwise, Start service
        If Environment.UserInteractive Then
            ' Only the first argument counts: "-i" installs and "-u" uninstalls in any letter
            ' case, and anything else prints an error. With no arguments, an interactive start
            ' runs the service in the console.
            If Not args Is Nothing AndAlso args.Length > 0 Then
                If args(0).Equals("-i", StringComparison.OrdinalIgnoreCase) Then
                    clsSelfInstaller.InstallMe()
                ElseIf args(0).Equals("-u", StringComparison.OrdinalIgnoreCase) Then
                    clsSelfInstaller.UninstallMe()
                Else
                    Console.WriteLine("Invalid argument!")
                End If
                'Exit from the console
            Else
                RunAsAConsole(args) 'some console based app
            End If
        Else
            RunAsAService()
        End If
    End Sub

    ''' <summary>
    ''' Calls OnStart and OnStop directly, bypassing the service manager, and keeps the host open
    ''' until Enter is pressed.
    ''' </summary>
    Public Shared Sub RunAsAConsole(args As String())
        Dim service As New DataSyncWindowsService
        service.OnStart(args)
        Console.WriteLine("Service started - press Enter to stop...")
        Console.ReadLine()
        service.OnStop()
    End Sub

    Public Shared Sub RunAsAService()
        ServiceBase.Run(New DataSyncWindowsService)

    End Sub

    '
    ' The Start method is called when the service is started.
    '
    Protected Overrides Sub OnStart(ByVal args As String())
        OnStartFunction(args)
    End Sub


    '
    ' Main functional entry point of your service. Create and start the service host here.
    '
    Private Sub OnStartFunction(ByVal args As String())
        Try
            ' A leftover host is closed before the new one is built, so a repeated start does not
            ' keep two hosts on the same address.
            If serviceHost IsNot Nothing Then
                serviceHost.Close()
                serviceHost = Nothing
            End If

            ' Create a ServiceHost for the DataSyncService type and provide the base address.
            Dim baseAddress As New Uri("http://localhost:8730/lanlevel/server")

            serviceHost = New ServiceHost(GetType(DataSyncService), baseAddress)

            AddHandler serviceHost.Opening, AddressOf serviceHost_Opening
            AddHandler serviceHost.Opened, AddressOf serviceHost_Opened
            AddHandler serviceHost.Faulted, AddressOf serviceHost_Faulted
            AddHandler serviceHost.UnknownMessageReceived, AddressOf serviceHost_UnknownMessageReceived
            AddHandler serviceHost.Closing, AddressOf serviceHost_Closing
            AddHandler serviceHost.Closed, AddressOf serviceHost_Closed

            ' Enable metadata exchange.
            Dim smb As New ServiceMetadataBehavior()
            ' Serves the service description over HTTP GET at the base address.
            smb.HttpGetEnabled = True
            smb.MetadataExporter.PolicyVersion = PolicyVersion.Policy15
            serviceHost.Description.Behaviors.Add(smb)

            Dim reliableSession As New ReliableSession()
            ' TimeSpan.Parse reads this as days.hours:minutes:seconds.fraction, which is about 24
            ' days and 20 hours. The same value also sets the binding's receive and send timeouts.
            reliableSession.InactivityTimeout = TimeSpan.Parse("24.20:31:23.6470000")
            reliableSession.Ordered = True

            ' WSDualHttpBinding lets the service call clients back, which the callback channel in
            ' Register relies on. Security is off, and incoming messages may be up to
            ' Integer.MaxValue bytes.
            Dim dualBinding As New System.ServiceModel.WSDualHttpBinding(System.ServiceModel.WSDualHttpSecurityMode.None)
            dualBinding.MaxReceivedMessageSize = Integer.MaxValue
            dualBinding.ReceiveTimeout = TimeSpan.Parse("24.20:31:23.6470000")
            dualBinding.SendTimeout = TimeSpan.Parse("24.20:31:23.6470000")
            dualBinding.ReliableSession = reliableSession

            ' Open the  service host to accept incoming calls
            serviceHost.AddServiceEndpoint(GetType(IDataSync), dualBinding, "")

            ' The empty endpoint address places the IDataSync endpoint at the base address itself.
            ' Any failure while opening reaches the Catch.
            serviceHost.Open()
        Catch ex As Exception
            WriteToEventLog("Cannot Start Service: " & ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
            ' The service manager then reports that the service did not start.
            Throw
        End Try
    End Sub

    Private Sub serviceHost_Closed(sender As [Object], e As EventArgs)
        WriteToEventLog("Service Host Closed", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    Private Sub serviceHost_Closing(sender As Object, e As EventArgs)
        WriteToEventLog("Service Host Closing", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    Private Sub serviceHost_Faulted(sender As Object, e As EventArgs)
        WriteToEventLog("Service Host Faulted", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    Private Sub serviceHost_Opened(sender As Object, e As EventArgs)
        WriteToEventLog("Service Host Opened", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    Private Sub serviceHost_Opening(sender As Object, e As EventArgs)
        WriteToEventLog("Service Host Opening", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    Private Sub serviceHost_UnknownMessageReceived(sender As Object, e As UnknownMessageReceivedEventArgs)
        WriteToEventLog("Service Host UnknownMessageReceived", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    Protected Overrides Sub OnStop()
        If Not serviceHost Is Nothing Then
            ' A host that failed to open is faulted and cannot be closed, only aborted.
            If serviceHost.State = CommunicationState.Faulted Then serviceHost.Abort() Else serviceHost.Close()
            ' Cleared so that a later start builds a new host and a repeated OnStop does nothing.
            serviceHost = Nothing
        End If
    End Sub

End Class
