' Downloads catalog zip files and per-enterprise data files from the S3 server into the local data
' folder, and reports progress through the callback, the event log and the shared status table.
' DownloadFiles builds a list of DownloadFileInfo items. Catalog zips are queued only when missing
' locally and are sized with an HTTP HEAD request. Data files are queued when their local MD5
' differs from the remote listing, after stale local files are deleted. DownloadQueuedFiles then
' downloads the items one at a time, and the WebClient event handlers update the counters, the
' status table and per-catalog progress. Each client carries its file's identifiers in its
' QueryString so the handlers can read them back, and ProgressCompleted reports the run's
' completed and error counts.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports Amazon
Imports Amazon.S3
Imports Amazon.S3.Model
Public Class clsDownload
    ''' <summary>
    ''' One queued download. FileNumber and TotalFiles give its position within its catalog, and a
    ''' catalog zip is always file 1 of 1.
    ''' </summary>
    Public Class DownloadFileInfo
        Public Property FileNumber As Integer
        Public Property TotalFiles As Integer
        Public Property URL As String
        Public Property LocalFile As String
        Public Property EntId As ULong
        Public Property CatId As ULong
        Public Property AddedOn As Date
        Public Property CompletedOn As Date
        Public Property FileSize As Long
    End Class
    ''' <summary>
    ''' Filled and drained by DownloadQueuedFiles; the completion handler clears it on cancel, which
    ''' also ends the download loop.
    ''' </summary>
    Private _downloadUrls As New Queue(Of DownloadFileInfo)()
    ''' <summary>
    ''' These three counters are passed to ProgressCompleted; DownloadFiles does not reset
    ''' CompletedDownloads or ErrorDownloads.
    ''' </summary>
    Public TotalDownloads As Integer = 0
    Public CompletedDownloads As Integer = 0
    Public ErrorDownloads As Integer = 0
    ''' <summary>
    ''' Set to 1 when a file starts and to 0 when it completes; the completion handler reports the
    ''' run as done only when this is 0 and the queue is empty.
    ''' </summary>
    Private ActiveDownloads As Integer = 0
    ''' <summary>
    ''' Denominator, and CompletedCatalogs the numerator, of the "Downloaded" TotalProgress
    ''' callback.
    ''' </summary>
    Private TotalCatalogs As Integer = 0
    Private CompletedCatalogs As Integer = 0
    ''' <summary>
    ''' Throttles DownloadProgressChangedHandler, which writes to the status table on every 100th
    ''' call or at 100 percent, then resets this.
    ''' </summary>
    Private counter As Integer = 0
    ''' <summary>
    ''' Times the current file: started before each download, read and reset in the completion
    ''' handler, and read live for the progress speed.
    ''' </summary>
    Private sw As New Stopwatch()
    ''' <summary>
    ''' Serialises status-table updates made from the WebClient progress events.
    ''' </summary>
    Public locker As New Object()
    ''' <summary>
    ''' Used only by ListingFolders for the S3 client.
    ''' </summary>
    Private Shared ReadOnly AccKey As String = "YOUR_AWS_ACCESS_KEY_ID"
    Private Shared ReadOnly SecKey As String = "YOUR_AWS_SECRET_ACCESS_KEY"

    Sub New()
        ' Ensures the local data folder exists before any download path under data_path is
        ' written.
        clsFiles.CreateDataFolder()
    End Sub

    Private Sub CancelDownloadLoop()
        ' Raises ProgressCompleted with the counters as they stand, so listeners learn the run
        ' ended.
        TotalDownloadCompletedHandler(TotalDownloads, CompletedDownloads, ErrorDownloads)
    End Sub

    ''' <summary>
    ''' Builds the download list in two passes, catalog zips then data files, and hands it to
    ''' DownloadQueuedFiles, which blocks until every item is processed. Any unexpected exception
    ''' turns the run into a cancelled one.
    ''' </summary>
    Public Sub DownloadFiles(_catalogs As PMCatalog(), _catalogsdata As PMCatalog())
        Try
            counter = 0
            ' A catalog that appears in both arrays is counted twice here.
            TotalCatalogs = _catalogs.Count + _catalogsdata.Count
            Dim TotalCatalogBytes As ULong = 0
            Dim TotalDataBytes As ULong = 0
            Dim TotalBytes As ULong = 0

            Dim files As New List(Of DownloadFileInfo)
            For Each r As PMCatalog In _catalogs
                WriteToBusy("Preparing Catalog Files for " + r.CatName)
                WriteToEventLog("Preparing Catalog Files for " + r.CatName, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                Dim fn As String = $"{r.CatId}.zip"
                ' The remote key is data/{EntId}/{hash}/Catalogs/{CatId}.zip, while the local copy
                ' drops the hash segment: EntId 5 and CatId 12 give {data_path}\5\Catalogs\12.zip.
                Dim rurl As String = $"data/{r.EntId}/{EnterpriseHash(r.EntId.ToString)}/Catalogs/{fn}"
                Dim lfile As String = $"{data_path}\{r.EntId}\Catalogs\{fn}"
                Dim url As String = s3_server + "/" + rurl
                ' A .err file marks an earlier failed download of this target (see
                ' DownloadErrorHandler); it is removed so this run starts fresh. A failed delete
                ' is only logged.
                Dim errfile As String = lfile & ".err"
                Try
                    If System.IO.File.Exists(errfile) Then
                        System.IO.File.Delete(errfile)
                    End If
                Catch ex As Exception
                    WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                End Try
                ' Presence alone decides: an existing zip is neither re-downloaded nor checked.
                If Not System.IO.File.Exists(lfile) Then
                    Dim fi As New DownloadFileInfo
                    fi.URL = url
                    fi.LocalFile = lfile
                    fi.EntId = r.EntId
                    fi.CatId = r.CatId
                    fi.AddedOn = Date.UtcNow
                    fi.CompletedOn = Nothing
                    fi.FileNumber = 1
                    fi.TotalFiles = 1
                    ' A failed HEAD request yields 0, so the size estimate can undercount.
                    fi.FileSize = GetRemoteFileSize(url)
                    TotalCatalogBytes += fi.FileSize
                    files.Add(fi)
                    WriteToEventLog(r.CatName & " Catalog Download Size: " & FormatBytes(fi.FileSize), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

                    ' Checked only after a catalog was queued; this exit raises ProgressCompleted
                    ' before CancelFinished.
                    If isCancelled Then
                        CancelDownloadLoop()
                        CancelFinished()
                        Return
                    End If
                End If
            Next
            For Each r As PMCatalog In _catalogsdata
                WriteToBusy("Preparing Data Files for " + r.CatName)
                WriteToEventLog("Preparing Data Files for " + r.CatName, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                Dim localfiles As DataTable = clsXML.GetLocalFiles(r.EntId, data_path)
                Dim remotefiles As DataTable = clsXML.GetRemoteFiles(r.EntId)
                ' Local files absent from the remote listing are deleted before comparing, so they
                ' are never considered for download.
                Dim deletefiles As List(Of String) = clsXML.GetDeleteFiles(localfiles, remotefiles)
                If deletefiles.Count > 0 Then
                    WriteToEventLog($"Deleting {deletefiles.Count} old Files for {r.CatName}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    clsFiles.DeleteFiles(deletefiles)
                End If
                WriteToEventLog("Comparing Data Files for " + r.CatName, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                Dim compareFiles As DataTable = clsXML.GetComparedFiles(localfiles, remotefiles)
                If compareFiles.Rows.Count = 0 Then
                    WriteToEventLog("No Files During Compare", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                Else
                    Dim count As Integer = 0
                    Dim DataBytesBefore As ULong = TotalDataBytes
                    For Each fc As DataRow In compareFiles.Rows
                        ' "filename" is the remote key, appended to s3_server below; only its last
                        ' segment names the local file.
                        Dim filename As String = fc("filename")
                        Dim filenamereal As String = Path.GetFileName(filename)
                        ' For example, filename data/5/x/a.dat with path 5\Data gives
                        ' {data_path}\5\Data\a.dat.
                        Dim lfile As String = $"{data_path}\{fc("path")}\{filenamereal}"
                        ' Rejects rows whose path resolves outside data_path, for example a path
                        ' containing "..", before anything is deleted or written.
                        If Not IsInsideFolder(data_path, lfile) Then
                            WriteToEventLog("Skipping file outside the data folder: " & lfile, EventLogEntryType.Warning, "LanleVel Data Sync Service", "LanleVel Service")
                            Continue For
                        End If
                        Dim url As String = s3_server + "/" + filename
                        Dim errfile As String = lfile & ".err"
                        Try
                            If System.IO.File.Exists(errfile) Then
                                System.IO.File.Delete(errfile)
                            End If
                        Catch ex As Exception
                            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        End Try
                        Dim checksum As Object = fc("checksum")
                        Dim localchecksum As String = GetMD5(lfile)
                        ' The file is queued only when the local MD5 differs from the listed
                        ' checksum; a matching file is skipped and not numbered.
                        If Not localchecksum = checksum Then
                            count += 1
                            Dim fi As New DownloadFileInfo
                            fi.URL = url
                            fi.LocalFile = lfile
                            fi.EntId = r.EntId
                            fi.CatId = r.CatId
                            fi.AddedOn = Date.UtcNow
                            fi.CompletedOn = Nothing
                            fi.FileNumber = count
                            ' Provisional total, rewritten after the loop to the number actually
                            ' queued.
                            fi.TotalFiles = compareFiles.Rows.Count
                            fi.FileSize = CType(fc("filesize"), Long)
                            TotalDataBytes += fi.FileSize
                            files.Add(fi)

                            ' This exit calls CancelFinished without CancelDownloadLoop, so
                            ' ProgressCompleted is not raised here.
                            If isCancelled Then
                                CancelFinished()
                                Return
                            End If
                        End If
                    Next
                    ' Only the queued files are counted, so the last one queued completes the catalog.
                    For Each queued As DownloadFileInfo In files.Where(Function(f) f.EntId = r.EntId AndAlso f.CatId = r.CatId)
                        ' For example, 10 compared rows of which 3 differ give files numbered 1, 2
                        ' and 3, each with TotalFiles 3.
                        queued.TotalFiles = count
                    Next
                    ' The per-catalog size is the growth of the running data total during this
                    ' catalog.
                    WriteToEventLog(r.CatName & " Download Size: " & FormatBytes(TotalDataBytes - DataBytesBefore), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    If isCancelled Then
                        CancelFinished()
                        Return
                    End If
                End If
            Next
            ' With nothing queued, ProgressCompleted(0, 0) is raised directly and no download loop
            ' runs.
            If files.Count <> 0 Then
                WriteToEventLog("Catalog Download Size: " & FormatBytes(TotalCatalogBytes) & vbNewLine & "Data Download Size: " & FormatBytes(TotalDataBytes) & vbNewLine & "Total Size: " & FormatBytes(TotalCatalogBytes + TotalDataBytes), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                ' Every callback use is guarded by isFaulted(), so a faulted callback channel does
                ' not stop the downloads.
                If isFaulted() = False Then callback.BusyMessage("Estimated Download Size: " & FormatBytes(TotalCatalogBytes + TotalDataBytes))
                DownloadQueuedFiles(files)
            Else
                RaiseEvent ProgressCompleted(0, 0)
                Return
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
            ' The run ends as a cancelled one with an error, so listeners hear of it and nothing is installed.
            isCancelled = True
            ' Counts the failure so that ProgressCompleted reports at least one error.
            ErrorDownloads += 1
            CancelDownloadLoop()
        End Try
    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath. The root gets a trailing separator so that
    ''' C:\data does not match C:\data2\x. The comparison ignores case, and any path error counts as
    ''' outside.
    ''' </summary>
    Private Shared Function IsInsideFolder(basePath As String, candidate As String) As Boolean
        Try
            Dim root As String = Path.GetFullPath($"{basePath}\")
            Dim full As String = Path.GetFullPath(candidate)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a HEAD request and reads Content-Length. On any exception the size stays "0"; a
    ''' missing header converts to 0 as well.
    ''' </summary>
    Private Function GetRemoteFileSize(myurl As String) As Long
        WriteToEventLog("Getting Remote File Size for " + myurl, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        Dim filesize As String = "0"
        Try
            Dim request As System.Net.WebRequest = WebRequest.Create(myurl)
            request.Method = "HEAD"
            Using response As System.Net.WebResponse = request.GetResponse()
                filesize = response.Headers.Get("Content-Length")
            End Using
        Catch ex As Exception
            WriteToEventLog("Error getting remote file size for " + myurl + vbNewLine + vbNewLine + ex.Message, EventLogEntryType.Warning, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
        WriteToEventLog("URL: " + myurl + vbNewLine + "Filesize: " + FormatBytes(filesize), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        Return Convert.ToInt64(filesize)
    End Function

    ''' <summary>
    ''' Downloads sequentially, each file with a fresh WebClient whose task is waited on, so the
    ''' progress and completion handlers run while this loop blocks. An item is dequeued before its
    ''' download starts, so an exception is logged and the loop moves on to the next item.
    ''' </summary>
    Private Sub DownloadQueuedFiles(files As List(Of DownloadFileInfo))
        _downloadUrls.Clear()
        TotalDownloads = files.Count
        For Each x In files
            _downloadUrls.Enqueue(x)
        Next
        Dim count As Integer = 0
        While _downloadUrls.Count > 0
            Try
                ' Forces TLS 1.2 for the connections that follow.
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Using client As New WebClient()
                    Dim dlinfo As DownloadFileInfo = _downloadUrls.Dequeue()
                    count += 1
                    AddHandler client.DownloadProgressChanged, AddressOf client_DownloadProgressChanged
                    AddHandler client.DownloadFileCompleted, AddressOf client_DownloadFileCompleted
                    client.Headers.Add(HttpRequestHeader.Referer, "LanleVel Data Warehouse")
                    ' These values ride on the client so both event handlers can recover which
                    ' file and catalog they belong to; filesize starts at "0" and the progress
                    ' handler overwrites it.
                    client.QueryString.Add("file", dlinfo.LocalFile)
                    client.QueryString.Add("entid", dlinfo.EntId)
                    client.QueryString.Add("catid", dlinfo.CatId)
                    client.QueryString.Add("filenumber", dlinfo.FileNumber)
                    client.QueryString.Add("totalfiles", dlinfo.TotalFiles)
                    client.QueryString.Add("filesize", "0")
                    DownloadBeginHandler(dlinfo.LocalFile, TotalDownloads, CompletedDownloads, dlinfo.EntId, dlinfo.CatId, dlinfo.FileNumber, dlinfo.TotalFiles)
                    ' Together with the empty queue, this 0-to-1 flip lets the completion handler
                    ' tell the last file apart.
                    ActiveDownloads = 1
                    sw.Start()
                    Dim fileUri As New Uri(dlinfo.URL)
                    ' Only the last segment is re-escaped: .../Catalogs/my file.zip becomes
                    ' .../Catalogs/my%20file.zip, and the parent is kept as AbsoluteUri already
                    ' has it.
                    Dim filename As String = Uri.EscapeDataString(Path.GetFileName(fileUri.LocalPath))
                    Dim url_parent As String = fileUri.AbsoluteUri.Remove(fileUri.AbsoluteUri.Length - fileUri.Segments.Last.Length)
                    Dim escaped_url As String = $"{url_parent}{filename}"
                    Dim downloadTask As Task = client.DownloadFileTaskAsync(New System.Uri(escaped_url), dlinfo.LocalFile)
                    downloadTask.Wait()
                    ' The completion handler has already summed up a cancel that emptied the queue.
                    If isCancelled AndAlso _downloadUrls.Count <> 0 Then
                        WriteToEventLog("Downloads Cancelled", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        ErrorDownloads += _downloadUrls.Count
                        _downloadUrls.Clear()
                        TotalDownloadCompletedHandler(TotalDownloads, CompletedDownloads, ErrorDownloads)
                    End If
                End Using
            Catch ex As Exception
                WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Runs once per file, for success, error or cancel alike, so CompletedDownloads counts
    ''' attempts and ErrorDownloads counts the failures among them. The identifiers are read back
    ''' from the sender's QueryString.
    ''' </summary>
    Private Sub client_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs)
        Try
            CompletedDownloads += 1
            ActiveDownloads = 0
            Dim t As Long = sw.ElapsedMilliseconds
            sw.Reset()
            Dim filename As String
            Dim entid, catid As ULong
            Dim filenumber, totalfiles As Integer
            Dim filesize As Long
            Using client = DirectCast(sender, WebClient)
                filename = client.QueryString("file")
                entid = client.QueryString("entid")
                catid = client.QueryString("catid")
                filenumber = client.QueryString("filenumber")
                totalfiles = client.QueryString("totalfiles")
                filesize = client.QueryString("filesize")
            End Using
            ' Size in bytes over elapsed seconds over 1024: 2,048,000 bytes in 4000 ms gives "500
            ' kbps". The size is the last TotalBytesToReceive seen, or 0 if no progress event
            ' fired.
            Dim avrgspeed As String = ((filesize / (t / 1000) / 1024).ToString("#") & " kbps")
            DownloadCompletedHandler(filename, TotalDownloads, CompletedDownloads, entid, catid, filenumber, totalfiles, avrgspeed, filesize, t)
            ' The error path also writes the .err marker and deletes the partial file.
            If e.Error IsNot Nothing Then
                ErrorDownloads += 1
                DownloadErrorHandler(filename, e.Error.ToString, entid.ToString, catid.ToString)
            End If
            ' On cancel, every file still queued counts as an error. Clearing the queue also ends
            ' the While loop in DownloadQueuedFiles.
            If e.Cancelled Or isCancelled Then
                WriteToEventLog("Downloads Cancelled", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                ErrorDownloads += _downloadUrls.Count
                _downloadUrls.Clear()
                TotalDownloadCompletedHandler(TotalDownloads, CompletedDownloads, ErrorDownloads)
                Return
            End If
            ' Normal end of a run: the finished file was the last one dequeued.
            If _downloadUrls.Count = 0 And ActiveDownloads = 0 Then
                TotalDownloadCompletedHandler(TotalDownloads, CompletedDownloads, ErrorDownloads)
            End If
        Catch ex As Exception
            ErrorDownloads += 1
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the active download once isCancelled is set. It also records the expected size for
    ''' the completion handler and reports the speed as bytes received over stopwatch time.
    ''' </summary>
    Private Sub client_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        Dim client As WebClient = DirectCast(sender, WebClient)
        Dim filename As String = client.QueryString("file")
        Dim entid As ULong = client.QueryString("entid")
        Dim catid As ULong = client.QueryString("catid")
        If isCancelled Then
            client.CancelAsync()
            Return
        End If
        client.QueryString.Set("filesize", e.TotalBytesToReceive)
        Dim avrgspeed As String = $"{((e.BytesReceived / 1024) / sw.Elapsed.TotalSeconds).ToString("0.00")} kbps"
        Dim progress As Integer = -1
        ' For CatId 0, progress is tracked by file count in DownloadCompletedHandler, so the byte
        ' percentage is withheld as -1.
        If Not catid = "0" Then
            progress = e.ProgressPercentage
        End If
        DownloadProgressChangedHandler(filename, progress, entid, catid, avrgspeed)
    End Sub

    Private Sub DownloadBeginHandler(filename As String, _totaldownloads As Integer, _completeddownloads As Integer, entid As ULong, catid As ULong, filenumber As Integer, totalfiles As Integer)
        ' The callback gets the bare name without folder or extension.
        Dim onlyfilename As String = Path.GetFileNameWithoutExtension(filename)
        If isFaulted() = False Then callback.TotalProgress(filenumber, totalfiles, onlyfilename, entid, catid, "Downloading")
    End Sub

    Private Sub TotalDownloadCompletedHandler(totaldownloads As Integer, completeddownloads As Integer, errordownloads As Integer)
        WriteToEventLog($"Total Downloads Completed{vbNewLine}{vbNewLine}Errors: {errordownloads}{vbNewLine}Total: {completeddownloads}/{totaldownloads}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        RaiseEvent ProgressCompleted(completeddownloads, errordownloads)
    End Sub

    ''' <summary>
    ''' For CatId 0, each file advances the catalog by file count, and only the last file
    ''' (filenumber equal to totalfiles) completes it. Any other CatId is a single zip that
    ''' completes the catalog at once.
    ''' </summary>
    Private Sub DownloadCompletedHandler(filename As String, totaldownloads As Integer, completeddownloads As Integer, entid As ULong, catid As ULong, filenumber As Integer, totalfiles As Integer, avrgspeed As String, totalsize As Long, time_elapsed As Long)
        Dim onlyfilename As String = Path.GetFileNameWithoutExtension(filename)
        Dim t As TimeSpan = TimeSpan.FromMilliseconds(time_elapsed)
        WriteToEventLog($"Download Completed: {filename}{vbNewLine}{vbNewLine}Total: {completeddownloads}/{totaldownloads}{vbNewLine}Entid: {entid}{vbNewLine}Catid: {catid}{vbNewLine}Average Speed: {avrgspeed}{vbNewLine}Total Size: {totalsize}{vbNewLine}Time Elapsed: {t.Minutes} Minutes and {t.Seconds} Seconds", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        If catid = "0" Then
            ' Floor of the file fraction: file 2 of 3 gives 66.
            Dim percent As Integer = Convert.ToInt32(Math.Floor(filenumber / totalfiles * 100))
            If isFaulted() = False Then callback.DownloadProgress(entid, catid, percent, onlyfilename, "0 kbps")
            DownloadProgressChangedHandler(onlyfilename, percent, entid, catid, "0 kbps")
            If filenumber <> totalfiles Then Return
        End If
        CompletedCatalogs += 1
        ' A progress of 100 bypasses the throttle in DownloadProgressChangedHandler, so the final
        ' state always reaches the status table.
        DownloadProgressChangedHandler(onlyfilename, 100, entid, catid, "0 kbps")
        If isFaulted() = False Then callback.TotalProgress(CompletedCatalogs, TotalCatalogs, onlyfilename, entid, catid, "Downloaded")

    End Sub

    Private Sub DownloadErrorHandler(filename As String, message As String, entid As String, catid As String)
        WriteToEventLog($"Error Downloading: {filename}{vbNewLine}Error Message: {message}", EventLogEntryType.Warning, "LanleVel Data Sync Service", "LanleVel Service")
        Try
            Dim errfile As String = filename + ".err"
            File.WriteAllText(errfile, message)
            If System.IO.File.Exists(filename) Then
                System.IO.File.Delete(filename)
            End If
            Try
                If status.Rows.Count = 0 Then Return
                ' Matches on CAT_ID and ENT_ID as strings and updates only the first matching row.
                Dim f() As DataRow = status.Select($"CAT_ID='{catid}' And ENT_ID='{entid}'")
                If f.Count <> 0 Then
                    Dim sr As DataRow = f.First
                    If sr IsNot Nothing Then
                        sr("status") = "Error"
                    End If
                End If
            Catch ex As Exception
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
            End Try
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
    End Sub

    ''' <summary>
    ''' The counter is shared across files and reset after each flush, so roughly one update in a
    ''' hundred reaches the table unless progress is 100.
    ''' </summary>
    Private Sub DownloadProgressChangedHandler(filename As String, progress As Integer, entid As ULong, catid As ULong, downloadspeed As String)
        counter += 1
        If counter >= 100 Or progress = 100 Then
            SyncLock locker
                Try
                    If status.Rows.Count = 0 Then Return
                    Dim f() As DataRow = status.Select($"CAT_ID='{catid.ToString}' And ENT_ID='{entid.ToString}'")
                    If f.Count <> 0 Then
                        Dim sr As DataRow = f.First
                        If sr IsNot Nothing Then
                            sr("status") = "Downloading"
                            sr("downloadspeed") = downloadspeed
                            ' A progress of -1 leaves the stored progress unchanged, while the
                            ' status and speed are still updated.
                            If Not progress = -1 Then
                                sr("progress") = progress.ToString()
                            End If
                            If isFaulted() = False Then callback.DownloadProgress(entid, catid, progress, filename, downloadspeed)
                        End If
                    End If
                Catch ex As Exception
                    WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                End Try
            End SyncLock

            counter = 0
        End If

    End Sub

    ''' <summary>
    ''' Lists the immediate sub-folder names under _folder in the bucket, 10 keys per request,
    ''' following continuation tokens until the response is no longer truncated. Only S3 errors are
    ''' caught; they are logged, and the names gathered so far are returned.
    ''' </summary>
    Public Shared Function ListingFolders(_folder As String) As List(Of String)
        Dim myfolders As List(Of String) = New List(Of String)
        Try
            Using client As AmazonS3Client = New AmazonS3Client(AccKey, SecKey, RegionEndpoint.USEast1)
                Dim lstFolders As New ListObjectsV2Request()
                With lstFolders
                    .BucketName = "LanleVel"
                    .MaxKeys = 10
                    .Prefix = _folder + "/"
                    .Delimiter = "/"
                End With
                Dim lstFolders_response As ListObjectsV2Response
                Do
                    lstFolders_response = client.ListObjectsV2(lstFolders)

                    ' Process response
                    For Each folder As String In lstFolders_response.CommonPrefixes
                        ' Index 1 is the second path segment: prefix data/ with common prefix
                        ' data/123/ gives 123. This is the child name only when _folder itself
                        ' contains no slash.
                        myfolders.Add(folder.Split("/"c)(1))
                    Next

                    lstFolders.ContinuationToken = lstFolders_response.NextContinuationToken
                Loop While lstFolders_response.IsTruncated
            End Using
        Catch ex As AmazonS3Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        End Try
        Return myfolders
    End Function

    ''' <summary>
    ''' Raised once per run with the completed and error counts, or with (0, 0) when nothing needed
    ''' downloading.
    ''' </summary>
    Public Event ProgressCompleted(ByVal completed As Integer, ByVal errors As Integer)
    ''' <summary>
    ''' Uses binary units of 1024 and two decimals from FormatNumber: 1536 gives "1.50 KB", and 500
    ''' gives "500.00 bytes".
    ''' </summary>
    Public Function FormatBytes(BytesCaller As ULong) As String
        Try
            Select Case BytesCaller
                Case Is >= 1099511627776
                    Dim dblBytes As Double = CDbl(BytesCaller / 1099511627776) 'TB
                    Return FormatNumber(dblBytes, 2).ToString & " TB"
                Case 1073741824 To 1099511627775
                    Dim dblBytes As Double = CDbl(BytesCaller / 1073741824) 'GB
                    Return FormatNumber(dblBytes, 2).ToString & " GB"
                Case 1048576 To 1073741823
                    Dim dblBytes As Double = CDbl(BytesCaller / 1048576) 'MB
                    Return FormatNumber(dblBytes, 2).ToString & " MB"
                Case 1024 To 1048575
                    Dim dblBytes As Double = CDbl(BytesCaller / 1024) 'KB
                    Return FormatNumber(dblBytes, 2).ToString & " KB"
                Case 0 To 1023
                    Dim dblBytes As Double = BytesCaller 'bytes
                    Return FormatNumber(dblBytes, 2).ToString & " bytes"
                Case Else
                    Return ""
            End Select
        Catch
            Return ""
        End Try
    End Function

End Class
