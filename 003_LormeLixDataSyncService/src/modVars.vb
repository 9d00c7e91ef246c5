Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Data.SQLite
Imports LanleVel
Imports Newtonsoft.Json.Linq

''' <summary>
''' The service's shared state and routines, used by every class: the connected clients, the
''' dataset sent to them, the busy flag, the settings, the event log and master.db.
''' </summary>
Module modVars
    ' The last registered client's callback channel and record, and every registered client.
    Public callback As IService1DuplexCallback
    Public client As RegisteredClient
    Public m_callbackList As New List(Of RegisteredClient)

    ' The dataset pushed to clients and its tables; empty, never Nothing, until the first refresh.
    Public ds As New DataSet
    Public status, cat_remote, cat_local, cat_updates, cat_test, ent_remote, ent_local,
        data_remote, data_local, data_updates, main_dt As New DataTable

    Public isCancelled As Boolean
    Private busy As Boolean
    Public myUpdater As clsUpdater
    Public myScheduler As clsScheduler
    Public sched As Quartz.IScheduler
    Public schedFact As Quartz.ISchedulerFactory
    Public mycatalogs, mydata As PMCatalog()
    Public login As PMAccess.PMAccessLogin

    Public data_path, recently_updated, export_server, import_server As String
    Public logos_path As String = PMPointer.GetPMFolder & "\Logos"
    Public s3_server As String = My.Settings.DataServer
    Public installed_version As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    Public Sub WriteToEventLog(message As String, type As EventLogEntryType, source As String, logName As String)
        Try
            If Not EventLog.SourceExists(source) Then EventLog.CreateEventSource(source, logName)
            EventLog.WriteEntry(source, message, type)
        Catch ex As Exception
            Console.Error.WriteLine(message)
        End Try
    End Sub

    ''' <summary>True when no client is registered or its callback channel is not open.</summary>
    Public Function isFaulted() As Boolean
        Return callback Is Nothing OrElse CType(callback, ICommunicationObject).State <> CommunicationState.Opened
    End Function

    Public Function isBusy() As Boolean
        Return busy
    End Function

    Public Sub ImBusy()
        busy = True
        If Not isFaulted() Then callback.isBusy(True)
    End Sub

    Public Sub ImNotBusy()
        busy = False
        If Not isFaulted() Then callback.isBusy(False)
    End Sub

    Public Sub WriteToBusy(message As String)
        If Not isFaulted() Then callback.BusyMessage(message)
    End Sub

    ''' <summary>Ends a cancelled run.</summary>
    Public Sub CancelFinished()
        WriteToEventLog("Cancel Finished", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        isCancelled = False
        If Not isFaulted() Then callback.TotalComplete()
        ImNotBusy()
    End Sub

    ''' <summary>The cached dataset is kept for a day after the last refresh.</summary>
    Public Function isCacheExpired() As Boolean
        Return Date.Now.Subtract(My.Settings.LastUpdateCheck).TotalDays > 1
    End Function

    Public Sub UpgradeSettings()
        If Not My.Settings.isUpgraded Then
            My.Settings.Upgrade()
            My.Settings.isUpgraded = True
            My.Settings.Save()
        End If
    End Sub

    Public Sub InitializeSettings()
        data_path = PMPointer.GetDataPath
        recently_updated = data_path & "\recently_updated.xml"
        export_server = My.Settings.ApiServer
        import_server = PMPointer.GetMasterDBPath
        If My.Settings.ManualProxyConfig Then
            Dim proxy As New WebProxy(My.Settings.HttpProxy, My.Settings.ProxyPort)
            If My.Settings.ProxyUsername <> "" Then proxy.Credentials = New NetworkCredential(My.Settings.ProxyUsername, My.Settings.ProxyPassword)
            WebRequest.DefaultWebProxy = proxy
        Else
            WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy
        End If
    End Sub

    Public Sub CreateDefaultFolders()
        Directory.CreateDirectory(data_path)
        Directory.CreateDirectory(logos_path)
    End Sub

    ''' <summary>
    ''' Reads the newest published server version and its installer's file name from the data
    ''' server's software/version.json, and tells the client when it is newer than this one.
    ''' </summary>
    Public Function CheckForServerSoftwareUpdate() As Boolean
        Try
            Dim published As JObject
            Using web As New WebClient
                published = JObject.Parse(web.DownloadString(s3_server & "/software/version.json"))
            End Using
            If New Version(published("version").ToString) <= New Version(installed_version) Then Return False
            Dim message As String = $"A newer server version {published("version")} is published; this is {installed_version}."
            WriteToEventLog(message, EventLogEntryType.Warning, "LanleVel Data Sync Service", "LanleVel Service")
            If Not isFaulted() Then callback.UpdateRequired(message, published("filename").ToString)
            Return True
        Catch ex As Exception
            WriteToEventLog("Could not check for a server software update: " & ex.Message, EventLogEntryType.Warning, "LanleVel Data Sync Service", "LanleVel Service")
            Return False
        End Try
    End Function

    Public Sub pmAccess_Login()
        login = PMAccess.PMAccessLogin.Login(PMPointer.GetPMAccessServer, PMPointer.GetPMAccessPort)
    End Sub

    ''' <summary>
    ''' An unopened connection to master.db; a missing master.db is created from master.sql, which
    ''' ships beside the service. Nothing when it cannot connect.
    ''' </summary>
    Public Function MasterDBConnection(create As Boolean) As SQLiteConnection
        Try
            ' Native SQLite takes the path as it is, so it gets this platform's separators.
            Dim dbfile As String = PMPointer.GetMasterDBPath.Replace("\"c, Path.DirectorySeparatorChar)
            If create AndAlso Not File.Exists(dbfile) Then
                WriteToEventLog("Creating " & dbfile, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                Directory.CreateDirectory(Path.GetDirectoryName(dbfile))
                Using conn As New SQLiteConnection("Data Source=" & dbfile), cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "master.sql")), conn)
                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return New SQLiteConnection("Data Source=" & dbfile)
        Catch ex As Exception
            WriteToEventLog("Could not connect to master.db: " & ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
            Return Nothing
        End Try
    End Function

    Public Sub FillTable(table As DataTable, sql As String, conn As SQLiteConnection)
        Using adapter As New SQLiteDataAdapter(sql, conn)
            adapter.Fill(table)
        End Using
    End Sub

    Public Function AnyResults(sql As String, conn As SQLiteConnection) As Boolean
        Using cmd As New SQLiteCommand(sql, conn), reader = cmd.ExecuteReader
            Return reader.Read
        End Using
    End Function

    ''' <summary>Lowercase hex MD5 of the file's bytes; "" when the file is missing.</summary>
    Public Function GetMD5(filename As String) As String
        If Not File.Exists(filename) Then Return ""
        Using md5 As MD5 = MD5.Create, stream As FileStream = File.OpenRead(filename)
            Return ToHex(md5.ComputeHash(stream))
        End Using
    End Function

    ''' <summary>Lowercase hex MD5 of the enterprise id's text: its folder on the file server.</summary>
    Public Function EnterpriseHash(id As String) As String
        Using md5 As MD5 = MD5.Create
            Return ToHex(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(id)))
        End Using
    End Function

    Private Function ToHex(hash As Byte()) As String
        Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant
    End Function
End Module
