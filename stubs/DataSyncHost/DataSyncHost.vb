' STAND-IN for WCF's ServiceHost and dual-HTTP transport (Mono has no WSDualHttpBinding) and for the
' manager client. It creates DataSyncService as ServiceHost would (one instance) and runs the commands
' read one per line from standard input:
'   Register <name> | Disconnect <name> | GetData | CachedRefresh | Download <data.xml> <schema.xsd> |
'   Download cancel | RemoveCatalogs <list> <force> | RemoveData <list> | SetCatalogStatus <ids> <n> |
'   GetSettings | SaveSettings <file of key=value lines> | MakeBusy | Wait <seconds> | Quit
' One-way operations run on their own thread, as WCF runs them; Wait waits, at most that many
' seconds, for those still running. Every call runs with OperationContext.Current on the client's
' channel, which prints each callback the service makes.
Imports System.IO
Imports System.ServiceModel
Imports System.Threading
Imports LormeLix.DataSyncService

Public Module DataSyncHost
    Private ReadOnly running As New List(Of Thread)

    Sub Main()
        Run(Console.In)
        Environment.Exit(0)
    End Sub

    ''' <summary>Runs the commands up to Quit or the end of the input, then waits for calls still running.</summary>
    Public Sub Run(input As TextReader)
        Dim service As IDataSync = CType(Activator.CreateInstance(GetType(DataSyncService)), IDataSync)
        Dim channels As New Dictionary(Of String, ClientChannel)
        Dim channel As New ClientChannel("client")
        Dim line As String = input.ReadLine()
        While line IsNot Nothing AndAlso line.Trim <> "Quit"
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim oneWay As Action = Nothing
            Try
                Select Case If(words.Length = 0, "", words(0))
                    Case ""
                    Case "Register"
                        If Not channels.TryGetValue(words(1), channel) Then
                            channel = New ClientChannel(words(1))
                            channels(words(1)) = channel
                        End If
                        oneWay = Sub() service.Register(words(1))
                    Case "Disconnect"
                        Dim closing As ClientChannel = channels(words(1))
                        channels.Remove(words(1))
                        oneWay = Sub()
                                     service.Disconnect(words(1))
                                     closing.Channel.Close()
                                 End Sub
                    Case "GetData" : oneWay = AddressOf service.GetData
                    Case "CachedRefresh" : oneWay = AddressOf service.CachedRefresh
                    Case "Download"
                        If words(1) = "cancel" Then
                            oneWay = Sub() service.Download("cancel", "")
                        Else
                            Dim data As String = File.ReadAllText(words(1)), schema As String = File.ReadAllText(words(2))
                            oneWay = Sub() service.Download(data, schema)
                        End If
                    Case "RemoveCatalogs" : oneWay = Sub() service.RemoveCatalogs(words(1), CBool(words(2)))
                    Case "RemoveData" : oneWay = Sub() service.RemoveData(words(1))
                    Case "SetCatalogStatus" : oneWay = Sub() service.SetCatalogStatus(words(1), CInt(words(2)))
                    Case "MakeBusy" : oneWay = AddressOf service.MakeBusy
                    Case "GetSettings"
                        OperationContext.Current = NewContext(channel)
                        For Each pair In service.GetSettings()
                            Console.WriteLine($"  {pair.Key}={pair.Value}")
                        Next
                    Case "SaveSettings"
                        OperationContext.Current = NewContext(channel)
                        service.SaveSettings(File.ReadAllLines(words(1)).Where(Function(l) l.Contains("=")).
                            ToDictionary(Function(l) l.Substring(0, l.IndexOf("=")), Function(l) l.Substring(l.IndexOf("=") + 1)))
                        Console.WriteLine("Settings saved")
                    Case "Wait"
                        Dim until As Date = Date.Now.AddSeconds(CDbl(words(1)))
                        For Each t As Thread In running
                            t.Join(TimeSpan.FromTicks(Math.Max(0, (until - Date.Now).Ticks)))
                        Next
                    Case Else
                        Console.WriteLine("Unknown command: " & line)
                End Select
            Catch ex As Exception
                Console.WriteLine($"{line}: {ex.GetType.Name}: {ex.Message}")
            End Try
            If oneWay IsNot Nothing Then StartOneWay(line, oneWay, channel)
            line = input.ReadLine()
        End While
        For Each t As Thread In running
            t.Join()
        Next
        CType(service, IDisposable).Dispose()
    End Sub

    ''' <summary>A call's context: the client's channel, and an incoming message from this machine.</summary>
    Private Function NewContext(channel As ClientChannel) As OperationContext
        Dim context As New OperationContext(channel.Channel)
        Dim message As Channels.Message = Channels.Message.CreateMessage(Channels.MessageVersion.None, "call")
        message.Properties(Channels.RemoteEndpointMessageProperty.Name) = New Channels.RemoteEndpointMessageProperty("127.0.0.1", 0)
        ' Mono keeps the incoming message's setter internal, where WCF's transport sets it.
        GetType(OperationContext).GetProperty("IncomingMessage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(context, message)
        Return context
    End Function

    ''' <summary>Runs a one-way operation on its own thread; a fault is printed, as the client never sees it.</summary>
    Private Sub StartOneWay(line As String, operation As Action, channel As ClientChannel)
        Dim worker As New Thread(
            Sub()
                OperationContext.Current = NewContext(channel)
                Try
                    operation()
                Catch ex As Exception
                    Console.WriteLine($"{line}: {ex.GetType.Name}: {ex.Message}")
                End Try
            End Sub)
        running.RemoveAll(Function(t) Not t.IsAlive)
        running.Add(worker)
        worker.Start()
    End Sub
End Module
