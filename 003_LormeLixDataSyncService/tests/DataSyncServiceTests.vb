Imports System.Data.SQLite
Imports Quartz

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The service's jobs, called as the manager calls them through WCF.</summary>
Public Class DataSyncServiceTests
    Private Shared ReadOnly server As String = ServiceFixture.Server

    <Fact>
    Public Sub GetDataThenDownloadInstallsTheSampleData()
        Dim data As String = NewDataPath()
        Dim said As String = RunHost(String.Join(vbLf, "Register manager", "Wait 10", "GetData", "Wait 120",
                                                "Download download.xml download.xsd", "Wait 180", "CachedRefresh", "Quit"))

        Assert.Matches("\[manager\] PushData\(.*CAT_LOCAL: 0.*MAIN: 3", said)
        Assert.Contains("[manager] DownloadsComplete(6, 0)", said)
        Assert.Contains("[manager] ImportsComplete(2)", said)
        Assert.Contains("[manager] TotalComplete()", said)
        ' CachedRefresh pushes the cached dataset again without another refresh.
        Assert.Equal(3, Split(said, "PushData(").Length - 1)
        Assert.Equal(1, Split(said, "BusyMessage(Getting Tables From Remote Database)").Length - 1)

        Assert.Equal({"101|ACME|Acme Kitchens|1"}, Query("SELECT ID, ENT_CODE, ENT_NAME, HasSymbols FROM ENT_INFO"))
        Assert.Equal({"101|2024.1"}, Query("SELECT * FROM ENT_DATA"))
        Assert.Equal({"1001|1.0|Base Cabinets", "1002|1.0|Wall Cabinets"}, Query("SELECT c.CAT_ID, VER, CAT_NAME FROM CAT_INFO c JOIN CAT_DESC d ON c.CAT_ID = d.CAT_ID ORDER BY 1"))
        Assert.Equal(2, Query("SELECT * FROM PRICE_LIST").Count)
        Assert.True(File.Exists($"{data}\101\Symbols\2D\sink.dwg"))
        Assert.False(File.Exists($"{data}\101\Catalogs\1001.zip"))
        Assert.Equal("2024.1", clsXML.GetVersionFromXML("101"))
        Assert.Contains("Wall Cabinets", File.ReadAllText(recently_updated))
    End Sub

    <Fact>
    Public Sub ClientsRegisterAndLeave()
        m_callbackList.Clear()
        Dim said As String = RunHost(String.Join(vbLf, "Register first", "Wait 10", "Register second", "Wait 10", "MakeBusy", "Wait 10",
                                                "Disconnect first", "Wait 10", "Quit"))
        Assert.Contains("[second] isBusy(True)", said)
        Assert.Equal({"second|127.0.0.1"}, m_callbackList.Select(Function(c) c.SystemName & "|" & c.IPAddress))
        ' A channel that closes drops its client.
        CType(callback, System.ServiceModel.ICommunicationObject).Close()
        Assert.Empty(m_callbackList)
        Assert.True(isFaulted())
    End Sub

    <Fact>
    Public Sub CatalogsAreMarkedLegacyAndRemoved()
        Dim data As String = NewDataPath()
        Query("INSERT INTO ENT_INFO (ID, ENT_CODE, ENT_NAME, URL) VALUES (5, 'E', 'Five', ''); INSERT INTO ENT_DATA VALUES (5, '1');" &
              "INSERT INTO CAT_INFO (CAT_ID, ENT_ID, ORIGIN_CAT_ID, VER) VALUES (51, 5, 51, '1.0'), (52, 5, 52, '1.0');" &
              "INSERT INTO CAT_DESC VALUES (51, 1, 'A', ''), (52, 1, 'B', ''); INSERT INTO PRICE_LIST (CAT_ID, PRICE_ZONE) VALUES (51, 'A');")
        Directory.CreateDirectory($"{data}\5\Catalogs")
        File.WriteAllText($"{data}\5\Catalogs\51.db", "")
        Dim service As IDataSync = New DataSyncService
        myUpdater = New clsUpdater

        service.SetCatalogStatus("51;52", 1)
        Assert.Equal({"51|4", "52|4"}, Query("SELECT CAT_ID, DISABLE FROM CAT_INFO"))

        ' Nothing is removed while the data folder is locked.
        File.WriteAllText($"{data}\.lock", "")
        service.RemoveCatalogs("5;51;1.0", False)
        service.RemoveData("5;0;0")
        Assert.Equal(2, Query("SELECT * FROM CAT_INFO").Count)
        Assert.Equal(1, Query("SELECT * FROM ENT_DATA").Count)
        File.Delete($"{data}\.lock")

        service.RemoveCatalogs("5;51;1.0|x;y;z", False)
        Assert.Equal({"52"}, Query("SELECT CAT_ID FROM CAT_INFO"))
        Assert.Equal({"52"}, Query("SELECT CAT_ID FROM CAT_DESC"))
        Assert.Empty(Query("SELECT * FROM PRICE_LIST"))
        Assert.False(File.Exists($"{data}\5\Catalogs\51.db"))
        Assert.Equal({"5"}, Query("SELECT ID FROM ENT_INFO"))

        service.RemoveData("5;0;0")
        Assert.Empty(Query("SELECT * FROM ENT_DATA"))
        Assert.False(Directory.Exists($"{data}\5"))
    End Sub

    <Fact>
    Public Sub SettingsRoundTripAndReschedule()
        NewDataPath()
        Dim service As IDataSync = New DataSyncService
        Dim settings As Dictionary(Of String, String) = service.GetSettings()
        Assert.Equal("1.0.0.0", settings("ServerVersion"))
        settings("SpeedLimit") = "300"
        settings("EnterpriseExceptions") = "5|6"
        settings("Schedule") = "2019-08-01 21:30:00"
        settings("MaxDownloads") = "5"
        settings("MemoryCacheSize") = "1024"
        service.SaveSettings(settings)

        settings = service.GetSettings()
        Assert.Equal("300", settings("SpeedLimit"))
        Assert.Equal("5|6", settings("EnterpriseExceptions"))
        Assert.Equal(New Date(2019, 8, 1, 21, 30, 0), CDate(settings("Schedule")))
        Dim catalogUpdate As ITrigger = sched.GetTrigger(New TriggerKey("Trigger1", "Triggers")).Result
        Assert.Equal("21:30", catalogUpdate.GetNextFireTimeUtc.Value.ToLocalTime.ToString("HH:mm"))
    End Sub

    <Fact>
    Public Sub SchedulerHoldsTheCatalogAndSoftwareUpdates()
        NewDataPath()
        Dim service As New DataSyncService
        Dim until As Date = Date.Now.AddSeconds(30)
        While (sched Is Nothing OrElse Not sched.CheckExists(New JobKey("Job2", "Group")).Result) AndAlso Date.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.Equal("CatalogUpdate", sched.GetJobDetail(New JobKey("Job1", "Group")).Result.Description)
        Assert.Equal("SoftwareUpdate", sched.GetJobDetail(New JobKey("Job2", "Group")).Result.Description)
        Dim catalogUpdate As ITrigger = sched.GetTrigger(New TriggerKey("Trigger1", "Triggers")).Result
        Assert.Equal(LormeLix.DataSyncService.My.MySettings.Default.Schedule.ToString("HH:mm"), catalogUpdate.GetNextFireTimeUtc.Value.ToLocalTime.ToString("HH:mm"))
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
            Assert.DoesNotContain("PushData", said)
        Finally
            installed_version = saved
        End Try
    End Sub

    <Fact>
    Public Sub PublicHelpersListFolders()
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
        Assert.Equal({"101"}, clsXML.GetLocalIDs(root))
    End Sub
End Class
