Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SQLite

''' <summary>
''' Runs one refresh-and-install cycle. Update calls LoadData, which reads enterprise and catalog
''' lists from the web API and from the local SQLite database, copies remote values onto local rows,
''' and builds the MAIN and STATUS tables. PrepareDownloads then downloads what STATUS lists,
''' OnDownloadCompleted starts the imports, and OnImportComplete reloads local data and pushes it to
''' the client. These methods share tables such as ent_remote, cat_local and status, which each one
''' replaces or edits in place, so the calls have to run in this order.
''' </summary>
Public Class clsUpdater

    ''' <summary>
    ''' Sent as the key query parameter on both remote listing requests.
    ''' </summary>
    Private Const api_key As String = "YOUR_API_KEY"

    ''' <summary>
    ''' Only logs here. All working state is built later by LoadData or LoadLocalData.
    ''' </summary>
    Public Sub New()
        WriteToEventLog("Initializing Updater", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    ''' <summary>
    ''' Only raises the flag. Running work notices it at the checks in Update, PrepareDownloads and
    ''' OnDownloadCompleted, so a step already under way finishes first. OnImportComplete clears the
    ''' flag again after a cancelled install.
    ''' </summary>
    Public Sub Cancel()
        WriteToEventLog("Cancel Clicked", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        isCancelled = True
    End Sub

    ''' <summary>
    ''' Runs the cycle on the caller's thread up to the point where downloads start. On the normal
    ''' path the busy state set here is cleared later by OnImportComplete, not by this method.
    ''' </summary>
    Public Sub Update()

        ' Clears any earlier cancel so that it cannot stop this run.
        isCancelled = False

        ImBusy()

        ' When this reports a server software update, the refresh is skipped and busy is cleared
        ' here instead of in OnImportComplete.
        If CheckForServerSoftwareUpdate() Then
            ImNotBusy()
            Return
        End If

        ' First cancel check, before any network or database work.
        If isCancelled Then
            CancelFinished()
            Return
        End If

        ' The return value is not needed, because LoadData leaves status and the other tables in
        ' shared state for PrepareDownloads.
        LoadData()

        If isCancelled Then
            CancelFinished()
            Return
        End If

        ' Called without an argument, so it downloads from status exactly as CreateMainTable left
        ' it.
        PrepareDownloads()

    End Sub

    ''' <summary>
    ''' Rebuilds the dataset from the local database only, with no web requests and no sync. MAIN is
    ''' compared against whatever remote tables the last LoadData left. Installs and removals call
    ''' it to refresh the client view. Errors are logged and the dataset is returned anyway,
    ''' possibly still holding tables from before the failure.
    ''' </summary>
    Public Function LoadLocalData() As DataSet

        Try

            ' isFaulted guards every use of client and callback. When it returns True, only the
            ' plain log line is written.
            If Not isFaulted() Then
                WriteToBusy("Refreshing Local Data")
                WriteToEventLog($"Local Data Refresh Occurred from {client.SystemName} ({client.IPAddress})", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Else
                WriteToEventLog("Local Data Refresh Occurred with No Clients Connected.", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If

            ' Replaces ent_local, cat_local and data_local before MAIN is compared against them.
            GetLocalTables()

            ' CreateMainTable also clears and refills status as a side effect.
            main_dt = CreateMainTable()

            ' A DataSet cannot hold two tables with the same name, so any table with that name is
            ' removed first. Only the local tables and MAIN are swapped here; the remote tables
            ' stay as the last LoadData left them.
            For Each t As DataTable In {ent_local, cat_local, data_local, main_dt}
                If ds.Tables.Contains(t.TableName) Then ds.Tables.Remove(t.TableName)
                ds.Tables.Add(t)
            Next

            If Not isFaulted() Then
                WriteToEventLog($"Local Refresh Complete. Sending Dataset to ProjectNotify Client at {client.SystemName} ({client.IPAddress})", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Else
                WriteToEventLog("Local Refresh Complete with No Clients Connected.", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

        ' Does not push to the client. Callers such as RemoveCatalogData and OnImportComplete call
        ' PushData after this returns.
        Return ds

    End Function

    ''' <summary>
    ''' Full refresh. It records the check time, logs in, downloads the remote lists, reads the
    ''' local tables, brings local rows in line with remote values, drops disabled remote entries,
    ''' builds MAIN and STATUS, and pushes the dataset to the client. Each step reads tables that
    ''' the step before it built, so the order matters.
    ''' </summary>
    Public Function LoadData() As DataSet

        Try

            If Not isFaulted() Then
                WriteToEventLog($"Data Refresh Occurred from {client.SystemName} ({client.IPAddress})", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Else
                WriteToEventLog("Data Refresh Occurred with No Clients Connected.", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If

            ' Saved before any network work, so the timestamp changes even when a later step
            ' fails.
            My.Settings.LastUpdateCheck = Date.Now
            My.Settings.Save()

            InitializeSettings()

            ' Must come before GetRemoteTables, which reads its catalog testing table from the
            ' login object.
            pmAccess_Login()

            GetRemoteTables()

            ' Local tables are read after the remote ones because both sync steps compare one set
            ' against the other. Logo failures are logged inside downloadLogos and never stop the
            ' refresh.
            GetLocalTables()

            'Download logos
            downloadLogos()

            ' Syncing runs while cat_remote still holds disabled entries. A locally installed
            ' catalog that is disabled remotely is found there and only gets its DISABLE value
            ' copied. A catalog absent from cat_remote would instead be deleted from disk and from
            ' the database.
            SyncEnterpriseTable()

            SyncCatalogTable()

            ' Disabled enterprises and catalogs are removed from the remote tables only after
            ' syncing, so CreateMainTable never offers them as New or Update Required.
            RemoveDisabledEnterprises()
            RemoveDisabledCatalogs()

            ' Clone copies only the schema. These three tables therefore start empty and are
            ' filled by CreateMainTable. status and data_updates end up with the same column
            ' layout, which lets CreateMainTable copy data rows into status by ItemArray.
            cat_updates = cat_remote.Clone
            cat_updates.TableName = "CAT_UPDATES"

            status = cat_remote.Clone
            status.TableName = "STATUS"

            data_updates = data_remote.Clone
            data_updates.TableName = "DATA_UPDATES"
            'Sort the enterprises
            Dim entView = New DataView(ent_remote)
            ' Sorting produces a new table that replaces ent_remote. A DataView shows only current
            ' rows, so the enterprises deleted by RemoveDisabledEnterprises are not carried over.
            entView.Sort = "ENT_NAME ASC"
            ent_remote = entView.ToTable

            ' Must run after the clones above, because CreateMainTable fills cat_updates,
            ' data_updates and status.
            main_dt = CreateMainTable()

            ' Only the first refresh creates the dataset; later refreshes swap tables inside the
            ' same one.
            If ds Is Nothing Then
                ds = New DataSet()
            End If

            'Add all the fresh tables to the dataset
            For Each t As DataTable In {ent_remote, cat_remote, ent_local, cat_local, cat_updates, data_local, data_remote, data_updates, status, main_dt, cat_test}
                ' Swaps each table in by name. This list is everything the client receives,
                ' including the catalog testing table.
                If ds.Tables.Contains(t.TableName) Then
                    ds.Tables.Remove(t.TableName)
                    ds.Tables.Add(t)
                Else
                    ds.Tables.Add(t)
                End If
            Next

            If Not isFaulted() Then
                WriteToBusy("Refresh Complete")
                WriteToEventLog($"Refresh Complete. Sending Dataset to ProjectNotify Client at {client.SystemName} ({client.IPAddress})", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                ' The dataset is sent as XML together with its schema, and only when isFaulted
                ' reports a connected client.
                callback.PushData(ds.GetXml, ds.GetXmlSchema)
            Else
                WriteToEventLog("Refresh Complete with No Clients Connected.", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If

        Catch ex As Exception
            ' Any failure ends the refresh here. Tables already replaced keep their new contents,
            ' the rest keep the old ones, the dataset is still returned, and Update goes on to
            ' PrepareDownloads.
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Compares remote tables against local ones and returns MAIN, which lists catalog lines and
    ''' enterprise data packages with a status of New, Not Installed, Installed or Update Required.
    ''' As side effects it refills status with the rows to download and adds Update Required rows to
    ''' cat_updates and data_updates. If anything throws, the empty, unnamed table made at the start
    ''' is returned.
    ''' </summary>
    Public Function CreateMainTable() As DataTable

        WriteToBusy("Comparing Data Files")

        Dim newtable As New DataTable

        ' Cleared before the Try, so a failed comparison leaves no rows from an earlier run in
        ' status.
        status.Clear()

        Try

            ' difTable collects the rows for MAIN. Because data_remote was built with the same
            ' column order as cat_remote, this clone also accepts data rows.
            Dim difTable As DataTable = cat_remote.Clone
            ' Each distinct pair of ORIGIN_CAT_ID and ENT_ID is one catalog line, and every local
            ' or remote version of that catalog shares the pair.
            Dim uniqueView As DataTable = cat_remote.DefaultView.ToTable(True, "ORIGIN_CAT_ID", "ENT_ID")
            For Each row As DataRow In uniqueView.Rows
                Dim origin_catid As String = row("ORIGIN_CAT_ID")
                Dim entid As String = row("ENT_ID")
                Dim query = $"ORIGIN_CAT_ID='{origin_catid}' and ENT_ID='{entid}'"
                ' Dates in yyyy-MM-dd form sort the same way as text. Comparing END_DATE as text
                ' against today therefore keeps catalogs that end today or later; rows with an
                ' empty END_DATE are kept as well.
                Dim strDate As String = Date.Now.ToString("yyyy-MM-dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                ' The Select sort compares VER as text, so the rows are sorted again with Version,
                ' which compares each dotted part as a number; for example, 1.10 ranks above 1.9.
                ' Element 0 is then the newest version still current. A VER that Version cannot
                ' parse throws here and ends the whole comparison.
                Dim _local() = cat_local.Select(query, "VER DESC").
                    Where(Function(x) x("END_DATE") >= strDate Or x("END_DATE") = "").
                    OrderByDescending(Function(x) New Version(CStr(x("VER")))).ToArray
                Dim _remote() = cat_remote.Select(query, "VER DESC").
                    Where(Function(x) x("END_DATE") >= strDate Or x("END_DATE") = "").
                    OrderByDescending(Function(x) New Version(CStr(x("VER")))).ToArray
                ' When no remote version is current, for example because all have expired or were
                ' removed as disabled, the line gets no MAIN row at all, even if it is installed
                ' locally.
                If _remote.Count = 0 Then
                    '     No Remote Entries for this catalog (disabled etc)
                ElseIf _local.Count = 0 Then
                    '     No Local Entry for this catalog
                    ' Create new entry for most updated Remote catalog 
                    Dim localEntId = ent_local.Select($"ID='{entid}'")
                    ' A catalog new to this machine is queued in status for download only when its
                    ' enterprise is already in ent_local. Otherwise it appears only in MAIN,
                    ' marked Not Installed.
                    If localEntId.Count <> 0 Then
                        Dim updates_row = status.Rows.Add(_remote(0).ItemArray)
                        updates_row("status") = "New"
                        Dim remote_row = difTable.Rows.Add(_remote(0).ItemArray)
                        remote_row("status") = "New"
                    Else
                        Dim remote_row = difTable.Rows.Add(_remote(0).ItemArray)
                        remote_row("status") = "Not Installed"
                    End If
                Else
                    '     Local and Remote entries Exist
                    ' highest remote version that doesn't match 
                    Dim remoteRow = _remote(0)
                    ' Only the newest current version on each side is compared. Local 2.0.3
                    ' against remote 2.1 gives a negative result, so the remote row becomes Update
                    ' Required and is queued. Local 3.0 against remote 2.1 gives a positive
                    ' result, and the line is left out of MAIN.
                    Dim localRow = _local(0)
                    Dim localVer As String = localRow("VER")
                    Dim remoteVer As String = remoteRow("VER")
                    Dim localVersion As New Version(localVer)
                    Dim remoteVersion As New Version(remoteVer)
                    Dim result As Integer = localVersion.CompareTo(remoteVersion)
                    If result > 0 Then
                        ' No Change
                    ElseIf result < 0 Then
                        ' The status is written onto the cat_remote row itself before its values
                        ' are copied, so cat_remote carries the mark too.
                        remoteRow("status") = "Update Required"
                        difTable.Rows.Add(remoteRow.ItemArray)
                        cat_updates.Rows.Add(remoteRow.ItemArray)
                        status.Rows.Add(remoteRow.ItemArray)
                    Else
                        ' When the versions are equal, MAIN shows the local row, marked Installed.
                        Dim tempRow = difTable.Rows.Add(localRow.ItemArray)
                        tempRow("status") = "Installed"
                    End If
                End If
            Next

            'this changed from version and End Date from it matching to having local data, if local data has none installed
            For Each cat As DataRow In data_remote.Rows
                ' Data packages are checked one remote enterprise row at a time against data_local
                ' rows with the same ENT_ID. The New and Not Installed rule is the same as for
                ' catalogs.
                Dim _entid = cat("ENT_ID")
                Dim query = $"ENT_ID='{_entid}'"
                ' Sorted as text, and element 0 is the row compared.
                Dim _local() = data_local.Select(query, "VER DESC")
                Dim localEntId = ent_local.Select($"ID='{_entid}'")
                If _local.Count = 0 Then
                    If localEntId.Count <> 0 Then
                        Dim updates_row = status.Rows.Add(cat.ItemArray)
                        updates_row("status") = "New"
                        Dim remote_row = difTable.Rows.Add(cat.ItemArray)
                        remote_row("status") = "New"
                    Else
                        Dim remote_row = difTable.Rows.Add(cat.ItemArray)
                        remote_row("status") = "Not Installed"
                    End If
                Else
                    ' has local data from enterprise
                    Dim localRow = _local(0)
                    Dim localVer As String = localRow("VER")
                    Dim remoteVer As String = cat("VER")
                    ' Any textual difference counts here. A remote version lower than the local
                    ' one is therefore also marked Update Required, unlike in the catalog
                    ' comparison above. When the versions match, the local row goes into MAIN with
                    ' the Installed default it got in GetLocalTables.
                    If localVer <> remoteVer Then
                        ' Update because versions are different
                        cat("status") = "Update Required"
                        ' As with catalogs, the mark was first written onto the data_remote row
                        ' itself.
                        difTable.Rows.Add(cat.ItemArray)
                        data_updates.Rows.Add(cat.ItemArray)
                        status.Rows.Add(cat.ItemArray)
                    Else
                        ' No update is required because the version matched
                        difTable.Rows.Add(_local(0).ItemArray)
                    End If
                End If
            Next

            ' status text sorts alphabetically: Installed, New, Not Installed, then Update
            ' Required, with rows in each group ordered by ENT_CODE.
            Dim FinalDV As DataView = difTable.DefaultView
            FinalDV.Sort = "status ASC,ENT_CODE ASC"
            newtable = FinalDV.ToTable("MAIN")

            Dim statusDV As DataView = status.DefaultView
            statusDV.Sort = "status ASC,ENT_CODE ASC"
            ' status is replaced by a new sorted table, so a reference taken before this call
            ' still points to the old one. LoadData adds status to the dataset only after this
            ' returns.
            status = statusDV.ToTable
            status.TableName = "STATUS"

            ' Moves every Update Required row to the top by putting a fresh row with the same
            ' values at index 0. Since each goes to index 0 in turn, whichever row is handled last
            ' ends up first.
            Dim updateRows = newtable.Select("status='Update Required'")
            For Each row As DataRow In updateRows
                Dim newRow = newtable.NewRow
                newRow.ItemArray = row.ItemArray
                newtable.Rows.Remove(row)
                newtable.Rows.InsertAt(newRow, 0)
            Next

            ' Writes the whole status table, schema included, to the event log.
            WriteToEventLog("Status Rows: " & status.Rows.Count & vbNewLine & vbNewLine & GetDTtoXML(status), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

        Return newtable
    End Function

    ''' <summary>
    ''' Serialises the table with an inline schema. The last argument also writes related child
    ''' tables.
    ''' </summary>
    Private Function GetDTtoXML(ByRef dt As DataTable) As String
        Dim sw As New StringWriter()
        dt.WriteXml(sw, Data.XmlWriteMode.WriteSchema, True)
        Return sw.ToString()
    End Function

    ''' <summary>
    ''' Builds one column per public property of T, typed like that property, and one row per item.
    ''' The property names of EnterpriseJSON and CatalogJSON therefore become the column names used
    ''' throughout this class. An empty list gives a table with columns but no rows. The rows are
    ''' added but never accepted, so a later Delete removes them at once.
    ''' </summary>
    Private Function ToDataTable(Of T)(ByRef data As List(Of T)) As DataTable
        Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        Dim table As New DataTable()
        For Each prop As PropertyDescriptor In props
            table.Columns.Add(prop.Name, prop.PropertyType)
        Next
        For Each item As T In data
            Dim row As DataRow = table.NewRow()
            For Each prop As PropertyDescriptor In props
                row(prop.Name) = prop.GetValue(item)
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Downloads the enterprise list as JSON and turns its data array into a table. Invalid JSON,
    ''' or a response without a data member, throws out to the handler in GetRemoteTables, which
    ''' logs it.
    ''' </summary>
    Private Function GetRemoteEnterprises() As DataTable

        Dim client = New WebClient()
        Dim json As String
        ' The key goes in the query string of a plain GET request.
        json = client.DownloadString($"{My.Settings.ApiServer}/datawarehouse/getEnterprises.php?key={api_key}")

        Dim job As JObject = JObject.Parse(json)
        Dim data As String = job("data").ToString

        ' Json.NET matches JSON keys to the properties by name, ignoring case. A key missing from
        ' the JSON leaves its property at the type's default.
        Dim myData As List(Of EnterpriseJSON) = JsonConvert.DeserializeObject(Of List(Of EnterpriseJSON))(data)

        Return ToDataTable(myData)

    End Function

    ''' <summary>
    ''' Shape of one enterprise in the API response. The property names become columns such as
    ''' ENT_NAME, DISABLE and DATA_VERSION, which later filters and SQL refer to by name, so
    ''' renaming a property renames its column.
    ''' </summary>
    Public Class EnterpriseJSON
        Public Property ID As ULong
        Public Property ENT_CODE As String
        Public Property ENT_NAME As String
        Public Property URL As String
        Public Property HasImages As Integer
        Public Property HasFiles As Integer
        Public Property HasLayers As Integer
        Public Property HasSymbols As Integer
        Public Property HasSwatches As Integer
        Public Property HasMaterials As Integer
        Public Property DISABLE As Integer
        Public Property created_by As Integer
        Public Property created As String
        Public Property modified As String
        Public Property DATA_VERSION As String
    End Class

    ''' <summary>
    ''' Shape of one catalog in the API response. arColumns in GetRemoteTables and the local catalog
    ''' query use these same names, in this order, after a leading checkbox column.
    ''' </summary>
    Public Class CatalogJSON
        Public Property CAT_ID As ULong
        Public Property ENT_ID As ULong
        Public Property CAT_NAME As String
        Public Property ORIGIN_CAT_ID As ULong
        Public Property VER As String
        Public Property CAT_CODE As String
        Public Property ENT_CODE As String
        Public Property ENT_NAME As String
        Public Property START_DATE As String
        Public Property END_DATE As String
        Public Property DISABLE As Integer
    End Class

    ''' <summary>
    ''' Works like GetRemoteEnterprises, but for the catalog list.
    ''' </summary>
    Private Function GetRemoteCatalogs() As DataTable

        Dim client = New WebClient()
        Dim json As String
        json = client.DownloadString($"{My.Settings.ApiServer}/datawarehouse/getCatalogs.php?key={api_key}")

        Dim job As JObject = JObject.Parse(json)
        Dim data As String = job("data").ToString

        Dim myData As List(Of CatalogJSON) = JsonConvert.DeserializeObject(Of List(Of CatalogJSON))(data)

        Return ToDataTable(myData)

    End Function

    ''' <summary>
    ''' Wraps a typed column with a default value. When the column is added, rows already in the
    ''' table take that default.
    ''' </summary>
    Private Function ToDataColumn(ByVal name As String, ByRef t As Type, ByRef val As Object) As DataColumn
        Dim my_dc = New DataColumn(name, t)
        my_dc.DefaultValue = val
        Return my_dc
    End Function

    ''' <summary>
    ''' Builds three tables. ent_remote holds the enterprises as received, minus DATA_VERSION.
    ''' data_remote holds one catalog-shaped row for each enterprise that has a data version.
    ''' cat_remote holds the catalogs plus checkbox, speed, progress and status columns. A failure
    ''' is logged, and tables not yet replaced keep their contents from the previous refresh.
    ''' </summary>
    Private Sub GetRemoteTables()

        Try

            'Test Catalogs
            cat_test = login.dtCatalogTesting
            ' cat_test comes from the login object, so pmAccess_Login must already have run. The
            ' two RemoveDisabled methods treat a missing or column-less cat_test the same as one
            ' with no matching rows.
            cat_test.TableName = "CAT_TEST"

            WriteToBusy("Getting Tables From Remote Database")
            WriteToEventLog($"Getting Remote Tables from {export_server}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            ' Remote Enterprises

            Dim _tempEnterprise As DataTable = GetRemoteEnterprises()

            ' ent_remote keeps DISABLE and drops DATA_VERSION. _tempEnterprise does the opposite
            ' and is then reshaped into catalog-like rows.
            ent_remote = _tempEnterprise.Copy
            ent_remote.Columns.Remove("DATA_VERSION")
            ent_remote.TableName = "ENT_REMOTE"

            ' Removed here and added again below as a String column with default 0, so every data
            ' row carries DISABLE 0 rather than the enterprise's own value.
            _tempEnterprise.Columns.Remove("DISABLE")

            With _tempEnterprise.Columns
                ' These defaults make each enterprise look like catalog 0, with CAT_ID and
                ' ORIGIN_CAT_ID both 0. GetCatalogIDs and GetSymbolIDs rely on this to tell data
                ' packages from catalogs.
                .Add(ToDataColumn("checkbox", GetType(Boolean), False))
                .Add(ToDataColumn("CAT_ID", GetType(ULong), 0))
                ' An expression column, computed rather than stored. An enterprise named North
                ' gets the CAT_NAME North Data.
                .Add("CAT_NAME", GetType(String), "ENT_NAME + ' Data'")
                .Add(ToDataColumn("ORIGIN_CAT_ID", GetType(ULong), 0))
                .Add(ToDataColumn("CAT_CODE", GetType(String), 0))
                .Add(ToDataColumn("START_DATE", GetType(String), ""))
                .Add(ToDataColumn("END_DATE", GetType(String), ""))
                .Add(ToDataColumn("DISABLE", GetType(String), 0))
                .Add(ToDataColumn("downloadspeed", GetType(String), ""))
                .Add(ToDataColumn("PROGRESS", GetType(String), ""))
                .Add(ToDataColumn("status", GetType(String), "Not Installed"))
            End With

            ' Renamed so the column names match those of the catalog tables.
            _tempEnterprise.Columns("DATA_VERSION").ColumnName = "VER"
            _tempEnterprise.Columns("ID").ColumnName = "ENT_ID"

            ' Same names and same order as the catalog tables: checkbox first, then the
            ' CatalogJSON fields, then downloadspeed, PROGRESS and status. The order matters
            ' because CreateMainTable copies rows between these tables by ItemArray position.
            Dim arColumns() As String = New String() {"checkbox", "CAT_ID", "ENT_ID", "CAT_NAME", "ORIGIN_CAT_ID", "VER", "CAT_CODE", "ENT_CODE", "ENT_NAME", "START_DATE", "END_DATE", "DISABLE", "downloadspeed", "PROGRESS", "status"}
            ' Enterprises with an empty DATA_VERSION get no data row.
            Dim strView As New DataView(_tempEnterprise) With {
                .RowFilter = "VER <> ''"
            }
            ' ToTable with this column list both selects and reorders the columns. The False
            ' argument keeps duplicate rows.
            data_remote = strView.ToTable("DATA_REMOTE", False, arColumns)

            ' Remote Catalogs
            cat_remote = GetRemoteCatalogs()
            cat_remote.TableName = "CAT_REMOTE"


            ' The default is set before the column is added, so existing rows get False.
            Dim SelectCheckBox As New DataColumn With {
                .ColumnName = "checkbox",
                .DataType = GetType(System.Boolean),
                .DefaultValue = False
            }
            With cat_remote.Columns
                .Add(SelectCheckBox)
                .Add("downloadspeed")
                .Add("PROGRESS")
                ' These three are untyped String columns, added at the end to match the tail of
                ' arColumns.
                .Add("status").DefaultValue = "Not Installed"
            End With
            ' Moves checkbox to position 0 so cat_remote lines up with data_remote.
            SelectCheckBox.SetOrdinal(0)

            WriteToBusy("Done Getting Tables From Remote Database")
            WriteToEventLog($"Done getting remote tables from MySQL.{Environment.NewLine}{Environment.NewLine}Remote Enterprise Rows: {ent_remote.Rows.Count}{Environment.NewLine}Remote Catalog Rows: {cat_remote.Rows.Count}{Environment.NewLine}Test Catalog Rows: {cat_test.Rows.Count}{Environment.NewLine}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Reads enterprises and catalogs from the local SQLite database into ent_local, data_local and
    ''' cat_local. They are shaped like their remote counterparts so the two sides can be compared
    ''' and copied. A pending migration file is applied first, so migrated enterprises show up in
    ''' this same read.
    ''' </summary>
    Private Sub GetLocalTables()
        Try

            ' Migrate enterprises from legacy build
            MigrateEnterprises()

            ' The LEFT JOIN keeps enterprises that have no ent_data row and gives them VER ''.
            ' Such enterprises stay in ent_local but produce no data_local row.
            Dim strEntQuery As String = "SELECT e.*, ifnull(d.VERSION, '') AS VER FROM ENT_INFO AS e LEFT JOIN ENT_DATA AS d ON e.ID=d.ENT_ID;"
            ' This column order matches cat_remote once checkbox is moved to the front. The INNER
            ' JOINs leave out catalogs that have no cat_desc or ent_info row.
            Dim strCatQuery As String = "SELECT c.CAT_ID,c.ENT_ID,d.CAT_NAME,c.ORIGIN_CAT_ID,c.VER,c.CAT_CODE,e.ENT_CODE,e.ENT_NAME,c.START_DATE,c.END_DATE,c.DISABLE FROM CAT_INFO AS c INNER JOIN CAT_DESC AS d ON c.CAT_ID=d.CAT_ID INNER JOIN ENT_INFO AS e ON c.ENT_ID=e.ID;"
            ' Replaced before the connection check. If no connection can be made, cat_local is
            ' left empty while ent_local and data_local keep their earlier contents.
            cat_local = New DataTable With {.TableName = "CAT_LOCAL"}

            WriteToBusy("Getting Tables From Local Database")

            WriteToEventLog($"Getting Local Tables from {import_server}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            'Get enterprises
            Dim cnn As SQLiteConnection = MasterDBConnection(True)

            If cnn Is Nothing Then
                WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                Return
            End If

            Using cnn
                ' The Using block disposes the connection even when a query throws.
                cnn.Open()
                Dim dt As New DataTable
                FillTable(dt, strEntQuery, cnn)
                ' ent_local is a copy without VER. dt is reshaped into data rows the same way as
                ' in GetRemoteTables.
                ent_local = dt.Copy
                ent_local.Columns.Remove("VER")

                ent_local.TableName = "ENT_LOCAL"
                dt.Columns.Remove("DISABLE")

                With dt.Columns
                    .Add(ToDataColumn("checkbox", GetType(Boolean), False))
                    .Add(ToDataColumn("CAT_ID", GetType(ULong), 0))
                    .Add("CAT_NAME", GetType(String), "ENT_NAME + ' Data'")
                    .Add(ToDataColumn("ORIGIN_CAT_ID", GetType(ULong), 0))
                    .Add(ToDataColumn("CAT_CODE", GetType(String), 0))
                    .Add(ToDataColumn("START_DATE", GetType(String), ""))
                    .Add(ToDataColumn("END_DATE", GetType(String), ""))
                    .Add(ToDataColumn("DISABLE", GetType(String), 0))
                    .Add(ToDataColumn("downloadspeed", GetType(String), ""))
                    .Add(ToDataColumn("PROGRESS", GetType(String), ""))
                    ' Unlike the remote tables, the status default here is Installed, so any local
                    ' row copied unchanged into MAIN shows as Installed.
                    .Add(ToDataColumn("status", GetType(String), "Installed"))
                End With

                dt.Columns("ID").ColumnName = "ENT_ID"

                Dim arColumns() As String = New String() {"checkbox", "CAT_ID", "ENT_ID", "CAT_NAME", "ORIGIN_CAT_ID", "VER", "CAT_CODE", "ENT_CODE", "ENT_NAME", "START_DATE", "END_DATE", "DISABLE", "downloadspeed", "PROGRESS", "status"}
                Dim strView As New DataView(dt)
                strView.RowFilter = "VER <> ''"
                ' Produces one data_local row for each local enterprise with a non-empty version,
                ' in the same column order as data_remote.
                data_local = strView.ToTable("DATA_LOCAL", False, arColumns)


                'Get catalogs
                FillTable(cat_local, strCatQuery, cnn)

                Dim SelectCheckBox As New DataColumn With {
                    .ColumnName = "checkbox",
                    .DataType = GetType(System.Boolean),
                    .DefaultValue = False
                }
                With cat_local.Columns
                    .Add(SelectCheckBox)
                    .Add("downloadspeed")
                    .Add("PROGRESS")
                    .Add("status").DefaultValue = "Installed"
                End With
                SelectCheckBox.SetOrdinal(0)
            End Using

            WriteToBusy("Done Getting Tables From Local Database")

            WriteToEventLog($"Done getting local tables from SQLite.{Environment.NewLine}{Environment.NewLine}Local Enterprise Rows: {ent_local.Rows.Count}{Environment.NewLine}Local Catalog Rows: {cat_local.Rows.Count}{Environment.NewLine}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
    End Sub

    ''' <summary>
    ''' Copies remote enterprise fields onto the matching local enterprises, both in ent_local and
    ''' in ent_info, as one SQL batch. Local enterprises missing from the remote list are only
    ''' logged. When the remote list is empty, nothing changes.
    ''' </summary>
    Private Sub SyncEnterpriseTable()

        Dim strUpd As String = ""

        Try

            WriteToBusy("Syncing Enterprises with Remote Database")
            WriteToEventLog("Syncing Enterprises with Remote Database", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            'quick check for remote situation
            If ent_remote.Rows.Count = 0 Then
                ' Returns before any comparison, so an empty download leaves local enterprise rows
                ' as they are.
                Return
            End If

            strUpd = ""

            'Make sure we have all active enterprises first
            For Each row As DataRow In ent_local.Rows
                'Have we already disabled an enterprise remotely?
                Dim local_remote_row() As DataRow = ent_remote.Select($"ID='{row("ID")}'")
                ' Enterprises that exist only locally are kept unchanged.
                If local_remote_row.Count = 0 Then
                    WriteToEventLog($"Enterprise Missing from Remote Database: {row("ID")} - {row("ENT_NAME")}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    Continue For
                End If
                Dim rr As DataRow = local_remote_row(0)

                ' The same UPDATE text is built from the remote row and from the local row; if the
                ' two strings differ, at least one field differs. Quotes are doubled for SQL
                ' string literals. The Has flags go through Convert.ToInt32 on both sides, so
                ' values of different numeric or Boolean types produce the same text.
                Dim ent_info_remote_string As String = $"UPDATE ent_info SET ENT_CODE='{rr("ENT_CODE").ToString.Replace("'", "''")}', ENT_NAME='{rr("ENT_NAME").replace("'", "''")}', URL='{rr("URL").ToString.Replace("'", "''")}', HasImages='{Convert.ToInt32(rr("HasImages"))}', HasFiles='{Convert.ToInt32(rr("HasFiles"))}', " &
                        $"HasLayers='{Convert.ToInt32(rr("HasLayers"))}', HasSymbols='{Convert.ToInt32(rr("HasSymbols"))}', HasSwatches='{Convert.ToInt32(rr("HasSwatches"))}', HasMaterials='{Convert.ToInt32(rr("HasMaterials"))}', DISABLE='{rr("DISABLE")}' WHERE ID={rr("ID")};"

                Dim local_remote_compare_query As String = $"UPDATE ent_info SET ENT_CODE='{row("ENT_CODE").ToString.Replace("'", "''")}', ENT_NAME='{row("ENT_NAME").replace("'", "''")}', URL='{row("URL").ToString.Replace("'", "''")}', HasImages='{Convert.ToInt32(row("HasImages"))}', HasFiles='{Convert.ToInt32(row("HasFiles"))}', " &
                        $"HasLayers='{Convert.ToInt32(row("HasLayers"))}', HasSymbols='{Convert.ToInt32(row("HasSymbols"))}', HasSwatches='{Convert.ToInt32(row("HasSwatches"))}', HasMaterials='{Convert.ToInt32(row("HasMaterials"))}', DISABLE='{row("DISABLE")}' WHERE ID={row("ID")};"
                ' Only when the texts differ is the statement queued and the in-memory local row
                ' updated, so ent_local matches the database without being read again.
                If ent_info_remote_string <> local_remote_compare_query Then
                    strUpd &= ent_info_remote_string
                    row("ENT_CODE") = rr("ENT_CODE")
                    row("ENT_NAME") = rr("ENT_NAME")
                    row("URL") = rr("URL")
                    row("HasImages") = Convert.ToInt32(rr("HasImages"))
                    row("HasFiles") = Convert.ToInt32(rr("HasFiles"))
                    row("HasLayers") = Convert.ToInt32(rr("HasLayers"))
                    row("HasSymbols") = Convert.ToInt32(rr("HasSymbols"))
                    row("HasSwatches") = Convert.ToInt32(rr("HasSwatches"))
                    row("HasMaterials") = Convert.ToInt32(rr("HasMaterials"))
                    row("DISABLE") = rr("DISABLE")
                End If
            Next

            'Actually update the table
            If strUpd <> "" Then
                ' All queued statements run as one multi-statement command on a fresh connection.
                Dim cnn As SQLiteConnection = MasterDBConnection(True)
                If cnn Is Nothing Then
                    WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                    Return
                End If
                Using cnn
                    cnn.Open()
                    Using cmd As New SQLiteCommand(strUpd, cnn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End If

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Brings local catalogs in line with the remote ones, then applies the retention limit. A
    ''' local catalog missing from cat_remote is deleted from the database and its .db file removed;
    ''' one still present gets its remote fields copied. All SQL runs in one batch at the end,
    ''' followed by removal of enterprises left with no catalogs. Deletions are skipped while the
    ''' data folder is locked.
    ''' </summary>
    Private Sub SyncCatalogTable()

        WriteToBusy("Syncing Catalogs with Remote Database")
        WriteToEventLog("Syncing Catalogs with Remote Database", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        Dim strUpd As String = ""
        Dim strUpd_compare As String = ""
        Dim deletedIds As String = ""
        Dim updatedCats As String = ""
        Dim entIds As New HashSet(Of String)
        Try

            'quick check for remote situation
            If cat_remote.Rows.Count = 0 Then
                ' Returns before any comparison, so an empty remote list deletes nothing.
                Return
            End If

            'make sure we have all active catalogs first
            For Each row As DataRow In cat_local.Rows                'if catalog is disabled -> disable before catalog retention applies

                'Have we already disabled this catalog remotely?
                If row("DISABLE") = "3" Or row("DISABLE") = "4" Then Continue For

                ' Rows whose DISABLE is 3 or 4 were skipped just above. 3 is written by the
                ' retention pass below and 4 by UpdateLegacyStatus.
                Dim local_remote_row() As DataRow = cat_remote.Select($"CAT_ID='{row("CAT_ID")}'")
                If local_remote_row.Count = 0 Then
                    WriteToEventLog($"Catalog Missing from Remote Database: {row("CAT_ID")} - {row("CAT_NAME")} - Deleting", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    If Not DataLocked() Then
                        ' strUpd is only scratch; updatedCats collects what will actually run. The
                        ' catalog id is recorded so its row can be taken out of cat_local after
                        ' the SQL has run. The enterprise id is recorded so
                        ' RemoveEnterprisesIfNecessary can check that enterprise.
                        strUpd = DeleteCatalogStatement(row("CAT_ID").ToString)
                        updatedCats &= strUpd
                        entIds.Add(row("ENT_ID").ToString)
                        deletedIds &= row("CAT_ID") & ","
                        'Delete Catalog File
                        Dim path As String = $"{data_path}\{row("ENT_ID")}\Catalogs\{row("CAT_ID")}.db"
                        ' A failed file delete is only logged; the database rows are still
                        ' removed.
                        Try
                            File.Delete(path)
                        Catch ex As Exception
                            WriteToEventLog($"Error while deleting file {path}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        End Try
                    End If
                    Continue For
                Else
                    Dim rrow As DataRow = local_remote_row(0)
                    ' Uses the same string comparison as SyncEnterpriseTable, covering cat_info
                    ' and the LANG_ID 1 row of cat_desc.
                    strUpd = $"UPDATE cat_info SET CAT_CODE='{rrow("CAT_CODE").ToString.Replace("'", "''")}', VER='{rrow("VER").ToString.Replace("'", "''")}', START_DATE='{rrow("START_DATE").ToString.Replace("'", "''")}', END_DATE='{rrow("END_DATE").ToString.Replace("'", "''")}', ORIGIN_CAT_ID='{rrow("ORIGIN_CAT_ID")}', ENT_ID='{rrow("ENT_ID")}', DISABLE='{rrow("DISABLE")}' WHERE CAT_ID={rrow("CAT_ID")}; " &
                            $"UPDATE cat_desc SET CAT_NAME='{rrow("CAT_NAME").replace("'", "''")}' WHERE CAT_ID={rrow("CAT_ID")} AND LANG_ID=1;"
                    strUpd_compare = $"UPDATE cat_info SET CAT_CODE='{row("CAT_CODE").ToString.Replace("'", "''")}', VER='{row("VER").ToString.Replace("'", "''")}', START_DATE='{row("START_DATE").ToString.Replace("'", "''")}', END_DATE='{row("END_DATE").ToString.Replace("'", "''")}', ORIGIN_CAT_ID='{row("ORIGIN_CAT_ID")}', ENT_ID='{row("ENT_ID")}', DISABLE='{row("DISABLE")}' WHERE CAT_ID={row("CAT_ID")}; " &
                            $"UPDATE cat_desc SET CAT_NAME='{row("CAT_NAME").replace("'", "''")}' WHERE CAT_ID={row("CAT_ID")} AND LANG_ID=1;"
                    ' When the texts differ, the remote values are also copied onto the cat_local
                    ' row, so the retention pass below sorts by the updated VER.
                    If strUpd <> strUpd_compare Then
                        updatedCats &= strUpd
                        row("CAT_NAME") = rrow("CAT_NAME")
                        row("CAT_CODE") = rrow("CAT_CODE")
                        row("VER") = rrow("VER")
                        row("START_DATE") = rrow("START_DATE")
                        row("END_DATE") = rrow("END_DATE")
                        row("ORIGIN_CAT_ID") = rrow("ORIGIN_CAT_ID")
                        row("ENT_ID") = rrow("ENT_ID")
                        row("DISABLE") = rrow("DISABLE")
                    End If
                End If
            Next

            'cleanup previos catalog versions based on rules
            WriteToBusy("Determining Catalog Retention")

            ' Retention works per catalog line (ORIGIN_CAT_ID and ENT_ID), with versions sorted
            ' newest first using Version ordering.
            Dim uniqueView As DataTable = cat_local.DefaultView.ToTable(True, "ORIGIN_CAT_ID", "ENT_ID")
            For Each row As DataRow In uniqueView.Rows
                Dim origin_catid As String = row("ORIGIN_CAT_ID")
                Dim entid As String = row("ENT_ID")
                Dim query = $"ORIGIN_CAT_ID='{origin_catid}' and ENT_ID='{entid}'"
                Dim localCatalogs() = cat_local.Select(query, "VER DESC").OrderByDescending(Function(x) New Version(CStr(x("VER")))).ToArray

                ' Example with CatalogRetention set to 2. Five versions give
                ' catalogs_available_for_deletion 4; catalogs_to_keep stays 2, and indexes 2 to 4
                ' are removed, keeping the two newest. Two versions give 1, which is below 2, so
                ' catalogs_to_keep becomes 1 - 2 = -1 and nothing is removed.
                Dim catalogs_to_keep As Integer = My.Settings.CatalogRetention
                'check number of catalogs on client that can be deleted (already set to disable) and set it to disable 4 (older)
                Dim catalogs_available_for_deletion As Integer = localCatalogs.Count - 1
                If catalogs_available_for_deletion < catalogs_to_keep Then
                    catalogs_to_keep = (catalogs_available_for_deletion) - catalogs_to_keep
                End If

                If catalogs_to_keep > 0 Then
                    ' Enterprise ids listed in the EnterpriseExceptions setting, separated by |,
                    ' are exempt from retention.
                    Dim exceptions() As String = My.Settings.EnterpriseExceptions.Split("|")
                    If Not exceptions.Contains(entid) Then
                        Dim delcatprevcleanupmsg As String = ""
                        For n = catalogs_to_keep To catalogs_available_for_deletion
                            Dim catdisable = CStr(localCatalogs(n)("DISABLE"))
                            If catdisable = 4 Then Continue For
                            Dim catid = CStr(localCatalogs(n)("CAT_ID"))
                            Dim catname = CStr(localCatalogs(n)("CAT_NAME"))
                            Dim catver = CStr(localCatalogs(n)("VER"))
                            ' The in-memory row is marked 3 before the lock check, so it shows
                            ' that value even when the lock stops the deletion.
                            localCatalogs(n)("DISABLE") = 3
                            If Not DataLocked() Then
                                strUpd = DeleteCatalogStatement(catid)
                                entIds.Add(localCatalogs(n)("ENT_ID").ToString)
                                deletedIds &= catid & ","
                                updatedCats &= strUpd
                                delcatprevcleanupmsg &= $"{catid} - {catname} - {catver}{vbCrLf} "
                                'Delete Catalog File
                                Dim path As String = $"{data_path}\{entid}\Catalogs\{catid}.db"
                                Try
                                    File.Delete(path)
                                Catch ex As Exception
                                    WriteToEventLog($"Error while deleting file {path}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                                End Try
                            End If
                        Next
                        ' Logged once for each line that reaches this point, even when nothing was
                        ' removed.
                        WriteToEventLog($"Cleanup Previous Versions: {delcatprevcleanupmsg.TrimEnd(vbCrLf)}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    Else
                        WriteToEventLog($"Cleanup Exception: {entid}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    End If
                End If
            Next

            'Actually update the table
            If updatedCats <> "" Then
                ' The catalog deletes and updates have already run when
                ' RemoveEnterprisesIfNecessary counts the remaining cat_info rows on the same
                ' connection, so an enterprise whose last catalog was just removed is found empty.
                Dim cnn As SQLiteConnection = MasterDBConnection(True)
                If cnn Is Nothing Then
                    WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                    Return
                End If
                Using cnn
                    cnn.Open()
                    Using cmd As New SQLiteCommand(updatedCats, cnn)
                        cmd.ExecuteNonQuery()
                    End Using
                    RemoveEnterprisesIfNecessary(entIds, cnn)
                End Using
            End If

            ' cat_local is trimmed only after the batch has run. Delete followed by AcceptChanges
            ' removes the rows outright, so later Select and DataView calls do not see them.
            If deletedIds <> "" Then
                For Each dr As DataRow In cat_local.Select($"CAT_ID IN ({deletedIds.TrimEnd(",")})")
                    dr.Delete()
                Next
                cat_local.AcceptChanges()
            End If

        Catch ex As Exception
            ' The batch being run is logged together with the exception.
            WriteToEventLog(ex.ToString & vbNewLine & vbNewLine & updatedCats, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Removes enterprises that no longer have any cat_info rows. Their folders and ent_data rows
    ''' go through RemoveEnterpriseData without notifying the client, then their ent_info and
    ''' ent_local rows are deleted. Example: coll holding 7 and 9, where only 9 has no catalogs
    ''' left, gives remove_data 9;0;0 and remove_ids 9.
    ''' </summary>
    Private Sub RemoveEnterprisesIfNecessary(coll As ICollection(Of String), cnn As SQLiteConnection)
        Dim remove_data As String = ""
        Dim remove_ids As String = ""
        For Each ent_id In coll
            If Not AnyResults($"SELECT CAT_ID FROM cat_info WHERE ENT_ID={ent_id};", cnn) Then
                ' Uses the item format that RemoveEnterpriseData parses, which reads only the
                ' first part of each item.
                remove_data &= ent_id & ";0;0|"
                remove_ids &= ent_id & ","
            End If
        Next
        If remove_data <> "" Then
            ' notify False stops RemoveEnterpriseData from reloading and pushing data partway
            ' through. The surrounding refresh or removal does that afterwards.
            RemoveEnterpriseData(remove_data.TrimEnd("|"), False)
            ' Runs on the caller's open connection, after the folders and ent_data rows are gone.
            Using cmd As New SQLiteCommand($"DELETE FROM ent_info WHERE ID IN ({remove_ids.TrimEnd(",")});", cnn)
                cmd.ExecuteNonQuery()
            End Using
            For Each dr As DataRow In ent_local.Select($"ID IN ({remove_ids.TrimEnd(",")})")
                dr.Delete()
            Next
            ent_local.AcceptChanges()
        End If

    End Sub

    ''' <summary>The client is told and sent fresh data unless notify is False, as within a refresh or a catalog removal.</summary>
    Public Sub RemoveEnterpriseData(arg As String, Optional notify As Boolean = True)

        ' When the data folder is locked nothing is removed, but the client still gets
        ' DeleteComplete and fresh data, whatever notify says.
        If DataLocked() Then
            WriteToEventLog("Cannot remove data: LanleVel Data folder is locked", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            ImBusy()
            If Not isFaulted() Then callback.DeleteComplete()
            If Not isFaulted() Then
                LoadLocalData()
                callback.PushData(ds.GetXml, ds.GetXmlSchema)
            End If
            ImNotBusy()
            Return
        End If

        ' With notify False, busy is set here and not cleared. RemoveCatalogData calls ImNotBusy
        ' at its end, and a normal refresh reaches it in OnImportComplete.
        ImBusy()

        WriteToEventLog("Prepare Data for removal", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        Dim removedIds As String = ""

        Try

            'Now remove the Data
            For Each item As String In arg.Split("|")
                ' Each item has the form entId;...; only the first part is used.
                Dim Parts As String() = item.Split(";")
                Dim entId As String = Parts(0)
                ' Items whose first part does not parse as an unsigned whole number are skipped.
                ' Example: 12;0;0|abc;1 removes only enterprise 12.
                If Not ULong.TryParse(entId, Nothing) Then Continue For
                removedIds &= entId & ","
                Dim my_dir As String = data_path & "\" & entId
                If Directory.Exists(my_dir) Then
                    WriteToEventLog("Deleting directory " & my_dir, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    ' Deletes recursively, taking the Catalogs, Files, Symbols and other
                    ' subfolders that CreateFolders makes.
                    Directory.Delete(my_dir, True)
                Else
                    WriteToEventLog("Deleting directory - Directory doesn't exist - " & my_dir, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                End If
            Next

            ' Only ent_data rows are removed here. The ent_info row stays unless
            ' RemoveEnterprisesIfNecessary deletes it.
            If removedIds <> "" Then
                Dim entList = removedIds.TrimEnd(",")
                Dim cnn As SQLiteConnection = MasterDBConnection(True)
                ' Thrown into the Catch below. The client then misses DeleteComplete but, with
                ' notify True, still gets fresh data and busy is cleared.
                If cnn Is Nothing Then Throw New SQLiteException(SQLiteErrorCode.CantOpen, "Could not connect to local database")
                Using cnn
                    cnn.Open()
                    Using cmd As New SQLiteCommand($"DELETE FROM ent_data WHERE ENT_ID IN ({entList});", cnn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                ' Keeps data_local in step with the database; AcceptChanges makes the deletions
                ' final.
                For Each dr As DataRow In data_local.Select($"ENT_ID IN ({entList})")
                    dr.Delete()
                Next
                data_local.AcceptChanges()
            End If

            WriteToEventLog("Data Delete Complete", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            If notify AndAlso Not isFaulted() Then callback.DeleteComplete()

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

        If notify AndAlso Not isFaulted() Then
            LoadLocalData()
            callback.PushData(ds.GetXml, ds.GetXmlSchema)
        End If

        If notify Then ImNotBusy()

    End Sub

    ''' <summary>
    ''' Removes disabled enterprises, and all of their catalogs, from ent_remote and cat_remote
    ''' before the comparison. DISABLE 1 is always removed. DISABLE 2 is removed only when cat_test
    ''' has no row for that enterprise and no row with EnterpriseId 0.
    ''' </summary>
    Private Sub RemoveDisabledEnterprises()

        Try

            'This one needs to happen first since we'll use it in both of the next two
            Dim disabled_enterprises() As DataRow = ent_remote.Select("DISABLE='1'")
            ' Deleting these never-accepted rows removes them from the table straight away.
            For i = 0 To disabled_enterprises.Length - 1
                Dim entId As String = disabled_enterprises(i)("ID").ToString
                disabled_enterprises(i).Delete()

                'Remove catalogs that use this. Enterprises don't have child records
                Dim disabled_relations() As DataRow = cat_remote.Select($"ENT_ID='{entId}'")
                For n = 0 To disabled_relations.Length - 1
                    disabled_relations(n).Delete()
                Next
            Next

            ' Selected after the DISABLE 1 pass, so only DISABLE 2 enterprises still in the table
            ' are checked.
            Dim disable_test_enterprises() As DataRow = ent_remote.Select("DISABLE='2'")

            For i = 0 To disable_test_enterprises.Length - 1
                Dim entId As String = disable_test_enterprises(i)("ID").ToString

                If cat_test IsNot Nothing AndAlso cat_test.Columns.Count <> 0 Then
                    Dim disabled_test_relations() As DataRow = cat_test.Select($"EnterpriseId='{entId}'")
                    ' A single row with EnterpriseId 0 keeps every DISABLE 2 enterprise.
                    Dim enabled_test_relations() As DataRow = cat_test.Select("EnterpriseId='0'")
                    If disabled_test_relations.Count = 0 AndAlso enabled_test_relations.Count = 0 Then
                        disable_test_enterprises(i).Delete()

                        'Remove catalogs that use this. Enterprises don't have child records
                        Dim disabled_relations() As DataRow = cat_remote.Select($"ENT_ID='{entId}'")
                        For n = 0 To disabled_relations.Length - 1
                            disabled_relations(n).Delete()
                        Next
                    End If
                Else
                    ' With no usable cat_test, DISABLE 2 enterprises and their catalogs go
                    ' unconditionally.
                    disable_test_enterprises(i).Delete()

                    Dim disabled_relations() As DataRow = cat_remote.Select($"ENT_ID='{entId}'")
                    For n = 0 To disabled_relations.Length - 1
                        disabled_relations(n).Delete()
                    Next
                End If

            Next

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Applies the same rule to individual catalogs. DISABLE 1 is removed outright. DISABLE 2 is
    ''' kept only when cat_test names the catalog's enterprise or has an EnterpriseId 0 row.
    ''' </summary>
    Private Sub RemoveDisabledCatalogs()

        Try

            Dim disabled_catalogs() As DataRow = cat_remote.Select("DISABLE='1'")
            For i = 0 To disabled_catalogs.Length - 1
                disabled_catalogs(i).Delete()
            Next


            'Remove all the catalogs with a disable status of 2. Should be testing catalogs
            Dim disabled_test_catalogs() As DataRow = cat_remote.Select("DISABLE='2'")
            For i = 0 To disabled_test_catalogs.Length - 1
                Dim entId As String = disabled_test_catalogs(i)("ENT_ID").ToString
                ' The check is per enterprise, not per catalog, so every DISABLE 2 catalog of one
                ' enterprise gets the same outcome.
                If cat_test IsNot Nothing AndAlso cat_test.Columns.Count <> 0 Then
                    Dim disabled_test_relations() As DataRow = cat_test.Select($"EnterpriseId='{entId}'")
                    Dim enabled_test_relations() As DataRow = cat_test.Select("EnterpriseId='0'")
                    If disabled_test_relations.Count = 0 AndAlso enabled_test_relations.Count = 0 Then
                        disabled_test_catalogs(i).Delete()
                    End If
                Else
                    disabled_test_catalogs(i).Delete()
                End If
            Next


        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Writes DISABLE 4 into cat_info for every status row that carries DISABLE 4. OnImportComplete
    ''' calls it before clearing status.
    ''' </summary>
    Private Sub UpdateLegacyStatus()

        'Update Legacy Statuses
        Dim strUpd As String = ""
        ' A status table without such rows makes no connection at all.
        Dim legacy_rows() As DataRow = status.Select("DISABLE='4'")
        If legacy_rows.Count <> 0 Then
            WriteToEventLog("Updating Legacy Status", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            For Each row As DataRow In legacy_rows
                Dim catId As String = CStr(row("CAT_ID"))
                strUpd &= $"UPDATE cat_info SET DISABLE='4' WHERE CAT_ID={catId};"
            Next
            If strUpd <> "" Then
                Dim cnn As SQLiteConnection = MasterDBConnection(True)
                If cnn Is Nothing Then
                    WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                    Return
                End If
                Using cnn
                    cnn.Open()
                    Using cmd As New SQLiteCommand(strUpd, cnn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                WriteToEventLog("Update Legacy Status Complete", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns every status row with a nonzero CAT_ID into a PMCatalog for download. Rows with CAT_ID
    ''' 0 are the enterprise data rows built in GetRemoteTables and are handled by GetSymbolIDs. All
    ''' values are passed as strings.
    ''' </summary>
    Private Function GetCatalogIDs(ByRef _status As DataTable) As PMCatalog()

        Dim my_list As New ArrayList
        For Each row As DataRow In _status.Rows
            If row("CAT_ID") <> 0 Then
                Dim my_item As New PMCatalog With {
                    .EntCode = row("ENT_CODE").ToString,
                    .EntId = row("ENT_ID").ToString,
                    .EntName = row("ENT_NAME").ToString,
                    .CatCode = row("CAT_CODE").ToString,
                    .CatId = row("CAT_ID").ToString,
                    .Version = row("VER").ToString,
                    .CatName = row("CAT_NAME").ToString
                }
                my_list.Add(my_item)
            End If
        Next

        Return my_list.ToArray(GetType(PMCatalog))

    End Function

    Private Function GetSymbolIDs(ByRef _status As DataTable) As PMCatalog()

        ' Example: a status table with three catalog rows and one data row gives one item here and
        ' three from GetCatalogIDs. With no data rows, the array's upper bound is -1, which makes
        ' it empty.
        Dim selected As DataRow() = _status.Select("CAT_ID=0")  'should be catalog zero which is the enterprise.data file
        Dim _list(selected.Count - 1) As PMCatalog
        Dim i As Integer = 0
        For Each row As DataRow In selected
            Dim my_item As New PMCatalog With {
                .EntCode = row("ENT_CODE").ToString,
                .EntId = row("ENT_ID").ToString,
                .EntName = row("ENT_NAME").ToString,
                .CatCode = "",
                .CatId = "0",
                .Version = row("VER").ToString,
                .CatName = row("CAT_NAME").ToString
            }
            _list(i) = my_item
            i += 1
        Next

        Return _list

    End Function

    ''' <summary>
    ''' Creates the enterprise folder and its fixed subfolders under root_folder, logging each one
    ''' it creates. Folders that already exist are left alone, and errors are only logged.
    ''' </summary>
    Private Sub CreateFolders(_id As ULong, root_folder As String)

        Try

            Dim base = $"{root_folder}\{_id}"
            Dim cat = $"{base}\Catalogs"
            Dim files = $"{base}\Files"
            Dim images = $"{base}\Images"
            Dim materials = $"{base}\Materials"
            Dim swatches = $"{base}\Swatches"
            Dim symbols = $"{base}\Symbols"
            Dim sym2d = $"{symbols}\2D"
            Dim sym3d = $"{symbols}\3D"

            ' Parents come before children in this list, so each folder's parent already exists
            ' when it is checked.
            For Each dir As String In {base, cat, files, images, materials, swatches, symbols, sym2d, sym3d}
                If Not Directory.Exists(dir) Then
                    WriteToEventLog("Creating Folder: " & dir, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    Directory.CreateDirectory(dir)
                End If
            Next

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Installs what status lists, or what _status lists when given; those rows are copied into
    ''' status first. It makes folders for every enterprise involved, then passes both lists to
    ''' clsDownload, and completion arrives later through OnDownloadCompleted. While the data folder
    ''' is locked nothing is downloaded: status is cleared, local data is reloaded, and the client
    ''' is told the work is complete.
    ''' </summary>
    Public Sub PrepareDownloads(Optional _status As DataTable = Nothing)

        If DataLocked() Then
            WriteToEventLog("Cannot install catalogs: LanleVel Data folder is locked", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            ImBusy()

            status.Clear()

            LoadLocalData()

            If Not isFaulted() Then
                callback.TotalComplete()
                callback.PushData(ds.GetXml, ds.GetXmlSchema)
            End If

            ImNotBusy()
            Return
        End If

        Try

            ' Reloads settings, since this can be called directly and not only after LoadData.
            InitializeSettings()

            If Not isFaulted() Then callback.PreparingDownloads()

            WriteToEventLog("Preparing to Download", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            If _status IsNot Nothing Then
                status.Clear()
                ' ImportRow copies values into status by column name. status must already exist
                ' with matching columns, which LoadData provides.
                For Each row In _status.Rows
                    status.ImportRow(row)
                Next
            End If

            ' Created before downloading; OnImportComplete saves it once the imports are done.
            clsXML.CreateRecentlyUpdatedXML()

            'get a list of catalogs and symbols to download
            mycatalogs = GetCatalogIDs(status)
            ' Both lists stay in shared fields because OnDownloadCompleted reads them after the
            ' download finishes.
            mydata = GetSymbolIDs(status)

            WriteToEventLog($"Catalog Downloads: {mycatalogs.Count}{vbNewLine}Data Downloads: {mydata.Count}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            'create the base folders for the enterprise
            WriteToEventLog("Preparing catalog folders", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            For Each item As PMCatalog In mycatalogs
                CreateFolders(item.EntId, data_path)
            Next

            WriteToEventLog("Preparing data folders", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            'create more data folders as necessary
            For Each item As PMCatalog In mydata
                CreateFolders(item.EntId, data_path)
            Next

            'Test for Cancel
            If isCancelled Then
                ' The last cancel check before downloading. The next one in this class is in
                ' OnDownloadCompleted.
                CancelFinished()
                Return
            End If

            'Download all the files
            Dim myDownload As New clsDownload
            ' The handler is attached before DownloadFiles, so a completion raised during that
            ' call is still received.
            AddHandler myDownload.ProgressCompleted, AddressOf OnDownloadCompleted
            myDownload.DownloadFiles(mycatalogs, mydata)


        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Final step of an install. It records DISABLE 4 states, clears status, saves the
    ''' recently-updated list, reloads local data, pushes it with TotalComplete, resets the cancel
    ''' flag and clears busy. It is also called directly when there is nothing to import.
    ''' </summary>
    Public Sub OnImportComplete()

        ' Must run while status still holds the rows that were just installed.
        UpdateLegacyStatus()

        'Clear the old status
        status.Clear()

        'Save Recently Updated
        clsXML.SaveRecentlyUpdatedXML()

        ' Reload data to update the Manager
        LoadLocalData()

        If Not isFaulted() Then
            callback.TotalComplete()
            callback.PushData(ds.GetXml, ds.GetXmlSchema)
        End If

        If isCancelled Then
            WriteToEventLog("Cancel Complete", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            isCancelled = False
        Else
            WriteToEventLog("Update Complete", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        End If

        ' The matching ImNotBusy for the ImBusy in Update.
        ImNotBusy()

    End Sub

    ''' <summary>
    ''' Called by clsDownload with the counts of completed and failed downloads. It writes or
    ''' creates manifest.xml for each data package, then starts the imports and attaches
    ''' OnImportComplete to one import only.
    ''' </summary>
    Private Sub OnDownloadCompleted(downloadscompleted As Integer, downloaderrors As Integer)

        If isCancelled Then WriteToEventLog("Downloads Cancelled", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        If Not isFaulted() Then callback.DownloadsComplete(downloadscompleted, downloaderrors)

        Dim dataOnly As IEnumerable(Of PMCatalog)

        'This is all data so update the XML files
        If mydata.Count <> 0 And Not isCancelled Then

            ' Skipped when cancelled. Otherwise manifest.xml is updated if it exists and created
            ' if not.
            For Each item As PMCatalog In mydata
                Dim xmlFile As String = data_path & "\" & item.EntId & "\" & "manifest.xml"
                If File.Exists(xmlFile) Then
                    WriteToEventLog("Updating XML for " & item.CatName, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    clsXML.UpdateXML(item.EntId, item.CatName, item.EntCode, item.Version, data_path)
                Else
                    WriteToEventLog("Creating XML for " & item.CatName, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    clsXML.CreateXML(item.EntId, item.CatName, item.EntCode, item.Version, data_path)
                End If
            Next

        End If

        'Test for Cancel
        If isCancelled Then
            CancelFinished()
            Return
        End If

        'Import the catalogs
        Dim catalogEntIds As New HashSet(Of ULong)
        ' Data packages for enterprises that also have a catalog in this batch are left out of
        ' ImportDataNow. Only data for enterprises with no catalog here goes through the data-only
        ' import.
        For Each catalog In mycatalogs
            catalogEntIds.Add(catalog.EntId)
        Next

        ' dataOnly is a deferred query, evaluated again at each Count and by ImportDataNow. Its
        ' inputs do not change in between.
        dataOnly = From d In mydata
                Where Not catalogEntIds.Contains(d.EntId)
                Select d

        If dataOnly.Count <> 0 Then
            Dim import_data As New clsImport
            ' The data import signals completion only when there are no catalogs; otherwise the
            ' catalog import below does. Example: two catalogs and one data-only package start two
            ' imports, and only the completion of ImportNow calls OnImportComplete.
            If mycatalogs.Count = 0 Then
                AddHandler import_data.OnImportComplete, AddressOf OnImportComplete
            End If
            import_data.ImportDataNow(dataOnly, ent_remote)
        End If


        If mycatalogs.Count <> 0 Then
            WriteToEventLog("Starting Import", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Dim new_import As New clsImport
            AddHandler new_import.OnImportComplete, AddressOf OnImportComplete
            new_import.ImportNow(mycatalogs, ent_remote)
        End If

        ' With nothing to import, for example because status was empty, the install finishes here.
        If dataOnly.Count = 0 And mycatalogs.Count = 0 Then
            OnImportComplete()
        End If

    End Sub

    ''' <summary>
    ''' Removes catalogs given as entId;catId|... by deleting their database rows in one batch and
    ''' their .db files. It then removes any named enterprise left with no catalogs, reloads local
    ''' data and pushes it to the client. While the data folder is locked nothing is removed, but
    ''' the client is still answered.
    ''' </summary>
    Public Sub RemoveCatalogData(arg As String, force As Boolean)

        If DataLocked() Then
            WriteToEventLog("Cannot remove catalogs: LanleVel Data folder is locked", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            ImBusy()
            If Not isFaulted() Then callback.DeleteComplete()
            If Not isFaulted() Then
                LoadLocalData()
                callback.PushData(ds.GetXml, ds.GetXmlSchema)
            End If
            ImNotBusy()
            Return
        End If

        ImBusy()

        WriteToEventLog("Prepare Catalogs for Removal", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        If Not isFaulted() Then callback.BusyMessage("Prepare Catalogs for Removal")

        Dim repos As New ArrayList
        Dim entIds As New HashSet(Of String)

        'This is all data to remove
        For Each item As String In arg.Split("|")
            Dim me_parts As String() = item.Split(";")
            Dim entId As String = me_parts(0)
            Dim catId As String = me_parts(1)
            ' Both parts must parse as unsigned whole numbers. Example: 5;12|5;0|x;3 gives repos
            ' holding 5;12 and entIds holding 5, and x;3 is skipped.
            If Not ULong.TryParse(entId, Nothing) OrElse Not ULong.TryParse(catId, Nothing) Then Continue For
            ' An item with catId 0 is never deleted as a catalog, but its enterprise is still
            ' collected for the check.
            If catId <> "0" Then repos.Add(item)
            If entId <> "0" Then entIds.Add(entId)
        Next

        Try

            'Update local catalog database
            If repos.Count <> 0 Then

                ' The enterprise check below happens only inside this block, so an argument made
                ' up only of catId 0 items deletes nothing.
                Dim SQL As String = ""

                For Each item As String In repos

                    Dim me_parts As String() = item.Split(";")
                    Dim entId As String = me_parts(0)
                    Dim catId As String = me_parts(1)

                    'Get the SQL Statement
                    Dim strUpd As String = DeleteCatalogStatement(catId)
                    SQL &= strUpd

                    'Delete Catalog File
                    Dim path As String = $"{data_path}\{entId}\Catalogs\{catId}.db"
                    ' A failed file delete is only logged; the database rows are still deleted.
                    Try
                        File.Delete(path)
                    Catch ex As Exception
                        WriteToEventLog($"Error while deleting file {path}", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    End Try
                Next

                'Actually update the table
                WriteToEventLog("Deleting Catalogs", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                If Not isFaulted() Then callback.BusyMessage("Deleting Catalogs")

                Dim cnn As SQLiteConnection = MasterDBConnection(True)
                If cnn Is Nothing Then Throw New SQLiteException(SQLiteErrorCode.CantOpen, "Could not connect to local database")
                Using cnn
                    cnn.Open()
                    Using cmd As New SQLiteCommand(SQL, cnn)
                        ' 0 removes the time limit for this batch.
                        cmd.CommandTimeout = 0
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Runs on the same connection after the deletes, so the remaining cat_info
                    ' rows are counted correctly.
                    If entIds.Count <> 0 Then
                        RemoveEnterprisesIfNecessary(entIds, cnn)
                    End If
                End Using

            End If

            WriteToEventLog("Catalog Delete Complete", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            If Not isFaulted() Then callback.DeleteComplete()

        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

        ' Runs even after a logged failure, so the client always gets the current local state and
        ' busy is always cleared.
        If Not isFaulted() Then
            LoadLocalData()
            callback.PushData(ds.GetXml, ds.GetXmlSchema)
        End If

        ImNotBusy()

    End Sub

    ''' <summary>
    ''' Deleting a catalog means removing its rows from four tables, built as one text for callers
    ''' to batch.
    ''' </summary>
    Private Function DeleteCatalogStatement(catid As String) As String
        Dim final As String = ""
        final &= $"DELETE FROM CAT_INFO WHERE CAT_ID={catid};"
        final &= $"DELETE FROM CAT_DESC WHERE CAT_ID={catid};"
        final &= $"DELETE FROM CAT_LANG WHERE CAT_ID={catid};"
        final &= $"DELETE FROM PRICE_LIST WHERE CAT_ID={catid};"
        Return final
    End Function

    ''' <summary>
    ''' Applies a one-time migration file under Program Files that holds a pipe-separated list of
    ''' enterprise ids. The file is deleted as soon as it is read, before any insert runs, so it is
    ''' applied at most once. Each numeric id becomes a blank ent_info row and an ent_data row
    ''' carrying the version clsXML reads for it. Example: 12|15 gives VALUES (12, '', '', ''), (15,
    ''' '', '', '').
    ''' </summary>
    Private Sub MigrateEnterprises()
        Dim path As String = ""
        path &= Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        path &= "\LanleVel\tmp_ent_migration.txt"

        'Check for the file
        If Not File.Exists(path) Then Return

        'Read the String
        Dim tmp() As String
        Using sr As StreamReader = File.OpenText(path)
            tmp = sr.ReadToEnd.Split("|")
        End Using

        'Delete the file
        File.Delete(path)

        'The migration file is just a list of enterprises, separated by pipes - no files
        If tmp Is Nothing Or tmp.Length = 0 Then
            ' Split always returns at least one element, so in practice a file with no usable ids
            ' is handled by the VALUES check below.
            Return
        End If

        Dim entInfo_SQL As String = "INSERT INTO ent_info (ID, ENT_CODE, ENT_NAME, URL) VALUES"
        Dim entData_SQL As String = "INSERT INTO ent_data (ENT_ID, VERSION) VALUES"

        For Each ent_id As String In tmp
            ' Non-numeric entries are skipped, so only ids that parse reach the SQL text.
            If Not ULong.TryParse(ent_id, Nothing) Then Continue For
            entInfo_SQL &= $" ({ent_id}, '', '', ''),"
            entData_SQL &= $" ({ent_id}, '{Replace(clsXML.GetVersionFromXML(ent_id), "'", "''")}'),"
        Next
        ' If no id parsed, the statement still ends with VALUES and there is nothing to insert.
        If entInfo_SQL.EndsWith("VALUES") Then Return

        Dim cnn As SQLiteConnection = MasterDBConnection(True)
        ' The exception goes to the handler in GetLocalTables, which then skips reading local
        ' tables for this run.
        If cnn Is Nothing Then Throw New SQLiteException(SQLiteErrorCode.CantOpen, "Could not connect to local database")
        Using cnn
            cnn.Open()
            Using cmd As New SQLiteCommand(entInfo_SQL.TrimEnd(",") & ";", cnn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New SQLiteCommand(entData_SQL.TrimEnd(",") & ";", cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' The data folder counts as locked while a file named .lock exists in it. Removals, installs
    ''' and the sync deletions all check this first.
    ''' </summary>
    Private Function DataLocked() As Boolean
        Return File.Exists(LanleVel.PMPointer.GetDataPath() & "\.lock")
    End Function

    ''' <summary>
    ''' Refreshes the logos folder from the logos zip on s3_server when the folder was just created,
    ''' is empty, or its stored version text differs from the server's. Any failure is logged as
    ''' information and the refresh carries on.
    ''' </summary>
    Private Sub downloadLogos(Optional ByVal refresh_logos As Boolean = False)
        ' SecurityProtocol is process-wide, so this setting also applies to web requests made
        ' later anywhere in the process.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Using webClient As WebClient = New WebClient
            Try
                ' create logos path
                If Not System.IO.Directory.Exists(logos_path) Then
                    System.IO.Directory.CreateDirectory(logos_path)
                    refresh_logos = True
                End If
                ' An empty folder forces a download even when the stored version matches.
                If Directory.EnumerateFiles(logos_path).Count = 0 Then
                    refresh_logos = True
                End If
                Dim logosversion As String = webClient.DownloadString($"{s3_server}/logos/logos")
                Dim op_logosVersion As String = GetLogosVersion()
                ' A plain text comparison, so any difference, including whitespace, triggers a
                ' download.
                If Not logosversion = op_logosVersion Then
                    refresh_logos = True
                End If
                If refresh_logos Then
                    WriteToEventLog($"Refreshing Logos - Current:{op_logosVersion} New:{logosversion} ", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    Dim zipFile As String = logos_path + "\logos.zip"
                    webClient.DownloadFile($"{s3_server}/logos/logos.zip", zipFile)
                    Using zip As ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipFile)
                        For Each entry As ZipArchiveEntry In zip.Entries
                            ' Entries overwrite existing files. logos.zip itself stays in the
                            ' folder, so the folder is not empty afterwards.
                            entry.ExtractToFile(System.IO.Path.Combine(logos_path, entry.FullName), True)
                        Next
                    End Using
                    ' Saved only after extraction succeeds, so a failed download is tried again on
                    ' the next refresh.
                    SaveLogosVersion(logosversion)
                End If
            Catch ex As Exception

                WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns the stored version text, or nothing when no version file exists, in which case any
    ''' server version that has text triggers a refresh.
    ''' </summary>
    Private Function GetLogosVersion() As String
        Dim logoVersionPath As String = logos_path & "\logos"

        'Check for the file
        If Not System.IO.File.Exists(logoVersionPath) Then Return ""
        ' FileShare.ReadWrite lets this read go ahead while another handle has the file open for
        ' writing.
        Using fileStream As FileStream = New FileStream(logoVersionPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using sr As StreamReader = New StreamReader(fileStream)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates the folder if needed and overwrites the version file with the server's text.
    ''' </summary>
    Private Sub SaveLogosVersion(ByVal ver As String)
        Dim logosFile As String = logos_path & "\logos"
        If Not System.IO.Directory.Exists(logos_path) Then
            System.IO.Directory.CreateDirectory(logos_path)
        End If
        File.WriteAllText(logosFile, ver)
    End Sub

End Class
