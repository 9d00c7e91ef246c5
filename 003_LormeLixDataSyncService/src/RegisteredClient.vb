''' <summary>
''' Holds the name, remote address and callback channel of a registered client.
''' </summary>
Public Class RegisteredClient
    Public Property SystemName As String
    Public Property IPAddress As String
    Public Property CallBack As IService1DuplexCallback

End Class
