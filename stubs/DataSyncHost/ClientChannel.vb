' Part of the DataSyncHost stand-in: a client's callback channel. One object is both the service's
' IService1DuplexCallback and the session's IContextChannel, as WCF's callback channel is.
Imports System.IO
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.ServiceModel
Imports LormeLix.DataSyncService

Public Class ClientChannel
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly name As String
    Private state As CommunicationState = CommunicationState.Opened
    Private closed As EventHandler

    Public Sub New(name As String)
        MyBase.New(GetType(IService1DuplexCallback))
        Me.name = name
    End Sub

    ''' <summary>The channel as the service sees it.</summary>
    Public ReadOnly Property Channel As IContextChannel
        Get
            Return CType(GetTransparentProxy(), IContextChannel)
        End Get
    End Property

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

    Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return fromType.IsAssignableFrom(GetType(IService1DuplexCallback)) OrElse fromType.IsAssignableFrom(GetType(IContextChannel))
    End Function

    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim message As IMethodCallMessage = CType(msg, IMethodCallMessage)
        Dim method As Reflection.MethodInfo = CType(message.MethodBase, Reflection.MethodInfo)
        Dim result As Object = Nothing
        Select Case method.Name
            Case "get_State" : result = state
            Case "add_Closed" : closed = CType([Delegate].Combine(closed, message.Args(0)), EventHandler)
            Case "remove_Closed" : closed = CType([Delegate].Remove(closed, message.Args(0)), EventHandler)
            ' Close and Abort both go straight to Closed and raise only the Closed event; unlike
            ' WCF, there is no Closing state, and Closing or Faulted handlers added here are
            ' dropped.
            Case "Close", "Abort"
                state = CommunicationState.Closed
                If closed IsNot Nothing Then closed(GetTransparentProxy, EventArgs.Empty)
            Case Else
                If method.DeclaringType Is GetType(IService1DuplexCallback) Then Callback(method.Name, message.Args)
        End Select
        ' Any other channel member does nothing in this stub and returns its type's default value,
        ' such as zero, where WCF's channel does real work.
        If result Is Nothing AndAlso method.ReturnType.IsValueType AndAlso method.ReturnType IsNot GetType(Void) Then result = Activator.CreateInstance(method.ReturnType)
        Return New ReturnMessage(result, Nothing, 0, message.LogicalCallContext, message)
    End Function

    ''' <summary>
    ''' Prints the callback. PushData also writes the dataset to pushdata.xml/.xsd, and the MAIN rows
    ''' not installed or not up to date, what the manager sends to Download when every row is ticked,
    ''' to download.xml/.xsd.
    ''' </summary>
    Private Sub Callback(operation As String, args As Object())
        ' Callbacks reach no client; they are only printed or saved to files.
        If operation <> "PushData" Then
            Console.WriteLine($"[{name}] {operation}({String.Join(", ", args)})")
            Return
        End If
        Dim pushed As New DataSet
        pushed.ReadXmlSchema(New StringReader(CStr(args(1))))
        pushed.ReadXml(New StringReader(CStr(args(0))))
        File.WriteAllText("pushdata.xml", CStr(args(0)))
        File.WriteAllText("pushdata.xsd", CStr(args(1)))
        Console.WriteLine($"[{name}] PushData({String.Join(", ", From t As DataTable In pushed.Tables Select $"{t.TableName}: {t.Rows.Count}")})")
        If pushed.Tables.Contains("MAIN") Then
            Dim download As New DataSet
            download.Tables.Add(pushed.Tables("MAIN").Clone)
            download.Tables(0).TableName = "STATUS"
            For Each row As DataRow In pushed.Tables("MAIN").Select("status <> 'Installed'")
                download.Tables(0).ImportRow(row)
            Next
            download.WriteXml("download.xml")
            download.WriteXmlSchema("download.xsd")
        End If
    End Sub
End Class
