Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Data.SQLite

Public Class clsImport

    ''' <summary>
    ''' Backs the custom OnImportComplete event below; handlers are stored under the key
    ''' "ImportComplete".
    ''' </summary>
    Private Events As New EventHandlerList
    ''' <summary>
    ''' A new timer is created for each catalog; in full mode it fires every 3 seconds while that
    ''' catalog's database is imported, and it is stopped and disposed once the catalog is done.
    ''' </summary>
    Private WithEvents timer1 As System.Timers.Timer
    ''' <summary>
    ''' Reset to False by both public entry points; Import sets it to True when an exception ends
    ''' the run.
    ''' </summary>
    Private cancel As Boolean = False
    Private totalfiles As Integer = 0
    ''' <summary>
    ''' Counts catalogs fully imported into the master database; it only grows when the import for a
    ''' catalog succeeds, and it feeds TotalProgress and ImportsComplete.
    ''' </summary>
    Private filesdone As Integer = 0
    Private WithEvents bwImport As New BackgroundWorker

    ''' <summary>
    ''' These three fields hold the catalog currently being processed, so the timer handler, which
    ''' runs apart from Import, reports the same enterprise, catalog and file.
    ''' </summary>
    Private entid As String
    Private catid As String
    Private db_file As String

    ''' <summary>
    ''' Full import: for each catalog it extracts the zip, merges the catalog database into the
    ''' master database and also writes the enterprise rows.
    ''' </summary>
    Public Sub ImportNow(catalogs As IEnumerable(Of PMCatalog),
                         enterprises As DataTable)
        cancel = False
        Import(catalogs, enterprises, False)
    End Sub

    ''' <summary>
    ''' Data-only import: it writes only the enterprise row and its version, with no zip, catalog
    ''' database, timer or catalog status sync.
    ''' </summary>
    Public Sub ImportDataNow(data As IEnumerable(Of PMCatalog),
                             enterprises As DataTable)
        cancel = False
        Import(data, enterprises, True)
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so this runs while Import is
    ''' blocked in the master-database commands and reports progress -1 for the current catalog; the
    ''' callback is skipped when isFaulted is True, but the status row is always updated.
    ''' </summary>
    Private Sub timer1_Progress() Handles timer1.Elapsed
        If Not isFaulted() Then
            callback.ImportProgress(entid, catid, -1, db_file)
        End If
        SetImportProgress(-1, entid, catid)
    End Sub

    ''' <summary>
    ''' Per catalog, in order: build the enterprise upsert and the optional version upsert, extract
    ''' the zip and build the merge script in full mode, run the statements against the master
    ''' database, record recent updates, report progress, delete the zip, check for cancellation and
    ''' sync the catalog status. An exception anywhere stops the remaining catalogs.
    ''' </summary>
    Private Sub Import(catalogs As IEnumerable(Of PMCatalog),
                         enterprises As DataTable,
                         dataonly As Boolean)
        Try
            totalfiles = catalogs.Count
            For Each catalog In catalogs
                entid = catalog.EntId
                catid = catalog.CatId

                ''' ENTERPRISE DATA INSERT STATEMENT
                Dim entrow() = enterprises.Select(String.Format("ID='{0}'", entid))
                ' entrow(0) takes the first enterprise row whose ID matches; with no match,
                ' indexing it throws and the outer Catch ends the run. ON CONFLICT(ID) turns a
                ' repeated enterprise into an update instead of a duplicate-key failure.
                Dim sqlite_ent As String = "INSERT INTO ent_info " &
                            "(ID,ENT_CODE,ENT_NAME,HasImages,HasFiles,HasLayers,HasSymbols,HasSwatches,HasMaterials,URL,DISABLE) " &
                            "VALUES (@ID,@ENT_CODE,@ENT_NAME,@HasImages,@HasFiles,@HasLayers,@HasSymbols,@HasSwatches,@HasMaterials,@URL,@DISABLE) " &
                            "ON CONFLICT(ID) DO UPDATE SET " &
                            "ENT_CODE=@ENT_CODE,ENT_NAME=@ENT_NAME,HasImages=@HasImages,HasFiles=@HasFiles,HasLayers=@HasLayers,HasSymbols=@HasSymbols,HasSwatches=@HasSwatches,HasMaterials=@HasMaterials,URL=@URL,DISABLE=@DISABLE;"
                ' Convert.ToInt32 stores Boolean flags as 1 or 0, and URL.ToString turns a DBNull
                ' into an empty string.
                Dim ent_params() As SQLiteParameter = {
                            New SQLiteParameter("@ID", entrow(0).Item("ID")),
                            New SQLiteParameter("@ENT_CODE", entrow(0).Item("ENT_CODE")),
                            New SQLiteParameter("@ENT_NAME", entrow(0).Item("ENT_NAME")),
                            New SQLiteParameter("@HasImages", CObj(Convert.ToInt32(entrow(0).Item("HasImages")))),
                            New SQLiteParameter("@HasFiles", CObj(Convert.ToInt32(entrow(0).Item("HasFiles")))),
                            New SQLiteParameter("@HasLayers", CObj(Convert.ToInt32(entrow(0).Item("HasLayers")))),
                            New SQLiteParameter("@HasSymbols", CObj(Convert.ToInt32(entrow(0).Item("HasSymbols")))),
                            New SQLiteParameter("@HasSwatches", CObj(Convert.ToInt32(entrow(0).Item("HasSwatches")))),
                            New SQLiteParameter("@HasMaterials", CObj(Convert.ToInt32(entrow(0).Item("HasMaterials")))),
                            New SQLiteParameter("@URL", CObj(entrow(0).Item("URL").ToString)),
                            New SQLiteParameter("@DISABLE", CObj(Convert.ToInt32(entrow(0).Item("DISABLE"))))}

                ''' FIRST UPDATE ENT DATA VERSION
                Dim entrow_remote() = data_remote.Select(String.Format("ENT_ID='{0}'", entid))
                ' Stays empty unless data_remote has a row for this ENT_ID, and in that case the
                ' version step is skipped; when there are several matches, only the first row's
                ' VER is used.
                Dim sqlite_entdata As String = ""
                Dim entdata_params() As SQLiteParameter = Nothing
                If entrow_remote.Any Then
                    sqlite_entdata = "INSERT INTO ent_data (ENT_ID, VERSION) VALUES (@ENT_ID, @VERSION) ON CONFLICT(ENT_ID) DO UPDATE SET VERSION=@VERSION;"
                    entdata_params = {
                            New SQLiteParameter("@ENT_ID", entrow(0).Item("ID")),
                            New SQLiteParameter("@VERSION", CObj(entrow_remote(0).Item("VER").ToString))}
                End If

                ''' ENTERPRISE CATALOG DATA INSERT STATEMENT
                Dim sqlite_raw As String = ""
                ' Set to True only after every master-database command has succeeded; it gates
                ' progress 100, the filesdone count and the "Imported" report.
                Dim imported As Boolean = False

                ''' SET TIMER FOR ZIP FILE
                timer1 = New Timers.Timer

                ''' FILE NAMES AND LOCATIONS
                Dim zip_folder = String.Format("{0}\{1}\Catalogs", data_path, entid)
                ' Example: entid 12 and catid 345 give <data_path>\12\Catalogs\345.zip, extracted
                ' next to itself as 345.db.
                Dim zip_name = String.Format("{0}.zip", catid)
                Dim zip_file = String.Format("{0}\{1}", zip_folder, zip_name)

                If Not dataonly Then
                    Dim sqlite_name = String.Format("{0}.db", catid)
                    ' db_file is assigned only in full mode; in data-only mode the field keeps
                    ' whatever value an earlier call left in it.
                    db_file = String.Format("{0}\{1}", zip_folder, sqlite_name)

                    ''' POPULATE RAW QUERY
                    sqlite_raw += String.Format("ATTACH '{0}' AS CAT{1} KEY 'YOUR_CATALOG_DB_KEY';", db_file.Replace("\"c, Path.DirectorySeparatorChar), catid)
                    sqlite_raw += String.Format("INSERT OR IGNORE INTO CAT_INFO SELECT * FROM CAT{0}.CAT_INFO;", catid)
                    sqlite_raw += String.Format("INSERT INTO CAT_DESC (CAT_ID,LANG_ID,CAT_NAME,CAT_DESC) SELECT CAT_ID,LANG_ID,CAT_NAME,CAT_DESC FROM CAT{0}.CAT_DESC;", catid)
                    sqlite_raw += String.Format("INSERT OR IGNORE INTO CAT_LANG (CAT_ID,LANG_ID) SELECT CAT_ID,LANG_ID FROM CAT{0}.CAT_LANG;", catid)
                    sqlite_raw += String.Format("INSERT OR IGNORE INTO PRICE_LIST (CAT_ID,PRICE_ZONE,PRICE_DESC,START_DATE,END_DATE,CUR_ID) SELECT CAT_ID,PRICE_ZONE,PRICE_DESC,START_DATE,END_DATE,CUR_ID FROM CAT{0}.PRICE_LIST;", catid)
                    sqlite_raw += String.Format("DETACH DATABASE CAT{0};", catid)

                    ' The old .db is removed first because the two-argument
                    ' ZipFile.ExtractToDirectory throws when a target file already exists, so the
                    ' check at the next step normally passes.
                    If File.Exists(db_file) Then
                        WriteToEventLog("Deleting file before extraction." & vbCrLf & vbCrLf & db_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        File.Delete(db_file)
                    End If

                    WriteToEventLog("Starting to extract " & zip_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    ' Extraction errors do not stop the run: they are logged, the zip is deleted,
                    ' and because no .db exists the master-database step is skipped with "File
                    ' Missing".
                    Try
                        If File.Exists(zip_file) Then
                            If Not File.Exists(db_file) Then
                                WriteToEventLog("Extracting " & zip_file & " to " & zip_folder, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                                ZipFile.ExtractToDirectory(zip_file, zip_folder)
                                WriteToEventLog("Done Extracting Zip", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                            Else
                                WriteToEventLog("Extracted file already exists. " & db_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                            End If
                        Else
                            WriteToEventLog("File Missing: " & zip_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        End If
                    Catch f As Exception
                        WriteToEventLog(f.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        ' File.Delete does not throw for a path that no longer exists.
                        File.Delete(zip_file)
                    End Try

                    ' Reports "Importing" with the count so far before the timer starts; with 3
                    ' catalogs and 1 done this sends 1 of 3.
                    If Not isFaulted() Then
                        callback.TotalProgress(filesdone, totalfiles, db_file, entid, catid, "Importing")
                    End If

                    ' Interval is in milliseconds, so 3000 gives a -1 progress tick every 3
                    ' seconds until the catalog finishes.
                    timer1.Interval = 3000
                    timer1.Enabled = True
                    timer1.Start()

                    WriteToEventLog("Starting to import " & db_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                End If

                ' VB's Or evaluates both sides, so File.Exists(db_file) also runs in data-only
                ' mode; File.Exists returns False for Nothing rather than throwing.
                If dataonly Or File.Exists(db_file) Then
                    ''' CONNECT TO MASTER DATABASE
                    Dim sqliteconn = MasterDBConnection(True)
                    If sqliteconn IsNot Nothing Then
                        If Not dataonly Then
                            WriteToEventLog("Importing " & db_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        End If
                        ' Commands run in this order on one connection, which is disposed at End
                        ' Using: enterprise upsert, then version upsert, then in full mode the
                        ' attach-and-copy script.
                        Using conn = sqliteconn
                            conn.Open()

                            ''' INSERT ENTERPRISE DATA IN MASTER
                            Using cmd As New SQLiteCommand(sqlite_ent, conn)
                                cmd.Parameters.AddRange(ent_params)
                                ' Runs in both modes, so the enterprise row is refreshed even when
                                ' no catalog data is merged.
                                cmd.ExecuteNonQuery()
                            End Using

                            ''' UPDATE ENTERPRISE SYNC
                            If sqlite_entdata <> "" Then
                                Using cmd As New SQLiteCommand(sqlite_entdata, conn)
                                    cmd.Parameters.AddRange(entdata_params)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If

                            If Not dataonly Then
                                ''' IMPORT DATA
                                Using cmd As New SQLiteCommand(sqlite_raw, conn)
                                    ' The whole multi-statement script, including ATTACH and
                                    ' DETACH, runs in a single ExecuteNonQuery.
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If
                        End Using
                        imported = True

                        ' The enterprise is logged as recently updated in both modes; the catalog
                        ' entry, with the current time, is added only in full mode.
                        clsXML.AddEnterpriseRecentlyUpdatedXML(catalog.EntId, catalog.EntCode, catalog.EntName, Environment.MachineName)
                        If Not dataonly Then
                            ''' Log recently updated catalog 
                            clsXML.AddCatalogRecentlyUpdatedXML(catalog.EntId, catalog.CatId, catalog.CatCode, catalog.CatName, db_file, DateTime.Now)
                            WriteToEventLog("Done importing " & db_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        End If
                    Else
                        WriteToEventLog("Could not connect to master database", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    End If
                Else
                    WriteToEventLog("File Missing: " & db_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                End If

                ' The timer only runs in full mode, so it is stopped and disposed only there.
                If Not dataonly Then
                    ''' END TIMER
                    timer1.Stop()
                    timer1.Dispose()

                    ''' UPDATE PROGRESS ONLY WHEN THE FULL FILE HAS BEEN IMPORTED
                    If imported Then
                        If Not isFaulted() Then
                            callback.ImportProgress(entid, catid, 100, db_file)
                        End If
                        SetImportProgress(100, entid, catid)
                        filesdone += 1
                        If Not isFaulted() Then
                            callback.TotalProgress(filesdone, totalfiles, db_file, entid, catid, "Imported")
                        End If
                    End If

                    ''' delete zip
                    If File.Exists(zip_file) Then
                        WriteToEventLog("Deleting Zip file after import." & vbCrLf & vbCrLf & zip_file, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                        File.Delete(zip_file)
                    End If
                End If

                ''' CANCELLED CHECK
                If isCancelled Then
                    ' Cancellation is checked only after a catalog is finished, so the current
                    ' catalog always completes. Exit Sub returns before ImportsComplete and
                    ' OnImportComplete are raised.
                    CancelFinished()
                    Exit Sub
                End If

                ' Runs after the merge so that GetLocalTables, called inside SyncCatalogStatus,
                ' sees the rows just imported.
                If Not dataonly Then
                    ''' SYNC CATALOG STATUS
                    SyncCatalogStatus(catid)
                End If
            Next

            ' Not reported for data-only runs; filesdone holds the count of successful catalogs.
            If Not dataonly And Not isFaulted() Then
                callback.ImportsComplete(filesdone)
            End If

            ''' RAISE EVENT
            RaiseEvent OnImportComplete(Nothing, Nothing)
        Catch ex As Exception
            ' On failure the run is marked cancelled, logged, and any live timer is disposed so no
            ' further -1 ticks fire.
            cancel = True
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
            If timer1 IsNot Nothing Then timer1.Dispose()
            ''' THE CALLER STILL HEARS THAT THE IMPORT HAS ENDED
            RaiseEvent OnImportComplete(Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the first status row matching both IDs; the string IDs from Import are converted to
    ''' ULong at the call, and the row's status is set to "Importing" even when progress is 100.
    ''' </summary>
    Private Sub SetImportProgress(progress As Integer,
                                    entid As ULong,
                                    catid As ULong)
        Try
            ' An empty status table means there is no row to update.
            If status.Rows.Count = 0 Then Exit Sub
            Dim statusrows = status.Select(String.Format("CAT_ID='{0}' And ENT_ID='{1}'", catid.ToString, entid.ToString))
            ' A nonzero Count converts to True here, so any match continues.
            If statusrows.Count Then
                If statusrows.First IsNot Nothing Then
                    statusrows.First.Item("status") = "Importing"
                    statusrows.First.Item("downloadspeed") = "0 kbps"
                    statusrows.First.Item("progress") = progress.ToString
                End If
            End If
        Catch ex As Exception
            ' Errors are only logged, so a failed status update never interrupts the import or the
            ' timer.
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
    End Sub

#Region " Catalog Sync "

    ''' <summary>
    ''' Compares this catalog's first remote row with its first local row and writes at most one
    ''' batch to the master database: disable it, copy the remote values, or do nothing.
    ''' </summary>
    Private Sub SyncCatalogStatus(catid As String)
        WriteToBusy("Syncing Catalog with Remote Database")
        WriteToEventLog(String.Format("Syncing Catalog ({0}) with Remote Database", catid), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        Dim strFirstSQL As String = ""
        Dim strSQL = ""
        Dim sqlParams As New List(Of SQLiteParameter)
        Try
            ' Without the remote catalog table nothing can be compared, so no change is made.
            If cat_remote.Rows.Count = 0 Then
                WriteToEventLog("Remote Catalog Datatable Missing.", EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                Exit Sub
            End If
            Dim strWhere = String.Format("CAT_ID='{0}'", catid)
            Dim remoteRows = cat_remote.Select(strWhere)

            ' Reloads cat_local from the master database on every call, so the comparison uses
            ' what is stored now.
            GetLocalTables()
            Dim localRows = cat_local.Select(strWhere)

            ' When a catalog is local but gone from the remote table, it is not deleted but has
            ' DISABLE set to '3'.
            If remoteRows.Count = 0 And localRows.Count <> 0 Then
                Dim localRow = localRows(0)
                WriteToEventLog(String.Format("Catalog Missing from Remote Database: {0} - {1} - Deleting", localRow.Item("CAT_ID"), localRow.Item("CAT_NAME")),
                                EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                strFirstSQL = "UPDATE cat_info SET DISABLE='3' WHERE CAT_ID=@CAT_ID;"
                sqlParams.Add(New SQLiteParameter("@CAT_ID", localRow.Item("CAT_ID")))
                strSQL += strFirstSQL
            Else
                ' When the catalog is only in the remote table, the merge did not produce a local
                ' row; this is logged and nothing is written.
                If localRows.Count = 0 And remoteRows.Count <> 0 Then
                    Dim remoteRow = remoteRows(0)
                    WriteToEventLog(String.Format("Error Importing {1} ({0}). Local Catalog ID Missing.", remoteRow.Item("CAT_ID"), remoteRow.Item("CAT_NAME")),
                                    EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    Exit Sub
                End If

                If localRows.Count = 0 And remoteRows.Count = 0 Then
                    WriteToEventLog(String.Format("Remote and Local Database are empty for Catalog ID {0}.", catid), EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                    Exit Sub
                End If

                If localRows.Count <> 0 And remoteRows.Count <> 0 Then
                    Dim remoteRow = remoteRows(0)
                    Dim localRow = localRows(0)
                    ' Values are compared as strings, so DBNull and "" count as equal; for example
                    ' remote VER "2" against local VER "1" makes differs True.
                    Dim fields = {"CAT_ID", "CAT_CODE", "VER", "START_DATE", "END_DATE", "ORIGIN_CAT_ID", "ENT_ID", "DISABLE", "CAT_NAME"}
                    Dim differs = fields.Any(Function(f) remoteRow.Item(f).ToString <> localRow.Item(f).ToString)
                    If differs Then
                        ' Only the description with LANG_ID 1 gets the new name; other languages
                        ' keep theirs.
                        strFirstSQL = "UPDATE cat_info SET CAT_CODE=@CAT_CODE, " &
                                                        "VER=@VER, " &
                                                        "START_DATE=@START_DATE, " &
                                                        "END_DATE=@END_DATE, " &
                                                        "ORIGIN_CAT_ID=@ORIGIN_CAT_ID, " &
                                                        "ENT_ID=@ENT_ID, " &
                                                        "DISABLE=@DISABLE WHERE CAT_ID=@CAT_ID; " &
                                      "UPDATE cat_desc SET CAT_NAME=@CAT_NAME WHERE CAT_ID=@CAT_ID AND LANG_ID=1;"
                        sqlParams.Add(New SQLiteParameter("@CAT_ID", remoteRow.Item("CAT_ID")))
                        sqlParams.Add(New SQLiteParameter("@CAT_CODE", CObj(remoteRow.Item("CAT_CODE").ToString)))
                        sqlParams.Add(New SQLiteParameter("@VER", CObj(remoteRow.Item("VER").ToString)))
                        sqlParams.Add(New SQLiteParameter("@START_DATE", CObj(remoteRow.Item("START_DATE").ToString)))
                        sqlParams.Add(New SQLiteParameter("@END_DATE", CObj(remoteRow.Item("END_DATE").ToString)))
                        sqlParams.Add(New SQLiteParameter("@ORIGIN_CAT_ID", CObj(remoteRow.Item("ORIGIN_CAT_ID").ToString)))
                        sqlParams.Add(New SQLiteParameter("@ENT_ID", CObj(remoteRow.Item("ENT_ID").ToString)))
                        sqlParams.Add(New SQLiteParameter("@DISABLE", CObj(remoteRow.Item("DISABLE").ToString)))
                        sqlParams.Add(New SQLiteParameter("@CAT_NAME", CObj(remoteRow.Item("CAT_NAME").ToString)))
                        strSQL += strFirstSQL
                        ' The in-memory local row is also brought in line with the remote row, so
                        ' later lookups in cat_local match the database without a reload.
                        localRow.Item("CAT_NAME") = remoteRow.Item("CAT_NAME")
                        localRow.Item("CAT_CODE") = remoteRow.Item("CAT_CODE")
                        localRow.Item("VER") = remoteRow.Item("VER")
                        localRow.Item("START_DATE") = remoteRow.Item("START_DATE")
                        localRow.Item("END_DATE") = remoteRow.Item("END_DATE")
                        localRow.Item("ORIGIN_CAT_ID") = remoteRow.Item("ORIGIN_CAT_ID")
                        localRow.Item("ENT_ID") = remoteRow.Item("ENT_ID")
                        localRow.Item("DISABLE") = remoteRow.Item("DISABLE")
                        WriteToEventLog(String.Format("Updating Catalog differences for {0}", localRow.Item("CAT_NAME")),
                                        EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    End If
                End If
            End If

            ' An empty strSQL means nothing changed, and no connection is opened.
            If strSQL <> "" Then
                Dim sqliteconn = MasterDBConnection(True)
                If sqliteconn Is Nothing Then
                    WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                    Exit Sub
                End If

                Using conn = sqliteconn
                    conn.Open()

                    Using cmd As New SQLiteCommand(strSQL, conn)
                        ' The disable case adds only @CAT_ID; the update case adds every parameter
                        ' used by both UPDATE statements.
                        cmd.Parameters.AddRange(sqlParams.ToArray)
                        cmd.ExecuteNonQuery()
                    End Using

                End Using
            End If

        Catch ex As Exception
            ' Errors are logged together with the SQL and not rethrown, so Import goes on to the
            ' next catalog.
            WriteToEventLog(ex.ToString & vbCrLf & vbCrLf & strSQL, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds ent_local and cat_local from the master database. cat_local joins each catalog with
    ''' its descriptions and its enterprise, so a catalog with several CAT_DESC rows appears once
    ''' per row.
    ''' </summary>
    Private Sub GetLocalTables()
        Try
            ''' SQL QUERIES
            Dim sqlite_ent_info As String = "SELECT * FROM ENT_INFO;"
            Dim sqlite_cat_info As String = "SELECT c.CAT_ID,c.ENT_ID,d.CAT_NAME," &
                "c.ORIGIN_CAT_ID,c.VER,c.CAT_CODE,e.ENT_CODE,e.ENT_NAME,c.START_DATE,c.END_DATE,c.DISABLE " &
                "FROM CAT_INFO AS c " &
                "INNER JOIN CAT_DESC AS d ON c.CAT_ID=d.CAT_ID " &
                "INNER JOIN ENT_INFO AS e ON c.ENT_ID=e.ID;"

            ''' CREATE LOCAL TABLES
            ent_local = New DataTable("ENT_LOCAL")
            ' The old tables are replaced before connecting, so if the connection fails, callers
            ' see empty tables rather than stale ones.
            cat_local = New DataTable("CAT_LOCAL")
            WriteToBusy("Getting Tables From Local Database")
            WriteToEventLog("Getting Local Tables from " & import_server, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            ''' CONNECT TO LOCAL DATABASE
            Dim sqliteconn = MasterDBConnection(True)
            If sqliteconn Is Nothing Then
                WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
                Exit Sub
            End If

            Using conn = sqliteconn
                conn.Open()

                ''' FILL TABLES
                FillTable(ent_local, sqlite_ent_info, conn)
                FillTable(cat_local, sqlite_cat_info, conn)

                ' Extra columns are added after filling. checkbox gets its default before it is
                ' added, so every row already loaded takes False.
                Dim newcol = New DataColumn()
                With newcol
                    .ColumnName = "checkbox"
                    .DataType = GetType(Boolean)
                    .DefaultValue = False
                End With
                With cat_local.Columns
                    .Add(newcol)
                    .Add("downloadspeed")
                    .Add("PROGRESS")
                    .Add("status").DefaultValue = "Installed"
                End With
                ' Moves checkbox to the first column position.
                newcol.SetOrdinal(0)

            End Using

            WriteToBusy("Done Getting Tables From Local Database")
            WriteToEventLog(String.Format("Done getting local tables from SQLite.{0}{0}Local Enterprise Rows: {1}{0}Local Catalog Rows: {2}{0}",
                                          Environment.NewLine, ent_local.Rows.Count, cat_local.Rows.Count),
                                          EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        Catch ex As Exception
            ' Errors are only logged; callers continue with whatever the tables hold.
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "LanleVel Data Sync Service", "LanleVel Service")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Handlers added under the same key are combined by EventHandlerList. RaiseEvent calls them
    ''' synchronously on the raising thread and does nothing when none are attached.
    ''' </summary>
    Public Custom Event OnImportComplete As EventHandler
        AddHandler(value As EventHandler)
            Events.AddHandler("ImportComplete", value)
        End AddHandler
        RemoveHandler(value As EventHandler)
            Events.RemoveHandler("ImportComplete", value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            Dim handler = CType(Events("ImportComplete"), EventHandler)
            If handler IsNot Nothing Then
                handler.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event

End Class
