' Keeps a small XML pointer file in a shared LanleVel folder that records where application data
' lives, along with a multi-user number. GetDataPath and GetMultiUser create the file with
' defaults when it is missing, load it with external resolution turned off, and fall back to
' built-in defaults when a node is absent. The per-enterprise folder getters build on GetDataPath,
' so each call rereads the file. SaveDataPath and SaveMultiUser go through UpdatePointer, which
' edits or appends a child of the root and saves the file. The attributed members return
' constants, read INI values through Win32 profile calls, or have empty bodies.
Imports System.IO
Imports System.Xml
Imports System.Reflection

Public Class PMPointer

   ''' <summary>
   ''' GetDirectoryName returns the parent of the common documents folder, for example
   ''' C:\Users\Public\Documents gives C:\Users\Public. Where there is no such folder (Mono), the PUBLIC
   ''' environment variable, which holds that same folder on Windows, is taken instead.
   ''' </summary>
   Public Shared GetPublicFolder As String = If(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) = "", Environment.GetEnvironmentVariable("PUBLIC"), Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)))
   ''' <summary>
   ''' Shared fields are initialised in declaration order, so GetPublicFolder is already set here;
   ''' C:\Users\Public gives C:\Users\Public\LanleVel.
   ''' </summary>
   Public Shared GetPMFolder As String = String.Format("{0}\LanleVel", GetPublicFolder)
   ''' <summary>
   ''' Default data folder, for example C:\Users\Public\LanleVel\Data; CreatePointerXML writes the
   ''' same value into a new pointer file.
   ''' </summary>
   Public Shared GetDefaultDataPath As String = String.Format("{0}\Data", PMPointer.GetPMFolder)
   Public Shared GetDefaultCatalogDataPath As String = String.Format("{0}\MySQL\MySQL Server 5.6\Data", System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
   ''' <summary>
   ''' Written as MultiUser in a fresh pointer file, and returned by GetMultiUser when that node is
   ''' missing.
   ''' </summary>
   Public Shared GetDefaultMultiUser As Int32 = -1
   ''' <summary>
   ''' Location of the pointer file itself; every read, write, create and delete below goes through
   ''' this path.
   ''' </summary>
   Public Shared GetPointerPath As String = String.Format("{0}\PMPointer.xml", PMPointer.GetPMFolder)
   Public Const GetDefaultDBAddress As String = ""
   Public Const GetDefaultDBPort As String = "53697"
   Public Const GetAWSServer As String = "catalog-db.example"
   Public Const GetAWSPort As String = "53697"
   Public Const GetPMAccessServer As String = "access-db.example"
   Public Const GetPMAccessPort As String = "60294"
   Public Const GetPMServer As String = "server.example"
   Public Const GetPMServerPort As String = "53697"

   ''' <summary>
   ''' Win32 profile calls behind ReadINI and WriteINI; Unicode with the W alias passes the strings
   ''' as UTF-16.
   ''' </summary>
   Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
                              ByVal lpString As String, ByVal lpFileName As String) _
                              As Integer
   Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
                            ByVal lpDefault As String, ByVal lpReturnedString As String, _
                            ByVal nSize As Integer, ByVal lpFileName As String) _
                            As Integer

   'To Read From Path
   Public Shared Function GetDataPath() As String
      ' Creating the file first means Load never meets a missing file; an existing file is left as
      ' it is.
      If File.Exists(PMPointer.GetPointerPath) = False Then
         PMPointer.CreatePointerXML()
      End If

      Dim xdoc As New XmlDocument
      ' With no resolver, external DTDs or entities referenced by the file are not fetched while
      ' loading.
      xdoc.XmlResolver = Nothing
      xdoc.Load(PMPointer.GetPointerPath)
      Dim str As String = PMPointer.GetDefaultDataPath
      ' Absolute path from the document root, so if the root is not named Paths or Data is absent,
      ' the default data path is kept.
      Dim node As XmlNode = xdoc.SelectSingleNode("Paths/Data")
      If Not node Is Nothing Then
         ' An empty Data element yields an empty string, not the default.
         str = node.InnerText
      End If

      Return str
   End Function

   'To get the MasterDB Path
   Public Shared Function GetMasterDBPath() As String
      ' For example, a data path of C:\Users\Public\LanleVel\Data gives
      ' C:\Users\Public\LanleVel\Data\master.db.
      Return String.Format("{0}\master.db", PMPointer.GetDataPath)
   End Function

   'To get Multiuser
   Public Shared Function GetMultiUser() As Int32
      If File.Exists(PMPointer.GetPointerPath) = False Then
         PMPointer.CreatePointerXML()
      End If

      Dim xdoc As New XmlDocument
      xdoc.XmlResolver = Nothing
      xdoc.Load(PMPointer.GetPointerPath)
      Dim MultiUser As Int32 = PMPointer.GetDefaultMultiUser
      Dim Node As XmlNode = xdoc.SelectSingleNode("Paths/MultiUser")
      If Not Node Is Nothing Then
         ' Empty or non-numeric text makes Convert.ToInt32 throw FormatException, and nothing here
         ' catches it.
         MultiUser = Convert.ToInt32(Node.InnerText)
      End If

      Return MultiUser
   End Function

   'Specific Enterprise Files Path
   Public Shared Function GetFilesPath(EnterpriseID As String) As String
      ' With a data path of D:\Data and EnterpriseID 12 this gives D:\Data\12\Files; the ID is
      ' inserted as given.
      Return String.Format("{0}\{1}\Files", PMPointer.GetDataPath, EnterpriseID)
   End Function

   'Specific Enterprise Materials Path
   Public Shared Function GetMaterialsPath(EnterpriseID As String) As String
      Return String.Format("{0}\{1}\Materials", PMPointer.GetDataPath, EnterpriseID)
   End Function

   'Specific Enterprise Swatch Path
   Public Shared Function GetSwatchesPath(EnterpriseID As String) As String
      Return String.Format("{0}\{1}\Swatches", PMPointer.GetDataPath, EnterpriseID)
   End Function

   'Specific Enterprise Images Path
   Public Shared Function GetImagesPath(EnterpriseID As String) As String
      Return String.Format("{0}\{1}\Images", PMPointer.GetDataPath, EnterpriseID)
   End Function

   'Specific Enterprise Symbols Path
   Public Shared Function GetSymbolsPath(EnterpriseID As String) As String
      Return String.Format("{0}\{1}\Symbols", PMPointer.GetDataPath, EnterpriseID)
   End Function

   'Specific Enterprise 2D Symbols Path
   Public Shared Function Get2DSymbolsPath(EnterpriseID As String) As String
      ' Nested one level under the Symbols folder, for example D:\Data\12\Symbols\2D.
      Return String.Format("{0}\{1}\Symbols\2D", PMPointer.GetDataPath, EnterpriseID)
   End Function

   'Specific Enterprise 3D Symbols Path
   Public Shared Function Get3DSymbolsPath(EnterpriseID As String) As String
      Return String.Format("{0}\{1}\Symbols\3D", PMPointer.GetDataPath, EnterpriseID)
   End Function

   'To Read Server Address
   <Obsolete("Deprecated! Server address no longer used!")>
   Public Shared Function GetServerAddress() As String
      Return PMPointer.GetDefaultDBAddress
   End Function

   'To Read server port
   <Obsolete("Deprecated! Server port no longer used!")>
   Public Shared Function GetServerPort() As String
      Return PMPointer.GetDefaultDBPort
   End Function

   'To Read My port
   <Obsolete("Deprecated! My port no longer used!")>
   Public Shared Function GetMyPort() As String
      ' Reads port from the client section of the INI under Program Files, giving the default port
      ' when the file, section or key is absent.
      Return PMPointer.ReadINI(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MySQL\MySQL Server 5.6\my.ini", "client", "port", PMPointer.GetDefaultDBPort)
   End Function

   'To Read My port Installer
   <Obsolete("Deprecated! My port installer no longer used!")>
   Public Shared Function GetMyPortInstaller() As String
      ' Same lookup, but in the mysqld section of a my.ini next to the running assembly.
      Return PMPointer.ReadINI(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\my.ini", "mysqld", "port", PMPointer.GetDefaultDBPort)
   End Function

   'To Read Catalog Data Path
   <Obsolete("Deprecated! Catalog data path no longer used!")>
   Public Shared Function GetCatalogDataPath() As String
      ' Forward slashes in the stored datadir become backslashes, so C:/x/Data comes back as
      ' C:\x\Data.
      Return PMPointer.ReadINI(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MySQL\MySQL Server 5.6\my.ini", "mysqld", "datadir", PMPointer.GetDefaultCatalogDataPath).Replace("/", "\")
   End Function

   'To Read Catalog Data Path Installer
   <Obsolete("Deprecated! Catalog data path installer no longer used!")>
   Public Shared Function GetCatalogDataPathInstaller() As String
      Return PMPointer.ReadINI(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\my.ini", "mysqld", "datadir", PMPointer.GetDefaultCatalogDataPath).Replace("/", "\")
   End Function

   'To Save Server Address
   <Obsolete("Deprecated! Server address no longer used!")>
   Public Shared Sub SaveServerAddress(address As String)
      'Not Used Anymore
   End Sub

   'To Save Server Port
   <Obsolete("Deprecated! Server port no longer used!")>
   Public Shared Sub SaveServerPort(portnumber As String)
   End Sub

   'To Save My Port
   <Obsolete("Deprecated! My port no longer used!")>
   Public Shared Sub SaveMyPort(portnumber As String)
   End Sub

   'To Save My Port in Installer
   <Obsolete("Deprecated! My port installer no longer used!")>
   Public Shared Sub SaveMyPortInstaller(portnumber As String)
   End Sub

   'To save max_pool_memory in Installer 0.7 of the physical GB
   <Obsolete("Deprecated! Pool memory installer no longer used!")>
   Public Shared Sub SavePoolMemoryInstaller()
   End Sub

   'To Save max_pool_memory in Installer
   <Obsolete("Deprecated! Buffer pool size no longer used!")>
   Public Shared Sub SavePoolMemoryInstaller(poolmemory As String)
   End Sub

   'To get Max pool Memory String
   <Obsolete("Deprecated! Pool memory installer string no longer used!")>
   Public Shared Function GetPoolMemoryInstallerString() As String
      ' Dividing bytes by 1024 three times gives gigabytes; the format rounds, groups thousands
      ' and adds a literal G, so 12,884,901,888 bytes gives 12G.
      Return Format(PMPointer.GetPoolMemoryInstallerInteger / 1024 / 1024 / 1024, "###,###,##0G")
   End Function

   'To get Max pool Memory
   <Obsolete("Deprecated! Pool memory installer intreger no longer used!")>
   Public Shared Function GetPoolMemoryInstallerInteger() As ULong
      ' Takes 70% of currently available, not total, physical memory and floors it; 8,589,934,592
      ' bytes available gives 6,012,954,214.
      Return Math.Floor(My.Computer.Info.AvailablePhysicalMemory * 0.7)
   End Function

   'To Save Error Logs from before
   <Obsolete("Deprecated! Error logs installer no longer used!")>
   Public Shared Sub SaveErrorLogsInstaller()
   End Sub

   'To Save Catalog Data Path
   <Obsolete("Deprecated! Catalog data path no longer used!")>
   Public Shared Sub SaveCatalogDataPath(catalogpath As String)
   End Sub

   'To Save Catalog Data Path Installer
   <Obsolete("Deprecated! Catalog data path installer no longer used!")>
   Public Shared Sub SaveCatalogDataPathInstaller(catalogpath As String)
   End Sub

   Public Shared Sub SaveDataPath(FolderPath As String)
      ' The folder text is stored as given in the Data node.
      PMPointer.UpdatePointer(FolderPath, "Data")
   End Sub

   Public Shared Sub SaveMultiUser(MultiUser As Int32)
      ' Stored as decimal text so GetMultiUser can parse it back; -1 becomes "-1".
      PMPointer.UpdatePointer(Convert.ToString(MultiUser), "MultiUser")
   End Sub

   ''' <summary>
   ''' Value is any text stored under the node, such as the MultiUser number; Node is looked
   ''' up as a direct child of the root.
   ''' </summary>
   Private Shared Sub UpdatePointer(Value As String, Node As String)
      If File.Exists(PMPointer.GetPointerPath) = False Then
         PMPointer.CreatePointerXML()
      End If

      Dim xdoc As New XmlDocument
      xdoc.XmlResolver = Nothing
      xdoc.Load(PMPointer.GetPointerPath)
      ' Relative lookup from the root element, so only a direct child named Node matches, whatever
      ' the root is called.
      Dim xnode As XmlNode = xdoc.DocumentElement.SelectSingleNode(Node)
      If xnode Is Nothing Then
         ' Missing node: a new element is appended as the root's last child and the value is
         ' placed inside it.
         Dim xchild As XmlElement = xdoc.CreateElement(Node)
         Dim xtxt As XmlText = xdoc.CreateTextNode(Value)
         xdoc.DocumentElement.AppendChild(xchild)
         ' LastChild is the element appended just above, so the text node lands inside it.
         xdoc.DocumentElement.LastChild.AppendChild(xtxt)
      Else
         xnode.InnerText = Value
      End If

      ' Saving rewrites the whole file; the other nodes are written back as they were loaded.
      xdoc.Save(PMPointer.GetPointerPath)
   End Sub

   Public Shared Function PMPointerExists() As Boolean
      ' Only reports presence; unlike the readers it does not create the file.
      Return File.Exists(PMPointer.GetPointerPath)
   End Function

   Public Shared Sub CreatePointerXML()
      ' CreateDirectory also creates any missing parent folders.
      If Directory.Exists(PMPointer.GetPMFolder) = False Then
         Directory.CreateDirectory(PMPointer.GetPMFolder)
      End If

      ' An existing pointer file is deleted first, so a direct call resets the saved settings to
      ' their defaults.
      If File.Exists(PMPointer.GetPointerPath) Then
         File.Delete(PMPointer.GetPointerPath)
      End If

      Dim xmlsetting As New Xml.XmlWriterSettings
      ' Indented output keeps the file readable and editable by hand.
      xmlsetting.Indent = True

      ' Disposing the writer flushes and closes the file before any caller goes on to load it.
      Using writer As XmlWriter = XmlWriter.Create(PMPointer.GetPointerPath, xmlsetting)
         writer.WriteStartDocument()
         writer.WriteStartElement("Paths")
         ' Same value as GetDefaultDataPath, built again from GetPMFolder.
         writer.WriteElementString("Data", String.Format("{0}\Data", PMPointer.GetPMFolder))
         writer.WriteElementString("MultiUser", Convert.ToString(PMPointer.GetDefaultMultiUser))
         writer.WriteEndElement()
         writer.WriteEndDocument()
      End Using

   End Sub

   ''' <summary>
   ''' After deletion, the next read or save recreates the file with default values.
   ''' </summary>
   Public Shared Sub RemovePointerXML()
      If File.Exists(PMPointer.GetPointerPath) Then
         File.Delete(PMPointer.GetPointerPath)
      End If
   End Sub

   Private Shared Sub WriteINI(ByVal iniFileName As String, ByVal Section As String, _
                        ByVal ParamName As String, _
                        ByVal ParamVal As String)
      ' The Win32 return value is discarded.
      PMPointer.WritePrivateProfileString(Section, ParamName, ParamVal, iniFileName)
   End Sub

   Private Shared Function ReadINI(ByVal IniFileName As String, ByVal Section As String, _
                     ByVal ParamName As String, _
                     ByVal ParamDefault As String) As String
      Dim Ret As Long
      Dim getFromIni As String
      Dim sData As String
      ' A buffer of 1024 spaces for the API to fill; longer values come back cut to fit it.
      sData = Space(1024)
      ' The call returns the number of characters copied, not counting the terminating null.
      Ret = PMPointer.GetPrivateProfileString(Section, ParamName, ParamDefault, sData, Len(sData), IniFileName)
      ' Cuts the buffer to that count; a stored value of 1234 gives Ret 4 and the string "1234".
      getFromIni = Left(sData, Ret)
      Return getFromIni
   End Function

End Class
