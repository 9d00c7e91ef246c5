Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceProcess
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.ServiceModel.Channels
Imports Newtonsoft.Json
Imports System.IO.Compression

''' <summary>
''' Hosts one shared service instance: InstanceContextMode.Single with ConcurrencyMode.Multiple
''' sends every client's calls to this object, possibly at the same time. Clients register over a
''' duplex channel and are kept in m_callbackList, and every add and remove on that list happens
''' inside SyncLock. A client leaves the list through Disconnect, or when its channel closes or
''' faults. Data requests go through CachedRefresh, which either pushes the cached DataSet back on
''' the caller's callback or loads fresh data through GetData, which sets the busy flag while it
''' runs. Other calls hand work to myUpdater, read or save My.Settings, or update catalog rows in
''' the local SQLite database.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class DataSyncService
    Implements IDataSync
    Implements IDisposable

    ''' <summary>
    ''' Runs when the service instance is created, and the setup steps run in this fixed order
    ''' before the login. The Nothing check keeps an existing scheduler instead of starting a second
    ''' one.
    ''' </summary>
    Sub New()
        ' Initialize
        WriteToEventLog("Initializing DataSyncService", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        UpgradeSettings()
        InitializeSettings()
        CreateDefaultFolders()
        CheckForServerSoftwareUpdate()

        pmAccess_Login()

        ' Initialize Scheduler if applicable
        If myScheduler Is Nothing Then
            myScheduler = New clsScheduler()
            myScheduler.Start()
        End If
    End Sub

    Sub Handler_SessionEnding(sender As Object, e As Microsoft.Win32.SessionEndingEventArgs)
    End Sub

    Private Sub Handler_PowerModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Keys clients by systemName, so a repeated name reuses its entry and never adds a second one.
    ''' Both the new and the reconnect path hook the session channel's Faulted and Closed events,
    ''' which later remove the entry through RemoveClientMachine.
    ''' </summary>
    Private Sub Register(systemName As String) Implements IDataSync.Register
        WriteToEventLog(String.Format("Register: {0}", systemName), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        SyncLock m_callbackList
            callback = OperationContext.Current.GetCallbackChannel(Of IService1DuplexCallback)()

            AddHandler OperationContext.Current.Channel.Faulted, AddressOf ClientFaulted
            AddHandler OperationContext.Current.Channel.Closed, AddressOf ClientClosed

            client = m_callbackList.Find(Function(c) c.SystemName = systemName)
            If client Is Nothing Then
                ' new client connected to the service
                client = New RegisteredClient
                client.SystemName = systemName
                ' Comes from the incoming message and is an empty string if it cannot be read. A
                ' reconnect keeps this first address.
                client.IPAddress = GetClientAddress()
                client.CallBack = callback
                m_callbackList.Add(client)
                WriteToEventLog(String.Format("Newly Connected: {0} ({1})", systemName, client.IPAddress), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Else
                ' A reconnect comes on a new session, whose channel replaces the old one.
                client.CallBack = callback
                ' The stored callback now points to the new channel. A later Closed or Faulted
                ' event from the old channel therefore no longer matches this entry in
                ' RemoveClientMachine, and the reconnected client stays listed.
                WriteToEventLog(String.Format("Reconnected: {0} ({1})", systemName, client.IPAddress), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If
        End SyncLock
    End Sub

    ' Caching because there are various calls to this function from different places
    Private Sub CachedRefresh() Implements IDataSync.CachedRefresh
        ' The data goes to the client that asked for it.
        callback = OperationContext.Current.GetCallbackChannel(Of IService1DuplexCallback)()
        ' When idle, an expired cache is replaced by an empty DataSet, and an empty DataSet leads
        ' to GetData and an early return with nothing pushed from this method. When busy, the
        ' cache checks are skipped and whatever ds holds is pushed as is. For example, busy True
        ' sends the current data followed by isBusy(True).
        If Not isBusy() Then
            If isCacheExpired() Then
                WriteToEventLog("Cache Expired", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                ds = New DataSet()
            End If
            If ds.Tables.Count = 0 Then
                GetData()
                Return
            Else
                WriteToEventLog("Reading Cache", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If
        End If
        ' Skipped when isFaulted() is True. Otherwise ds travels as XML with its schema as a
        ' separate string, the same pair that Download reads back with ReadXmlSchema and then
        ' ReadXml.
        If Not isFaulted() Then
            callback.PushData(ds.GetXml, ds.GetXmlSchema)
            callback.isBusy(isBusy())
        End If
    End Sub

    ''' <summary>
    ''' Matches by SystemName under the same lock as Register. An unknown name changes nothing and
    ''' logs nothing.
    ''' </summary>
    Private Sub Disconnect(systemName As String) Implements IDataSync.Disconnect
        WriteToEventLog(String.Format("Disconnect: {0}", systemName), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        SyncLock m_callbackList
            Dim client As RegisteredClient = m_callbackList.Find(Function(c) c.SystemName = systemName)
            If Not client Is Nothing Then
                m_callbackList.Remove(client)
                WriteToEventLog(String.Format("Connection {2}: {0} ({1})", client.SystemName, client.IPAddress, "Disconnected"), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                WriteToEventLog("User connected to service: " & m_callbackList.Count, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the caller's address from the remote endpoint message property. Any failure, such as
    ''' that property being absent, is logged and yields an empty string.
    ''' </summary>
    Private Function GetClientAddress() As String
        Try
            Dim messageProperty As MessageProperties = OperationContext.Current.IncomingMessageProperties
            Dim endpointProperty As RemoteEndpointMessageProperty = DirectCast(messageProperty(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)

            Return endpointProperty.Address
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The sender is the channel whose event fired. It is cast to the callback type so
    ''' RemoveClientMachine can compare it against the stored callbacks.
    ''' </summary>
    Private Sub ClientClosed(sender As Object, e As EventArgs)
        Dim remoteClient As IService1DuplexCallback = CType(sender, IService1DuplexCallback)
        RemoveClientMachine(remoteClient, "Closed")
    End Sub

    ''' <summary>
    ''' Same path as ClientClosed, with a different status text in the log.
    ''' </summary>
    Private Sub ClientFaulted(sender As Object, e As EventArgs)
        Dim remoteClient As IService1DuplexCallback = CType(sender, IService1DuplexCallback)
        RemoveClientMachine(remoteClient, "Faulted")
    End Sub

    ''' <summary>
    ''' Matches by reference (Is) rather than by name, so it removes only the entry whose stored
    ''' callback is this exact object. Nothing and unmatched senders are ignored. The lock on
    ''' m_callbackList keeps this from interleaving with Register and Disconnect.
    ''' </summary>
    Private Shared Sub RemoveClientMachine(remoteMachine As IService1DuplexCallback, DisconnectStatus As String)
        If Not remoteMachine Is Nothing Then
            SyncLock m_callbackList
                Dim client As RegisteredClient = m_callbackList.Find(Function(c) c.CallBack Is remoteMachine)

                If Not client Is Nothing Then
                    m_callbackList.Remove(client)
                    WriteToEventLog(String.Format("Connection {2}: {0} ({1})", client.SystemName, client.IPAddress, DisconnectStatus), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    WriteToEventLog("List: " & m_callbackList.Count, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                End If
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Sets the busy flag first and clears it in Finally, so it is cleared on every exit. That
    ''' covers the early return when CheckForServerSoftwareUpdate reports True, a normal load, and
    ''' an exception, which is logged and not passed to the caller.
    ''' </summary>
    Public Sub GetData() Implements IDataSync.GetData
        Try
            ImBusy()
            If CheckForServerSoftwareUpdate() = True Then Return
            ' This is the only place in this class that creates myUpdater. Download,
            ' RemoveCatalogs and RemoveData use it without creating it.
            If myUpdater Is Nothing Then myUpdater = New clsUpdater
            myUpdater.LoadData()
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        Finally
            ImNotBusy()
        End Try
    End Sub

    ''' <summary>
    ''' status is either the exact text "cancel", which stops myUpdater, or XML rows whose schema
    ''' arrives in status_schema. The schema is loaded first so the rows fill the tables it defines.
    ''' Only the first table goes to PrepareDownloads, and a table count of zero, read as False, is
    ''' logged instead. Parse errors are logged, not returned.
    ''' </summary>
    Sub Download(status As String, status_schema As String) Implements IDataSync.Download
        Try
            If status = "cancel" Then
                myUpdater.Cancel()
            Else
                Dim myds As New DataSet
                Dim sr As New StringReader(status_schema)
                myds.ReadXmlSchema(sr)
                sr = New StringReader(status)
                myds.ReadXml(sr)
                If myds.Tables.Count Then
                    myUpdater.PrepareDownloads(myds.Tables(0))
                Else
                    WriteToEventLog("XML Download Table Missing", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                End If
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
    End Sub


    Sub SetCatalogStatus(catalog_ids As String, status_number As Integer) Implements IDataSync.SetCatalogStatus
        SetCatalogsStatus(catalog_ids, 4)
    End Sub

    ''' <summary>
    ''' Logs the current values with a non-empty proxy password shown as "********", then copies
    ''' them as strings into a dictionary that also carries installed_version under ServerVersion.
    ''' If an Add throws, the entries added so far are returned, and the scheduler calls run either
    ''' way.
    ''' </summary>
    Function GetSettings() As Dictionary(Of String, String) Implements IDataSync.GetSettings
        WriteToEventLog(String.Format("Getting Settings{0}{0}EnableSpeedLimit: {1}{0}SpeedLimit: {2}{0}" _
                           & "MemoryCacheSize: {3}{0}ManualProxyConfig: {4}{0}HttpProxy: {5}{0}ProxyPort: {6}{0}ProxyUsername: {7}{0}ProxyPassword: {8}{0}" _
                           & "MaxDownloads: {9}{0}isScheduleEnabled: {10}{0}Schedule: {11}{0}EnterpriseExceptions: {12}{0}" _
                           & "CatalogRetention: {13}{0}CleanupSchedule: {14}",
                            vbCrLf,
                            My.Settings.EnableSpeedLimit,
                            My.Settings.SpeedLimit,
                            My.Settings.MemoryCacheSize,
                            My.Settings.ManualProxyConfig,
                            My.Settings.HttpProxy,
                            My.Settings.ProxyPort,
                            My.Settings.ProxyUsername,
                            If(String.IsNullOrEmpty(My.Settings.ProxyPassword), "", "********"),
                            My.Settings.MaxDownloads,
                            My.Settings.isScheduleEnabled,
                            My.Settings.Schedule,
                            My.Settings.EnterpriseExceptions,
                            My.Settings.CatalogRetention,
                            My.Settings.CleanupSchedule
                            ), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        Dim settings As New Dictionary(Of String, String)
        Try
            settings.Add("EnableSpeedLimit", My.Settings.EnableSpeedLimit)
            settings.Add("SpeedLimit", My.Settings.SpeedLimit)
            settings.Add("ManualProxyConfig", My.Settings.ManualProxyConfig)
            settings.Add("HttpProxy", My.Settings.HttpProxy)
            settings.Add("ProxyPort", My.Settings.ProxyPort)
            settings.Add("ProxyUsername", My.Settings.ProxyUsername)
            settings.Add("ProxyPassword", My.Settings.ProxyPassword)
            settings.Add("isScheduleEnabled", My.Settings.isScheduleEnabled)
            settings.Add("Schedule", My.Settings.Schedule)
            settings.Add("EnterpriseExceptions", My.Settings.EnterpriseExceptions)
            settings.Add("CatalogRetention", My.Settings.CatalogRetention)
            settings.Add("CleanupSchedule", My.Settings.CleanupSchedule)
            settings.Add("ServerVersion", installed_version)
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
        myScheduler.GetScheduledJobs()
        myScheduler.GetRunningJobs()
        Return settings
    End Function

    ''' <summary>
    ''' mysettings must hold all 14 keys read here, including MemoryCacheSize and MaxDownloads,
    ''' which are only logged. A missing key or an unconvertible value is logged as an error and
    ''' rethrown as FaultException, which WCF sends to the client as a fault. Values assigned before
    ''' the failure stay changed in memory but are not saved.
    ''' </summary>
    Sub SaveSettings(mysettings As Dictionary(Of String, String)) Implements IDataSync.SaveSettings
        Try
            WriteToEventLog(String.Format("Saving Settings{0}{0}EnableSpeedLimit: {1}{0}SpeedLimit: {2}{0}" _
                           & "MemoryCacheSize: {3}{0}ManualProxyConfig: {4}{0}HttpProxy: {5}{0}ProxyPort: {6}{0}ProxyUsername: {7}{0}ProxyPassword: {8}{0}" _
                           & "MaxDownloads: {9}{0}isScheduleEnabled: {10}{0}Schedule: {11}{0}EnterpriseExceptions: {12}{0}" _
                           & "CatalogRetention: {13}{0}CleanupSchedule: {14}",
                            vbCrLf,
                            mysettings("EnableSpeedLimit"),
                            mysettings("SpeedLimit"),
                            mysettings("MemoryCacheSize"),
                            mysettings("ManualProxyConfig"),
                            mysettings("HttpProxy"),
                            mysettings("ProxyPort"),
                            mysettings("ProxyUsername"),
                            If(String.IsNullOrEmpty(mysettings("ProxyPassword")), "", "********"),
                            mysettings("MaxDownloads"),
                            mysettings("isScheduleEnabled"),
                            mysettings("Schedule"),
                            mysettings("EnterpriseExceptions"),
                            mysettings("CatalogRetention"),
                            mysettings("CleanupSchedule")
                            ), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            Dim OldCleanupSchedule As String = My.Settings.CleanupSchedule.ToString("yyyy-MM-dd HH:mm:ss")
            My.Settings.EnableSpeedLimit = mysettings("EnableSpeedLimit")
            My.Settings.SpeedLimit = mysettings("SpeedLimit")
            My.Settings.ManualProxyConfig = mysettings("ManualProxyConfig")
            My.Settings.HttpProxy = mysettings("HttpProxy")
            My.Settings.ProxyPort = mysettings("ProxyPort")
            My.Settings.ProxyUsername = mysettings("ProxyUsername")
            My.Settings.ProxyPassword = mysettings("ProxyPassword")
            My.Settings.isScheduleEnabled = mysettings("isScheduleEnabled")
            ' CDate parses with the service's current culture, so the client's date text must
            ' match that format.
            My.Settings.Schedule = CDate(mysettings("Schedule"))
            My.Settings.EnterpriseExceptions = mysettings("EnterpriseExceptions")
            My.Settings.CatalogRetention = mysettings("CatalogRetention")
            My.Settings.Save()
            myScheduler.AddCatalogUpdateSchedule()
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
            Throw New FaultException(ex.Message)
        End Try
    End Sub

    Sub RemoveCatalogs(catalogs As String, force As Boolean) Implements IDataSync.RemoveCatalogs
        myUpdater.RemoveCatalogData(catalogs, force)
    End Sub

    Sub RemoveData(arg As String) Implements IDataSync.RemoveData
        myUpdater.RemoveEnterpriseData(arg)
    End Sub

    Private Sub SetCatalogsStatus(catalog_ids As String, status_number As Integer)
        Try
            If catalog_ids <> "" Then
                WriteToEventLog("Setting Catalogs to Legacy", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                Dim sql_query As String = ""
                Dim sql_update As String
                Dim cids As String() = catalog_ids.Split(";"c)
                For i As Integer = 0 To cids.Length - 1
                    sql_update = String.Format("UPDATE cat_info SET DISABLE=@status WHERE CAT_ID=@cid{0};", i)
                    sql_query &= sql_update
                Next
                Using conn As SQLite.SQLiteConnection = MasterDBConnection(True)
                    ' Turns a Nothing connection into a SQLite error, so it reaches the same Catch
                    ' and log entry as other database failures.
                    If conn Is Nothing Then Throw New SQLite.SQLiteException(SQLite.SQLiteErrorCode.CantOpen, "Could not connect to local database")
                    conn.Open()
                    Using cmd As New SQLite.SQLiteCommand(sql_query, conn)
                        cmd.Parameters.AddWithValue("@status", status_number)
                        For i As Integer = 0 To cids.Length - 1
                            cmd.Parameters.AddWithValue("@cid" & i, cids(i))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                WriteToEventLog("Setting Catalogs to Legacy Done", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
    End Sub

    Sub MakeBusy() Implements IDataSync.MakeBusy
        'This is the Sync Client running UpdateLocalData ()
        ImBusy()
    End Sub

    ''' <summary>
    ''' Writes the column names as one comma list, then a line break, then the row values joined by
    ''' commas, all as a single Information entry.
    ''' </summary>
    Private Sub DebugTable(dt As DataTable)
        Dim output As String = ""
        Dim columns As String = ""
        For Each column As DataColumn In dt.Columns
            columns &= column.ColumnName & ","
        Next
        For Each row As DataRow In dt.Rows
            output &= String.Join(",", row.ItemArray)
        Next
        WriteToEventLog(String.Format("{0}{2}{1}", columns.TrimEnd(","), output.TrimEnd(","), vbCrLf), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call, so later calls skip the body.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A running update is only flagged through isCancelled, and nothing here waits for it to
        ' stop.
        If Not Me.disposedValue Then
            If disposing Then
                'dispose managed state (managed objects).
                If isBusy() Then
                    isCancelled = True
                    WriteToEventLog("Dispose Cancelled Update", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                End If
                WriteToEventLog("Disposed", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
