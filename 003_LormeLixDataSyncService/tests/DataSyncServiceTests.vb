Imports System.Data.SQLite
Imports System.ServiceModel
Imports Newtonsoft.Json.Linq
Imports Quartz

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The service's jobs, called as the manager calls them through WCF.</summary>
Public Class DataSyncServiceTests
    ''' <summary>
    ''' This is the base address of the local test server. Tests point s3_server and the ApiServer
    ''' setting at paths under it.
    ''' </summary>
    Private Shared ReadOnly server As String = ServiceFixture.Server

    <Fact>
    Public Sub GetDataThenDownloadInstallsTheSampleData()
        Dim data As String = NewDataPath()
        ' RunHost runs a newline-separated script of client commands against the service and
        ' returns the callbacks each client received, tagged [name]. The Wait steps give the
        ' GetData and Download jobs time to finish.
        Dim said As String = RunHost(String.Join(vbLf, "Register manager", "Wait 10", "GetData", "Wait 120",
                                                "Download download.xml download.xsd", "Wait 180", "CachedRefresh", "Quit"))

        ' The first push holds no local catalogs and three MAIN rows. That matches the two
        ' catalogs and one enterprise data row installed by the end.
        Assert.Matches("\[manager\] PushData\(.*CAT_LOCAL: 0.*MAIN: 3", said)
        ' The second argument counts failures. It is 0 here, 2 in the run below with two bad rows,
        ' and 1 when the file list cannot be read.
        Assert.Contains("[manager] DownloadsComplete(6, 0)", said)
        ' The two imports are the two catalogs that end up in CAT_INFO below.
        Assert.Contains("[manager] ImportsComplete(2)", said)
        Assert.Contains("[manager] TotalComplete()", said)
        ' CachedRefresh pushes the cached dataset again without another refresh.
        Assert.Equal(3, Split(said, "PushData(").Length - 1)
        ' Splitting on a marker gives one more piece than the marker has occurrences, hence the
        ' -1.
        Assert.Equal(1, Split(said, "BusyMessage(Getting Tables From Remote Database)").Length - 1)

        ' Query returns each row as its columns joined with '|', so each expected string is one
        ' row.
        Assert.Equal({"101|ACME|Acme Kitchens|1"}, Query("SELECT ID, ENT_CODE, ENT_NAME, HasSymbols FROM ENT_INFO"))
        Assert.Equal({"101|2024.1"}, Query("SELECT * FROM ENT_DATA"))
        Assert.Equal({"1001|1.0|Base Cabinets", "1002|1.0|Wall Cabinets"}, Query("SELECT c.CAT_ID, VER, CAT_NAME FROM CAT_INFO c JOIN CAT_DESC d ON c.CAT_ID = d.CAT_ID ORDER BY 1"))
        Assert.Equal(2, Query("SELECT * FROM PRICE_LIST").Count)
        ' Symbol files land under the data path by enterprise id, while no catalog archive is left
        ' under Catalogs.
        Assert.True(File.Exists($"{data}\101\Symbols\2D\sink.dwg"))
        Assert.False(File.Exists($"{data}\101\Catalogs\1001.zip"))
        Assert.Equal("2024.1", clsXML.GetVersionFromXML("101"))
        ' recently_updated is the module's path to recently_updated.xml under the data path, set
        ' by InitializeSettings. The imported catalog names are written there.
        Assert.Contains("Wall Cabinets", File.ReadAllText(recently_updated))
    End Sub

    <Fact>
    Public Sub DownloadsThatFailEndTheRunAndAreNotInstalled()
        ' Each test starts from a fresh data path from NewDataPath, and the assertions build file
        ' paths from it.
        Dim data As String = NewDataPath()
        RunHost(String.Join(vbLf, "Register manager", "Wait 10", "GetData", "Wait 120", "Quit"))
        ' The unedited download.xml is kept as text, so the second half can ask for the full
        ' selection again.
        Dim all As String = File.ReadAllText("download.xml")
        ' 1002 asked for as 1009, which the server lacks, and one more catalog of an enterprise the API does not list.
        Dim rows As New DataSet
        rows.ReadXmlSchema("download.xsd")
        rows.ReadXml("download.xml")
        Dim table As DataTable = rows.Tables(0)
        ' Renaming 1002 to 1009 and adding 9999 for enterprise 999 gives two failures. Copying
        ' 1001's ItemArray keeps every other column, so only the ids differ.
        table.Select("CAT_ID = 1002")(0)("CAT_ID") = 1009
        Dim stray As DataRow = table.Rows.Add(table.Select("CAT_ID = 1001")(0).ItemArray)
        stray("CAT_ID") = 9999
        stray("ENT_ID") = 999
        rows.WriteXml("failing.xml")
        ' One data file is already here and current.
        Directory.CreateDirectory($"{data}\101\Files")
        ' A current Files.7z is placed beforehand in enterprise 101's Files folder. The data entry
        ' is still reported Downloaded below.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample\data\101\38b3eff8baf56627478ec76a704e9b52\Files\Files.7z"), $"{data}\101\Files\Files.7z")

        ' MakeBusy sets the busy state before Download, so the test can check that a run with
        ' failures still clears it.
        Dim said As String = RunHost(String.Join(vbLf, "Register manager", "Wait 10", "MakeBusy", "Download failing.xml download.xsd", "Wait 180", "Quit"))
        Assert.Contains("[manager] DownloadsComplete(6, 2)", said)
        Assert.Contains(", 101, 0, Downloaded)", said)
        Assert.Contains(", 101, 1001, Imported)", said)
        Assert.DoesNotContain(", 101, 1009, Imported)", said)
        Assert.Contains("[manager] TotalComplete()", said)
        ' isBusy reads the module's flag directly, which works because the host runs in the test's
        ' own process.
        Assert.False(isBusy())

        ' The data server cannot give the file list: nothing is deleted and the run ends.
        File.WriteAllText("all.xml", all)
        Dim saved As String = s3_server
        ' Pointing s3_server at a missing path makes the file list fail. It is restored in Finally
        ' so later tests use the real server.
        s3_server = server & "/missing"
        Try
            said = RunHost(String.Join(vbLf, "Register manager", "Wait 10", "MakeBusy", "Download all.xml download.xsd", "Wait 180", "Quit"))
        Finally
            s3_server = saved
        End Try
        Assert.Contains("[manager] DownloadsComplete(0, 1)", said)
        Assert.Contains("[manager] TotalComplete()", said)
        Assert.False(isBusy())
        Assert.True(File.Exists($"{data}\101\Files\Files.7z"))
        Assert.True(File.Exists($"{data}\101\Symbols\2D\sink.dwg"))
    End Sub

    <Fact>
    Public Sub RefreshKeepsTheNewestVersionAndDropsAnEnterpriseLeftWithoutCatalogs()
        NewDataPath()
        ' master.db gets catalog 1001 at 9.0 and 1004 at 10.0, both with origin 1001. It also gets
        ' enterprise 5, whose only catalog is 51.
        Query("INSERT INTO ENT_INFO (ID, ENT_CODE, ENT_NAME, URL) VALUES (101, 'ACME', 'Acme Kitchens', ''), (5, 'E', 'Five', '');" &
              "INSERT INTO CAT_INFO (CAT_ID, ENT_ID, ORIGIN_CAT_ID, VER) VALUES (1001, 101, 1001, '9.0'), (1004, 101, 1001, '10.0'), (51, 5, 51, '1.0');" &
              "INSERT INTO CAT_DESC VALUES (1001, 1, 'Base Cabinets', ''), (1004, 1, 'Base Cabinets', ''), (51, 1, 'A', '');")
        ' The API lists Base Cabinets in versions 9.0 (1001) and 10.0 (1004), and no catalog 51.
        Dim sample As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample", "datawarehouse")
        ' The edited API responses go under sample/versions/datawarehouse, so ApiServer can be
        ' pointed at /versions while the original sample files stay as they are.
        Dim api As String = Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample", "versions", "datawarehouse")).FullName
        File.Copy(Path.Combine(sample, "getEnterprises.php"), Path.Combine(api, "getEnterprises.php"), True)
        Dim catalogs As JObject = JObject.Parse(File.ReadAllText(Path.Combine(sample, "getCatalogs.php")))
        catalogs("data")(0)("VER") = "9.0"
        catalogs("data")(1)("CAT_ID") = 1004
        catalogs("data")(1)("ORIGIN_CAT_ID") = 1001
        catalogs("data")(1)("VER") = "10.0"
        File.WriteAllText(Path.Combine(api, "getCatalogs.php"), catalogs.ToString)
        Dim settings = LormeLix.DataSyncService.My.MySettings.Default
        settings("ApiServer") = server & "/versions"
        ' With CatalogRetention 1, one version per origin is kept. Of 1001 (9.0) and 1004 (10.0),
        ' only the newer 1004 remains. Both settings are restored in Finally.
        settings.CatalogRetention = 1
        Dim said As String
        Try
            said = RunHost(String.Join(vbLf, "Register manager", "Wait 10", "GetData", "Wait 120", "Quit"))
        Finally
            settings("ApiServer") = server
            settings.CatalogRetention = 2
        End Try

        ' Catalog 51 is gone, and with it enterprise 5, which had no other catalog.
        Assert.Equal({"1004"}, Query("SELECT CAT_ID FROM CAT_INFO"))
        Assert.Equal({"101"}, Query("SELECT ID FROM ENT_INFO"))
        ' ds is the module-level dataset pushed to clients, so its MAIN table can be read after
        ' the run.
        Assert.Equal("Installed", ds.Tables("MAIN").Select("CAT_ID = '1004'")(0)("status"))
        ' Within the refresh the client is not told of a removal, and the service stays busy until the end.
        Assert.DoesNotContain("DeleteComplete", said)
        Assert.Equal(1, Split(said, "isBusy(False)").Length - 1)
    End Sub

    <Fact>
    Public Sub ClientsRegisterAndLeave()
        ' m_callbackList is shared module state, so it is cleared first to count only this test's
        ' clients.
        m_callbackList.Clear()
        Dim said As String = RunHost(String.Join(vbLf, "Register first", "Wait 10", "Register second", "Wait 10", "MakeBusy", "Wait 10",
                                                "Disconnect first", "Wait 10", "Quit"))
        ' The busy notice goes through the module-level callback, which belongs to the last
        ' registered client, second.
        Assert.Contains("[second] isBusy(True)", said)
        ' After first disconnects only second remains, recorded with its loopback address.
        Assert.Equal({"second|127.0.0.1"}, m_callbackList.Select(Function(c) c.SystemName & "|" & c.IPAddress))
        ' A channel that closes drops its client.
        CType(callback, System.ServiceModel.ICommunicationObject).Close()
        ' Closing second's callback channel empties the list. isFaulted turns True because
        ' callback's state is no longer Opened.
        Assert.Empty(m_callbackList)
        Assert.True(isFaulted())

        ' A client that comes back on a new session keeps its place when the old session closes.
        Dim service As IDataSync = New DataSyncService
        ' Each ClientChannel is a channel under a client name. Setting OperationContext.Current
        ' before each Register makes that channel the caller.
        Dim firstOld As New DataSyncHost.ClientChannel("first"), first As New DataSyncHost.ClientChannel("first"), second As New DataSyncHost.ClientChannel("second")
        OperationContext.Current = New OperationContext(firstOld.Channel)
        service.Register("first")
        OperationContext.Current = New OperationContext(first.Channel)
        service.Register("first")
        OperationContext.Current = New OperationContext(second.Channel)
        service.Register("second")
        ' Closing first's old session must not remove its newer registration under the same name,
        ' so both names stay in registration order.
        firstOld.Channel.Close()
        Assert.Equal({"first", "second"}, m_callbackList.Select(Function(c) c.SystemName))
        ' A refresh asked for by the first client goes to it, not to the last one registered.
        ds = New DataSet
        ds.Tables.Add("CACHED").Columns.Add("ID")
        LormeLix.DataSyncService.My.MySettings.Default.LastUpdateCheck = Date.Now
        OperationContext.Current = New OperationContext(first.Channel)
        ' Told returns the callbacks the call produced. "CACHED: 0" is the table name followed by
        ' its row count of zero.
        Assert.StartsWith("[first] PushData(CACHED: 0)", Told(AddressOf service.CachedRefresh))
    End Sub

    <Fact>
    Public Sub CatalogsAreMarkedLegacyAndRemoved()
        Dim data As String = NewDataPath()
        ' Enterprise 5 gets two catalogs, a price row for 51 and an empty 51.db. Removal can then
        ' be checked in each place it must reach.
        Query("INSERT INTO ENT_INFO (ID, ENT_CODE, ENT_NAME, URL) VALUES (5, 'E', 'Five', ''); INSERT INTO ENT_DATA VALUES (5, '1');" &
              "INSERT INTO CAT_INFO (CAT_ID, ENT_ID, ORIGIN_CAT_ID, VER) VALUES (51, 5, 51, '1.0'), (52, 5, 52, '1.0');" &
              "INSERT INTO CAT_DESC VALUES (51, 1, 'A', ''), (52, 1, 'B', ''); INSERT INTO PRICE_LIST (CAT_ID, PRICE_ZONE) VALUES (51, 'A');")
        Directory.CreateDirectory($"{data}\5\Catalogs")
        File.WriteAllText($"{data}\5\Catalogs\51.db", "")
        Dim service As IDataSync = New DataSyncService
        myUpdater = New clsUpdater

        ' Status 1 is applied to both ids of the semicolon-separated list, and each is stored as
        ' DISABLE 4.
        service.SetCatalogStatus("51;52", 1)
        Assert.Equal({"51|4", "52|4"}, Query("SELECT CAT_ID, DISABLE FROM CAT_INFO"))

        ' Nothing is removed while the data folder is locked.
        File.WriteAllText($"{data}\.lock", "")
        service.RemoveCatalogs("5;51;1.0", False)
        service.RemoveData("5;0;0")
        Assert.Equal(2, Query("SELECT * FROM CAT_INFO").Count)
        Assert.Equal(1, Query("SELECT * FROM ENT_DATA").Count)
        File.Delete($"{data}\.lock")

        ' Entries are enterprise;catalog;version, several joined by '|'. The malformed x;y;z entry
        ' does not stop the removal of 51.
        service.RemoveCatalogs("5;51;1.0|x;y;z", False)
        Assert.Equal({"52"}, Query("SELECT CAT_ID FROM CAT_INFO"))
        Assert.Equal({"52"}, Query("SELECT CAT_ID FROM CAT_DESC"))
        Assert.Empty(Query("SELECT * FROM PRICE_LIST"))
        Assert.False(File.Exists($"{data}\5\Catalogs\51.db"))
        ' Enterprise 5 keeps its ENT_INFO row while catalog 52 still belongs to it.
        Assert.Equal({"5"}, Query("SELECT ID FROM ENT_INFO"))

        ' RemoveData with catalog 0 removes the enterprise's data row and its whole folder under
        ' the data path.
        service.RemoveData("5;0;0")
        Assert.Empty(Query("SELECT * FROM ENT_DATA"))
        Assert.False(Directory.Exists($"{data}\5"))
    End Sub

    <Fact>
    Public Sub SettingsRoundTripAndReschedule()
        NewDataPath()
        Dim service As IDataSync = New DataSyncService
        ' GetSettings returns every value as text, so edits are made as strings and SaveSettings
        ' takes them back in that form.
        Dim settings As Dictionary(Of String, String) = service.GetSettings()
        Assert.Equal("1.0.0.0", settings("ServerVersion"))
        settings("SpeedLimit") = "300"
        settings("EnterpriseExceptions") = "5|6"
        ' The date here is already past. The trigger's next fire time still uses 21:30, while the
        ' setting keeps the full date, as the round trip shows.
        settings("Schedule") = "2019-08-01 21:30:00"
        settings("MaxDownloads") = "5"
        settings("MemoryCacheSize") = "1024"
        service.SaveSettings(settings)

        settings = service.GetSettings()
        Assert.Equal("300", settings("SpeedLimit"))
        Assert.Equal("5|6", settings("EnterpriseExceptions"))
        Assert.Equal(New Date(2019, 8, 1, 21, 30, 0), CDate(settings("Schedule")))
        ' Saving settings reschedules Trigger1 at once, so its next fire time already shows the
        ' new time of day.
        Dim catalogUpdate As ITrigger = sched.GetTrigger(New TriggerKey("Trigger1", "Triggers")).Result
        Assert.Equal("21:30", catalogUpdate.GetNextFireTimeUtc.Value.ToLocalTime.ToString("HH:mm"))
    End Sub

    <Fact>
    Public Sub SchedulerHoldsTheCatalogAndSoftwareUpdates()
        NewDataPath()
        Dim service As New DataSyncService
        ' The scheduler may not exist yet right after construction, so the test polls for Job2
        ' every 100 ms for up to 30 seconds.
        Dim until As Date = Date.Now.AddSeconds(30)
        While (sched Is Nothing OrElse Not sched.CheckExists(New JobKey("Job2", "Group")).Result) AndAlso Date.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.Equal("CatalogUpdate", sched.GetJobDetail(New JobKey("Job1", "Group")).Result.Description)
        Assert.Equal("SoftwareUpdate", sched.GetJobDetail(New JobKey("Job2", "Group")).Result.Description)
        Dim catalogUpdate As ITrigger = sched.GetTrigger(New TriggerKey("Trigger1", "Triggers")).Result
        Assert.Equal(LormeLix.DataSyncService.My.MySettings.Default.Schedule.ToString("HH:mm"), catalogUpdate.GetNextFireTimeUtc.Value.ToLocalTime.ToString("HH:mm"))
        ' The software update trigger's next fire lies between 23.9 and 36 hours from now. The
        ' lower bound leaves room for the delay between scheduling and this check.
        Dim hours As Double = (sched.GetTrigger(New TriggerKey("Trigger2", "Triggers")).Result.GetNextFireTimeUtc.Value - DateTimeOffset.Now).TotalHours
        Assert.InRange(hours, 23.9, 36)
    End Sub

    <Fact>
    Public Sub NewerPublishedServerVersionStopsARefresh()
        Dim saved As String = installed_version
        installed_version = "0.9"
        Try
            Dim said As String = RunHost(String.Join(vbLf, "Register manager", "Wait 10", "GetData", "Wait 60", "Quit"))
            Assert.Contains("[manager] UpdateRequired(A newer server version 1.0.0.0 is published; this is 0.9., LanleVelDataSyncSetup-1.0.0.0.msi)", said)
            ' No push and not busy means the refresh stops before fetching tables and still clears
            ' the busy flag.
            Assert.DoesNotContain("PushData", said)
            Assert.False(isBusy())
            ' The scheduled catalog update stops the same way.
            Call New clsUpdater().Update()
            Assert.False(isBusy())
        Finally
            installed_version = saved
        End Try
    End Sub

    <Fact>
    Public Sub PublicHelpersListFolders()
        ' The listing under "data" holds only enterprise folder 101.
        Assert.Equal({"101"}, clsDownload.ListingFolders("data"))
        Dim root As String = NewFolder()
        For Each folder In {"101", "102", "abc"}
            Directory.CreateDirectory(Path.Combine(root, folder))
        Next
        ent_remote = New DataTable
        ent_remote.Columns.Add("ID", GetType(ULong))
        ent_remote.Columns.Add("HasSymbols", GetType(Integer))
        ent_remote.Rows.Add(101UL, 1)
        ent_remote.Rows.Add(102UL, 0)
        ' Of the three folders only 101 is returned. 102's ent_remote row has HasSymbols 0, and
        ' abc has no row at all.
        Assert.Equal({"101"}, clsXML.GetLocalIDs(root))
    End Sub
End Class
