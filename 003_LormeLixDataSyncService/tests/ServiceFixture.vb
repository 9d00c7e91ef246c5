Imports System.Data.SQLite
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' One run's surroundings: its own PUBLIC folder, and the sample data served on this machine with
''' the service's server settings pointed at it.
''' </summary>
Public Module ServiceFixture
    Public ReadOnly Server As String = StartServer()

    Private Function StartServer() As String
        Environment.SetEnvironmentVariable("PUBLIC", NewFolder())
        Environment.CurrentDirectory = NewFolder()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        CatalogSyncServer.CatalogSyncServer.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample"), port)
        Dim url As String = $"http://127.0.0.1:{port}"
        ' A first run's settings upgrade reloads the settings: let it happen before they are pointed here.
        UpgradeSettings()
        LormeLix.DataSyncService.My.MySettings.Default("ApiServer") = url
        LormeLix.DataSyncService.My.MySettings.Default("DataServer") = url
        s3_server = url
        Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", url)
        Return url
    End Function

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "datasync-tests", Guid.NewGuid.ToString("N"))).FullName
    End Function

    ''' <summary>Points the pointer file at an empty data folder, as a new install has.</summary>
    Public Function NewDataPath() As String
        LanleVel.PMPointer.SaveDataPath(NewFolder())
        InitializeSettings()
        Return data_path
    End Function

    Public Function Query(sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using conn As SQLiteConnection = MasterDBConnection(True)
            conn.Open()
            Using cmd As New SQLiteCommand(sql, conn), reader As SQLiteDataReader = cmd.ExecuteReader
                While reader.Read
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString)))
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>Runs host commands as DataSyncHost does and returns what the client was told.</summary>
    Public Function RunHost(commands As String) As String
        Return Told(Sub() DataSyncHost.DataSyncHost.Run(New StringReader(commands)))
    End Function

    ''' <summary>Runs the operation and returns what the clients were told meanwhile.</summary>
    Public Function Told(operation As Action) As String
        Dim output As New StringWriter
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(output)
        Try
            operation()
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString
    End Function
End Module
