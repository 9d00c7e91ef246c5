' Defines the WCF duplex contracts between a data sync service and its clients. IDataSync is what
' clients call, and IService1DuplexCallback is what the service uses to call back into the
' connected client. Every IDataSync operation except SaveSettings and GetSettings is one-way.
' Those one-way calls return nothing, so any reply has to travel over the callback channel.
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports Newtonsoft.Json.Linq
Imports System.Data.SQLite
Imports System.ServiceModel
Imports Amazon.S3
Imports Amazon.S3.Model

''' <summary>
''' Every callback is one-way, so the service never blocks waiting for the client to handle a push.
''' Because of this, each callback must stay a Sub with no return value.
''' </summary>
Public Interface IService1DuplexCallback
    <OperationContract(IsOneWay:=True)>
    Sub PushData(result As String, result_schema As String)
    <OperationContract(IsOneWay:=True)>
    Sub PushStatus(result As String, result_schema As String)
    <OperationContract(IsOneWay:=True)>
    Sub TotalComplete()
    <OperationContract(IsOneWay:=True)>
    Sub DeleteComplete()
    <OperationContract(IsOneWay:=True)>
    Sub ErrorMessage(message As String)
    <OperationContract(IsOneWay:=True)>
    Sub InfoMessage(message As String)
    <OperationContract(IsOneWay:=True)>
    Sub BusyMessage(message As String)
    <OperationContract(IsOneWay:=True)>
    Sub UpdateRequired(message As String, filename As String)
    <OperationContract(IsOneWay:=True)>
    Sub isBusy(_isBusy As Boolean)
    <OperationContract(IsOneWay:=True)>
    Sub ImportProgress(entid As String, catid As String, percentage As Integer, filename As String)
    <OperationContract(IsOneWay:=True)>
    Sub DownloadProgress(entid As String, catid As String, percentage As Integer, filename As String, downloadspeed As String)
    <OperationContract(IsOneWay:=True)>
    Sub TotalProgress(completeddownloads As Integer, totaldownloads As Integer, filename As String, entid As String, catid As String, func As String)
    <OperationContract(IsOneWay:=True)>
    Sub ImportsComplete(importscompleted As Integer)
    <OperationContract(IsOneWay:=True)>
    Sub DownloadsComplete(downloadscompleted As Integer, downloaderrors As Integer)
    <OperationContract(IsOneWay:=True)>
    Sub PreparingDownloads()

End Interface

''' <summary>
''' SessionMode.Required together with a CallbackContract means the endpoint needs a session-capable
''' duplex binding. Without one, the service host refuses to open.
''' </summary>
<ServiceContract(SessionMode:=System.ServiceModel.SessionMode.Required, CallbackContract:=GetType(IService1DuplexCallback))>
Public Interface IDataSync

    ''' <summary>
    ''' As a one-way call, the client resumes as soon as the message is sent. Faults raised by the
    ''' service do not reach the caller.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub GetData()
    <OperationContract(IsOneWay:=True)>
    Sub Download(status As String, status_schema As String)
    <OperationContract(IsOneWay:=True)>
    Sub RemoveCatalogs(catalogs As String, force As Boolean)
    <OperationContract(IsOneWay:=True)>
    Sub RemoveData(data As String)
    <OperationContract(IsOneWay:=True)>
    Sub SetCatalogStatus(catalog_ids As String, status_number As Integer)
    <OperationContract(IsOneWay:=True)>
    Sub Register(systemName As String)
    <OperationContract(IsOneWay:=True)>
    Sub CachedRefresh()
    <OperationContract(IsOneWay:=True)>
    Sub Disconnect(systemName As String)
    ''' <summary>
    ''' This is request-reply, so the client blocks until the save finishes and receives any fault.
    ''' </summary>
    <OperationContract()>
    Sub SaveSettings(ByVal settings As Dictionary(Of String, String))
    ''' <summary>
    ''' This must stay request-reply, because a one-way operation cannot return the dictionary.
    ''' </summary>
    <OperationContract()>
    Function GetSettings() As Dictionary(Of String, String)
    <OperationContract(IsOneWay:=True)>
    Sub MakeBusy()
End Interface
