' Keeps an id folder's manifest.xml in step with a remote copy, and records recently updated items
' in a shared XML document. Local and remote manifests are read into DataTables with the same
' seven columns by GetLocalFiles and GetRemoteFiles. GetComparedFiles and GetDeleteFiles then
' match those tables by file name to give the files to download and the local paths to delete.
' CreateXML and UpdateXML write manifests from the files on disk and rely on UpdatePaths to set
' shared folder fields for one id at a time, so interleaved calls for different ids would read
' each other's paths. CreateRecentlyUpdatedXML must run before the Add methods and
' SaveRecentlyUpdatedXML, which all use the shared xmlDoc field.
Imports System.IO
Imports System.Xml
Imports System.Threading
Imports System.Collections.Generic
Imports System.Data
Imports System.Net

Public Class clsXML

    ''' <summary>
    ''' Shared recently-updated document. It is Nothing until CreateRecentlyUpdatedXML runs, and
    ''' every Add method and SaveRecentlyUpdatedXML dereference it.
    ''' </summary>
    Public Shared xmlDoc As XmlDocument

    ''' <summary>
    ''' Folder paths for the id last passed to UpdatePaths. They are shared by all callers and stay
    ''' empty strings until the first call.
    ''' </summary>
    Private Shared entfolder As String = ""
    Private Shared sym2Dfolder As String = ""
    Private Shared sym3Dfolder As String = ""
    Private Shared filesfolder As String = ""
    Private Shared imagesfolder As String = ""
    Private Shared materialsfolder As String = ""
    Private Shared swatchesfolder As String = ""

    ''' <summary>
    ''' Full paths of the four .7z archives that CreateXML lists, each inside its own folder under
    ''' the id folder.
    ''' </summary>
    Private Shared filesfile As String = ""
    Private Shared imagesfile As String = ""
    Private Shared materialsfile As String = ""
    Private Shared swatchesfile As String = ""

    ''' <summary>
    ''' Builds the list of files to download by comparing a local table (dt_local) with a remote table
    ''' (dt_remote), both shaped like the output of GetLocalFiles and GetRemoteFiles. Rows are matched on
    ''' the bare file name only, across all folders. Local rows with no remote match are not
    ''' returned here; GetDeleteFiles returns those.
    ''' </summary>
    Public Shared Function GetComparedFiles(dt_local As DataTable, dt_remote As DataTable) As DataTable
        ' catid is always written as 0 here. filesize is typed so that the remote table's value is
        ' stored as a number.
        Dim dt_compared As New DataTable
        With dt_compared.Columns
            .Add("entid")
            .Add("catid")
            .Add("filename")
            .Add("path")
            .Add("checksum")
            .Add("filesize", GetType(ULong))
        End With

        Dim FilterStr As String = ""

        Try
            For Each dr As DataRow In dt_remote.Rows
                ' Quotes are doubled for the DataTable filter syntax, so a name like O'Neil.sym
                ' becomes name='O''Neil.sym' instead of ending the literal early.
                FilterStr = String.Format("name='{0}'", dr("name").replace("'", "''"))
                Dim drResults As DataRow() = dt_local.Select(FilterStr)
                ' Only the first matching local row is compared, whatever its folder. A queued row
                ' has path built as entid plus folder, e.g. entid 12 and Symbols\2D give
                ' 12\Symbols\2D, and filename is the remote relative path.
                If drResults.Count = 0 Then
                    'File not present, must be added
                    dt_compared.Rows.Add(dr("entid"), 0, dr("filename"), dr("entid") & "\" & dr("path"), dr("checksum"), dr("filesize"))
                Else
                    ' Checksums are compared as strings, and any difference queues the remote file
                    ' as an update.
                    Dim checksum1 As String = drResults(0)("checksum")
                    Dim checksum2 As String = dr("checksum")
                    If checksum1 <> checksum2 Then
                        'Checksum different, must be updated
                        dt_compared.Rows.Add(dr("entid"), 0, dr("filename"), dr("entid") & "\" & dr("path"), dr("checksum"), dr("filesize"))
                    End If
                End If
            Next
            ' Remote files whose name and checksum both match a local row add no row, so an empty
            ' table means nothing to fetch.
            Return dt_compared
        Catch ex As Exception
            ' The logged text is the last filter built, which names the remote row being processed
            ' when the failure happened. The exception is then passed on to the caller.
            WriteToEventLog(FilterStr, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the "filename" value of each local row (dt_local) whose name is absent from the remote
    ''' table (dt_remote). When the input comes from GetLocalFiles, that value is the full local path.
    ''' </summary>
    Public Shared Function GetDeleteFiles(dt_local As DataTable, dt_remote As DataTable) As List(Of String)
        Dim delete_files As New List(Of String)
        Dim FilterStr As String = ""

        For Each dr As DataRow In dt_local.Rows
            FilterStr = String.Format("name='{0}'", dr("name").replace("'", "''"))
            Dim drResults As DataRow() = dt_remote.Select(FilterStr)
            ' A local file is kept whenever its name appears anywhere in the remote table, even in
            ' another folder or with another checksum. Changed files are handled by
            ' GetComparedFiles instead.
            If drResults.Count = 0 Then
                delete_files.Add(dr("filename"))
            End If
        Next

        Return delete_files
    End Function

    ''' <summary>
    ''' Reads the id's local manifest.xml into a table of the files it lists that also exist on
    ''' disk. filename holds the full local path and path holds the relative backslash folder. With
    ''' no manifest it returns an empty table. On any read error it logs and returns the rows
    ''' already added, so callers see missing files rather than an exception.
    ''' </summary>
    Public Shared Function GetLocalFiles(_id As String, root_folder As String) As DataTable
        Dim xDoc As XmlDocument
        Dim dt_local As New DataTable

        With dt_local.Columns
            .Add("name")
            .Add("version")
            .Add("checksum")
            .Add("filesize", GetType(UInt64))
            .Add("filename")
            .Add("path")
            .Add("entid")
        End With

        Try
            ' This call only refreshes the shared folder fields; the paths below are built
            ' independently of them.
            UpdatePaths(root_folder, _id)

            Dim manifestFile As String = String.Format("{0}\{1}\manifest.xml", root_folder, _id)
            If File.Exists(manifestFile) = False Then Return dt_local

            xDoc = ReadXML(manifestFile)

            Dim n As Integer = 0
            ' paths and the XPath list are parallel, and n indexes paths for the section being
            ' read. For example, the fifth section, symbols/symbols2d, maps to Symbols\2D.
            Dim paths As String() = {"Files", "Images", "Materials", "Swatches", "Symbols/2D", "Symbols/3D"}
            For Each pathname As String In {"files", "images", "materials", "swatches", "symbols/symbols2d", "symbols/symbols3d"}

                Dim x As String = String.Format("enterprise/data/{0}", pathname)
                Dim xNode As XmlNode = xDoc.SelectSingleNode(x)
                If xNode Is Nothing Then
                    ' n advances even when a section is absent, which keeps it aligned with the
                    ' loop; without this, later files would land under the wrong folder.
                    n += 1
                    Continue For
                End If

                For Each xNode2 As XmlNode In xNode.ChildNodes
                    ' The first attribute is read by position, not by name, so entries written
                    ' with either "name" or "Name" are accepted.
                    Dim name As String = xNode2.Attributes(0).Value
                    Dim checksum As String = xNode2.SelectSingleNode("checksum").InnerText
                    ' Convert.ToUInt64 throws on a missing or non-numeric size, which goes to the
                    ' catch below and cuts the table short.
                    Dim filesize As UInt64 = Convert.ToUInt64(xNode2.SelectSingleNode("filesize").InnerText)

                    Dim filepath As String = String.Format("{0}\{1}\{2}\{3}", root_folder, _id, paths(n).Replace("/", "\"), name)

                    ' Listed files missing from disk are left out, so GetComparedFiles sees them
                    ' as absent and queues them for download.
                    If File.Exists(filepath) Then
                        dt_local.Rows.Add(name, "", checksum, filesize, filepath, paths(n).Replace("/", "\"), _id)
                    End If
                Next
                n += 1
            Next
        Catch ex As Exception
            WriteToEventLog("Error reading local manifest.xml - " & ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

        Return dt_local
    End Function

    ''' <summary>
    ''' Downloads the id's manifest with WebClient and fills a table shaped like GetLocalFiles. Here
    ''' filename is the relative remote path data/&lt;id&gt;/&lt;EnterpriseHash
    ''' value&gt;/&lt;folder&gt;/&lt;name&gt;, while path uses the same backslash folder form as
    ''' local rows.
    ''' </summary>
    Public Shared Function GetRemoteFiles(_id As String) As DataTable
        Dim xDoc As New XmlDocument
        Dim uri As String = ""

        Dim dt_remote As New DataTable
        With dt_remote.Columns
            .Add("name")
            .Add("version")
            .Add("checksum")
            .Add("filesize", GetType(UInt64))
            .Add("filename")
            .Add("path")
            .Add("entid")
        End With

        Try
            ' For id 12 the URL is s3_server followed by /data/12/, the EnterpriseHash(12) value
            ' and /manifest.xml.
            uri = String.Format("{0}/data/{1}/{2}/manifest.xml", s3_server, _id, EnterpriseHash(_id))

            Dim xmlmanifest As String = ""

            ' Allow for TLS 1.2
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Using wcssl As New System.Net.WebClient()
                xmlmanifest = wcssl.DownloadString(uri)
            End Using
            ' LoadXml throws on malformed text, which the catch below logs and rethrows.
            xDoc.LoadXml(xmlmanifest)

            Dim n As Integer = 0
            Dim paths As String() = {"Files", "Images", "Materials", "Swatches", "Symbols/2D", "Symbols/3D"}
            For Each pathname As String In {"files", "images", "materials", "swatches", "symbols/symbols2d", "symbols/symbols3d"}

                Dim x As String = String.Format("enterprise/data/{0}", pathname)
                Dim xNode As XmlNode = xDoc.SelectSingleNode(x)
                If xNode Is Nothing Then
                    n += 1
                    Continue For
                End If

                For Each xNode2 As XmlNode In xNode.ChildNodes
                    Dim name As String = xNode2.Attributes(0).Value
                    Dim checksum As String = xNode2.SelectSingleNode("checksum").InnerText
                    Dim filesize As UInt64 = Convert.ToUInt64(xNode2.SelectSingleNode("filesize").InnerText)
                    ' Folder names keep forward slashes here, e.g. Symbols/2D, because this value
                    ' forms a URL path. The path column gets the backslash form so it matches
                    ' local rows.
                    Dim filepath As String = String.Format("data/{0}/{1}/{2}/{3}", _id, EnterpriseHash(_id), paths(n), name)
                    dt_remote.Rows.Add(name, "", checksum, filesize, filepath, paths(n).Replace("/", "\"), _id)
                Next
                n += 1
            Next
        Catch ex As Exception
            ' On any failure the error is logged and thrown on: an incomplete list would have every
            ' local file missing from it deleted.
            WriteToEventLog("Error reading remote manifest.xml - File: " & uri & " - " & ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
            Throw
        End Try

        Return dt_remote
    End Function

    ''' <summary>
    ''' Lists subfolders of root_folder whose names are numeric and that appear in ent_remote with
    ''' HasSymbols true; all other folders are ignored. ent_remote must already be filled, and
    ''' Directory.GetDirectories throws if root_folder does not exist.
    ''' </summary>
    Public Shared Function GetLocalIDs(root_folder As String) As List(Of String)
        Dim local_ids As New List(Of String)
        For Each dir As String In Directory.GetDirectories(root_folder)
            Dim foldername As String = Path.GetFileName(dir)

            If IsNumeric(foldername) Then
                'See if ID exists in remote ents table
                Dim drResults As DataRow() = ent_remote.Select(String.Format("ID='{0}' AND HasSymbols=True", foldername))
                If drResults.Count > 0 Then
                    local_ids.Add(foldername)
                End If
            End If
        Next
        Return local_ids
    End Function

    ''' <summary>
    ''' Sets every shared folder and archive field for one id, and CreateXML and UpdateXML read
    ''' these fields afterwards. Example: root C:\Data and id 12 give entfolder C:\Data\12,
    ''' sym2Dfolder C:\Data\12\Symbols\2D and filesfile C:\Data\12\Files\Files.7z.
    ''' </summary>
    Private Shared Sub UpdatePaths(root_folder As String, id As String)
        entfolder = String.Format("{0}\{1}", root_folder, id)
        sym2Dfolder = String.Format("{0}\Symbols\2D", entfolder)
        sym3Dfolder = String.Format("{0}\Symbols\3D", entfolder)

        filesfolder = String.Format("{0}\Files", entfolder)
        imagesfolder = String.Format("{0}\Images", entfolder)
        materialsfolder = String.Format("{0}\Materials", entfolder)
        swatchesfolder = String.Format("{0}\Swatches", entfolder)

        filesfile = String.Format("{0}\Files\Files.7z", entfolder)
        imagesfile = String.Format("{0}\Images\Images.7z", entfolder)
        materialsfile = String.Format("{0}\Materials\Materials.7z", entfolder)
        swatchesfile = String.Format("{0}\Swatches\Swatches.7z", entfolder)
    End Sub

    ''' <summary>
    ''' Rewrites an existing manifest's name, code and version, and rebuilds its data section from
    ''' the files now on disk in the six folders. Unlike CreateXML, it lists every file in Files,
    ''' Images, Materials and Swatches, not only the .7z archive. It returns True or throws; a
    ''' missing manifest, node or folder raises an exception.
    ''' </summary>
    Public Shared Function UpdateXML(ByVal id As String, ByVal _name As String, ByVal _code As String, ByVal _version As String, ByVal rootfolder As String) As Boolean
        Try
            Dim xmlFile As String = String.Format("{0}\{1}\manifest.xml", rootfolder, id)
            UpdatePaths(rootfolder, id)

            Dim dDoc As XmlDocument = ReadXML(xmlFile)

            Dim xNode As XmlNode
            xNode = dDoc.SelectSingleNode("enterprise/name")
            ' Replace removes every " Data" occurrence, so "North Data" becomes "North". CreateXML
            ' applies the same rule.
            xNode.InnerText = _name.Replace(" Data", "")

            xNode = dDoc.SelectSingleNode("enterprise/code")
            xNode.InnerText = _code

            xNode = dDoc.SelectSingleNode("enterprise/version")
            xNode.InnerText = _version

            xNode = dDoc.SelectSingleNode("enterprise/data")
            ' RemoveAll clears the data node's children and attributes, so the sections below
            ' replace the old listing instead of adding to it.
            xNode.RemoveAll()

            Dim paths As String() = {filesfolder, imagesfolder, materialsfolder, swatchesfolder}
            Dim names As String() = {"files", "images", "materials", "swatches"}
            'Files Images Materials Swatches
            For i As Integer = 0 To paths.Count - 1
                ' Directory.GetFiles throws if the folder is absent, so all four folders and both
                ' symbol folders must exist.
                Dim files As String() = Directory.GetFiles(paths(i))

                Dim section As XmlElement = dDoc.CreateElement(names(i))
                xNode.AppendChild(section)

                For Each filepath As String In files

                    Dim filename As String = Path.GetFileName(filepath)
                    Dim fInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(filepath)

                    Dim fileElem As XmlElement = dDoc.CreateElement("file")
                    fileElem.SetAttribute("name", filename)
                    section.AppendChild(fileElem)

                    Dim checksumElem As XmlElement = dDoc.CreateElement("checksum")
                    fileElem.AppendChild(checksumElem)

                    ' The checksum text comes from GetMD5 on the file path. GetLocalFiles and
                    ' GetRemoteFiles later compare this exact text.
                    Dim checksumText As XmlText = dDoc.CreateTextNode(GetMD5(filepath))
                    checksumElem.AppendChild(checksumText)

                    Dim sizeElem As XmlElement = dDoc.CreateElement("filesize")
                    fileElem.AppendChild(sizeElem)

                    ' The Long length is turned into its decimal text, e.g. 2048 becomes "2048",
                    ' which GetLocalFiles parses back with Convert.ToUInt64.
                    Dim sizeText As XmlText = dDoc.CreateTextNode(fInfo.Length)
                    sizeElem.AppendChild(sizeText)
                Next
            Next

            'Symbols: 2D 3D
            paths = {sym2Dfolder, sym3Dfolder}
            names = {"symbols2d", "symbols3d"}

            ' Symbol sections nest one level deeper, under data/symbols, matching the
            ' symbols/symbols2d and symbols/symbols3d XPaths that the readers use.
            Dim symbolsElem As XmlElement = dDoc.CreateElement("symbols")
            xNode.AppendChild(symbolsElem)

            For i As Integer = 0 To paths.Count - 1
                Dim files As String() = Directory.GetFiles(paths(i))

                Dim section As XmlElement = dDoc.CreateElement(names(i))
                symbolsElem.AppendChild(section)

                For Each filepath As String In files

                    Dim filename As String = Path.GetFileName(filepath)
                    Dim fInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(filepath)

                    Dim fileElem As XmlElement = dDoc.CreateElement("file")
                    fileElem.SetAttribute("name", filename)
                    section.AppendChild(fileElem)

                    Dim checksumElem As XmlElement = dDoc.CreateElement("checksum")
                    fileElem.AppendChild(checksumElem)

                    Dim checksumText As XmlText = dDoc.CreateTextNode(GetMD5(filepath))
                    checksumElem.AppendChild(checksumText)

                    Dim sizeElem As XmlElement = dDoc.CreateElement("filesize")
                    fileElem.AppendChild(sizeElem)

                    Dim sizeText As XmlText = dDoc.CreateTextNode(fInfo.Length)
                    sizeElem.AppendChild(sizeText)
                Next
            Next

            ' The document is saved only after every section is built, so an exception before this
            ' point leaves the file on disk unchanged.
            SaveXML(dDoc, xmlFile)

        Catch ex As Exception
            Throw ex
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Writes a fresh manifest for the id from scratch. Each of the four archive sections appears
    ''' only when its .7z file exists, and then holds just that one file. Both symbol sections are
    ''' always written and list every file in their folder.
    ''' </summary>
    Public Shared Function CreateXML(ByVal _id As UInt64, ByVal _name As String, ByVal _code As String, ByVal _version As String, ByVal root_folder As String) As Boolean
        Try
            Dim manifestPath As String = String.Format("{0}\{1}\manifest.xml", root_folder, _id)
            ' UpdatePaths takes a String, so the numeric id is used as its decimal text here and
            ' in the path above.
            UpdatePaths(root_folder, _id)

            ' The old manifest is removed first, so the new one is always rebuilt from disk and
            ' never merged with earlier entries.
            If File.Exists(manifestPath) = True Then File.Delete(manifestPath)

            Dim fInfo As FileInfo
            Dim settings As New XmlWriterSettings
            With settings
                .Indent = True
            End With

            Using objWriter As XmlWriter = XmlWriter.Create(manifestPath, settings)
                With objWriter
                    .WriteStartDocument()
                    .WriteStartElement("enterprise")
                    .WriteElementString("id", _id)
                    .WriteElementString("name", _name.Replace(" Data", ""))
                    .WriteElementString("code", _code)
                    .WriteElementString("version", _version)

                    .WriteStartElement("data")

                    ' When an archive is missing its section is omitted, and GetLocalFiles skips
                    ' the absent section through its n counter.
                    If File.Exists(filesfile) = True Then
                        .WriteStartElement("files")
                        fInfo = My.Computer.FileSystem.GetFileInfo(filesfile)
                        .WriteStartElement("file")
                        .WriteStartAttribute("name")
                        .WriteValue(fInfo.Name)
                        .WriteEndAttribute()
                        .WriteElementString("checksum", GetMD5(filesfile))
                        .WriteElementString("filesize", fInfo.Length)
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                    If File.Exists(imagesfile) = True Then
                        .WriteStartElement("images")
                        fInfo = My.Computer.FileSystem.GetFileInfo(imagesfile)
                        .WriteStartElement("file")
                        .WriteStartAttribute("name")
                        .WriteValue(fInfo.Name)
                        .WriteEndAttribute()
                        .WriteElementString("checksum", GetMD5(imagesfile))
                        .WriteElementString("filesize", fInfo.Length)
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                    If File.Exists(materialsfile) = True Then
                        .WriteStartElement("materials")
                        fInfo = My.Computer.FileSystem.GetFileInfo(materialsfile)
                        .WriteStartElement("file")
                        .WriteStartAttribute("name")
                        .WriteValue(fInfo.Name)
                        .WriteEndAttribute()
                        .WriteElementString("checksum", GetMD5(materialsfile))
                        .WriteElementString("filesize", fInfo.Length)
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                    If File.Exists(swatchesfile) = True Then
                        .WriteStartElement("swatches")
                        fInfo = My.Computer.FileSystem.GetFileInfo(swatchesfile)
                        .WriteStartElement("file")
                        .WriteStartAttribute("name")
                        .WriteValue(fInfo.Name)
                        .WriteEndAttribute()
                        .WriteElementString("checksum", GetMD5(swatchesfile))
                        .WriteElementString("filesize", fInfo.Length)
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                    .WriteStartElement("symbols")
                    .WriteStartElement("symbols2d")
                    ' DirectoryInfo.GetFiles throws if the symbol folder is missing, so both
                    ' symbol folders must exist even when they are empty.
                    Dim dInfo As New DirectoryInfo(sym2Dfolder)
                    Dim fileList As FileInfo() = dInfo.GetFiles()
                    For Each fInfo In fileList
                        .WriteStartElement("file")
                        .WriteStartAttribute("Name")
                        .WriteValue(fInfo.Name)
                        .WriteEndAttribute()
                        .WriteElementString("checksum", GetMD5(fInfo.FullName))
                        .WriteElementString("filesize", fInfo.Length)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()

                    .WriteStartElement("symbols3d")
                    dInfo = New DirectoryInfo(sym3Dfolder)
                    fileList = dInfo.GetFiles()
                    For Each fInfo In fileList
                        .WriteStartElement("file")
                        .WriteStartAttribute("name")
                        .WriteValue(fInfo.Name)
                        .WriteEndAttribute()
                        .WriteElementString("checksum", GetMD5(fInfo.FullName))
                        .WriteElementString("filesize", fInfo.Length)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()

                    ' These three calls close symbols, data and enterprise, in that order.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                    .WriteEndDocument()
                End With
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Reads the version text from the manifest under data_path, not under a caller-supplied root.
    ''' It returns "" when the file is missing, unreadable after ReadXML's retries, or lacks a
    ''' version node, because every exception is swallowed.
    ''' </summary>
    Public Shared Function GetVersionFromXML(id As String) As String
        Dim filename As String = String.Format("{0}\{1}\manifest.xml", data_path, id)
        Try
            If IO.File.Exists(filename) = True Then
                Dim xDoc As XmlDocument = ReadXML(filename)
                Return xDoc.SelectSingleNode("enterprise/version").InnerText
            End If
        Catch ex As Exception

        End Try

        Return ""
    End Function

    Public Shared Sub CreateRecentlyUpdatedXML()
        ' Replaces the shared document with one holding only an empty ents root, which discards
        ' any entries added earlier.
        xmlDoc = New XmlDocument()

        ' Create a new node.
        Using writer As XmlWriter = xmlDoc.CreateNavigator().AppendChild()
            writer.WriteStartDocument()
            writer.WriteStartElement("ents")
            writer.WriteEndElement()
            writer.WriteEndDocument()
        End Using
    End Sub

    ''' <summary>
    ''' Upserts an ent element keyed by its id attribute. A new element gets all four attributes,
    ''' and an existing one has code, name and computername overwritten. entid is placed inside the
    ''' XPath quotes as given.
    ''' </summary>
    Public Shared Sub AddEnterpriseRecentlyUpdatedXML(ByVal entid As String, ByVal entcode As String, ByVal entname As String, ByVal computername As String)
        Dim xView As XmlNode = xmlDoc.DocumentElement
        Dim node As XmlNode = xView.SelectSingleNode("/ents/ent[@id='" & entid & "']")

        'Make child elements of element
        If node Is Nothing Then
            ' Add the new node to the document.
            Dim elem As XmlElement = xmlDoc.CreateElement("ent")
            elem.SetAttribute("id", entid)
            elem.SetAttribute("code", entcode)
            elem.SetAttribute("name", entname)
            elem.SetAttribute("computername", computername)
            xView.AppendChild(elem)
        Else
            ' Existing ent elements are expected to carry these attributes, as those created above
            ' always do. An element lacking one makes Attributes(...) return Nothing and the
            ' assignment throw.
            node.Attributes("code").Value = entcode
            node.Attributes("name").Value = entname
            node.Attributes("computername").Value = computername
        End If
    End Sub

    ''' <summary>
    ''' Upserts a cat element under the ent with the same entid. It stores the current size of the
    ''' file at filepath and the caller's date text.
    ''' </summary>
    Public Shared Sub AddCatalogRecentlyUpdatedXML(ByVal entid As String, ByVal catid As String, ByVal catcode As String, ByVal catname As String, ByVal filepath As String, mydate As String)
        Dim xView As XmlNode = xmlDoc.DocumentElement
        Dim node As XmlNode = xView.SelectSingleNode("/ents/ent[@id='" & entid & "']/cat[@id='" & catid & "']")
        ' Length is only read below, and reading it throws FileNotFoundException if the file does
        ' not exist.
        Dim fInfo As New FileInfo(filepath)

        'Make child elements of element
        If node Is Nothing Then
            ' Add the new node to the document.
            Dim node2 As XmlNode = xView.SelectSingleNode("/ents/ent[@id='" & entid & "']")
            ' The parent ent must already have been added by AddEnterpriseRecentlyUpdatedXML;
            ' otherwise node2 is Nothing and AppendChild below throws.
            Dim elem As XmlElement = xmlDoc.CreateElement("cat")
            elem.SetAttribute("id", catid)
            elem.SetAttribute("code", catcode)
            elem.SetAttribute("name", catname)
            elem.SetAttribute("filesize", fInfo.Length)
            elem.SetAttribute("date", mydate)
            node2.AppendChild(elem)
        Else
            node.Attributes("code").Value = catcode
            node.Attributes("name").Value = catname
            node.Attributes("filesize").Value = fInfo.Length
            node.Attributes("date").Value = mydate
        End If
    End Sub

    Public Shared Sub SaveRecentlyUpdatedXML()
        ' Writes the shared document to recently_updated, replacing that file. Nothing added by
        ' the Add methods reaches disk until this runs.
        SaveXML(xmlDoc, recently_updated)
    End Sub

    ''' <summary>
    ''' Loads an XML file, trying up to five times 100 ms apart. A file briefly opened for writing
    ''' elsewhere conflicts with the FileShare.Read mode, and the retries give it time to be
    ''' released. After five failures the last exception is thrown.
    ''' </summary>
    Public Shared Function ReadXML(filename As String) As XmlDocument
        ' This local xmlDoc shadows the shared field, so reading never alters the recently-updated
        ' document.
        Dim xmlDoc As New XmlDocument

        Dim retry As Integer = 5
        Dim lastEx As Exception = Nothing

        While retry > 0
            Try
                Using fs As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    xmlDoc.Load(fs)
                    ' Setting retry to 0 ends the loop after a successful load, which clears an earlier failure.
                    retry = 0
                    lastEx = Nothing
                End Using
            Catch ex As Exception
                lastEx = ex
                Threading.Thread.Sleep(100)
                ' Example: four failures then a success sleep about 400 ms in total and return
                ' normally.
                retry = retry - 1
            End Try
        End While

        If lastEx IsNot Nothing Then
            Throw lastEx
        End If

        Return xmlDoc
    End Function

    Public Shared Sub SaveXML(xmlDoc As XmlDocument, filename As String)
        ' FileMode.Create truncates an existing file before writing. There is no retry here,
        ' unlike ReadXML, so a locked file makes this throw.
        Using fs1 As New System.IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write)
            xmlDoc.Save(fs1)
        End Using
    End Sub
End Class
