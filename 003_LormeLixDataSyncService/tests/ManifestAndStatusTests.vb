''' <summary>The rules that decide what is downloaded: the manifest compare and the MAIN statuses.</summary>
Public Class ManifestAndStatusTests
    Private Shared ReadOnly server As String = ServiceFixture.Server

    ''' <summary>
    ''' Each row gets filename key/&lt;name&gt;, path Files, enterprise 7 and size 1. Compared rows
    ''' therefore show key/... with path 7\Files.
    ''' </summary>
    Private Shared Function Files(ParamArray rows As String()()) As DataTable
        Dim table As New DataTable
        For Each column In {"name", "checksum", "filename", "path", "entid"}
            table.Columns.Add(column)
        Next
        table.Columns.Add("filesize", GetType(ULong))
        For Each row In rows
            table.Rows.Add(row(0), row(1), "key/" & row(0), "Files", "7", 1UL)
        Next
        Return table
    End Function

    <Fact>
    Public Sub ComparedFilesAreNewOrChangedAndDeletedFilesAreGone()
        ' Only changed.7z's checksum differs, and only in case (b vs B), so the compare is
        ' case-sensitive. O'Neil.png checks that a name with an apostrophe matches like any other.
        Dim local As DataTable = Files({"same.7z", "a"}, {"changed.7z", "b"}, {"O'Neil.png", "c"}, {"gone.7z", "d"})
        Dim remote As DataTable = Files({"same.7z", "a"}, {"changed.7z", "B"}, {"O'Neil.png", "c"}, {"new.7z", "e"})
        Dim compared As DataTable = clsXML.GetComparedFiles(local, remote)
        ' Compared rows join entid and path, so 7 and Files give 7\Files. Unchanged same.7z and
        ' O'Neil.png are left out.
        Assert.Equal({"key/changed.7z|7\Files", "key/new.7z|7\Files"}, compared.Rows.Cast(Of DataRow).Select(Function(r) $"{r("filename")}|{r("path")}"))
        ' GetDeleteFiles returns the filename of each local file that the remote list lacks.
        Assert.Equal({"key/gone.7z"}, clsXML.GetDeleteFiles(local, remote))
    End Sub

    <Fact>
    Public Sub ManifestListsTheFilesOnDisk()
        Dim root As String = NewFolder()
        For Each folder In {"Files", "Images", "Materials", "Swatches", "Symbols\2D", "Symbols\3D"}
            Directory.CreateDirectory($"{root}\7\{folder}")
        Next
        File.WriteAllText($"{root}\7\Files\Files.7z", "files")
        File.WriteAllText($"{root}\7\Symbols\2D\a.dwg", "2d")
        ' CreateXML writes manifest.xml in folder 7, listing each file by name, subfolder and
        ' GetMD5 checksum.
        clsXML.CreateXML(7, "Seven Data", "S", "1.0", root)
        Dim listed As DataTable = clsXML.GetLocalFiles("7", root)
        Assert.Equal({$"Files.7z|Files|{GetMD5($"{root}\7\Files\Files.7z")}", $"a.dwg|Symbols\2D|{GetMD5($"{root}\7\Symbols\2D\a.dwg")}"},
                     listed.Rows.Cast(Of DataRow).Select(Function(r) $"{r("name")}|{r("path")}|{r("checksum")}"))

        ' UpdateXML lists every file now on disk; a listed file that is gone is left out when read.
        File.WriteAllText($"{root}\7\Swatches\oak.jpg", "oak")
        File.Delete($"{root}\7\Symbols\2D\a.dwg")
        ' After this rewrite the manifest lists Files.7z and oak.jpg. Deleting Files.7z afterwards
        ' shows a listed but missing file being dropped on read.
        clsXML.UpdateXML("7", "Seven Data", "S", "2.0", root)
        File.Delete($"{root}\7\Files\Files.7z")
        Assert.Equal({"oak.jpg"}, clsXML.GetLocalFiles("7", root).Rows.Cast(Of DataRow).Select(Function(r) r("name")))
        ' A manifest held open by a writer is read once the writer lets go.
        Dim writer As New FileStream($"{root}\7\manifest.xml", FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Task.Delay(150).ContinueWith(Sub(t) writer.Dispose())
        Assert.Equal("Seven", clsXML.ReadXML($"{root}\7\manifest.xml").SelectSingleNode("enterprise/name").InnerText)
    End Sub

    ''' <summary>
    ''' The catalog tables share one column layout, and only CAT_ID, ENT_ID, ORIGIN_CAT_ID, VER and
    ''' status vary.
    ''' </summary>
    Private Shared Function Catalogs(ParamArray rows As String()()) As DataTable
        Dim table As New DataTable
        table.Columns.Add("checkbox", GetType(Boolean))
        For Each column In {"CAT_ID", "ENT_ID", "CAT_NAME", "ORIGIN_CAT_ID", "VER", "CAT_CODE", "ENT_CODE", "ENT_NAME", "START_DATE", "END_DATE", "DISABLE", "downloadspeed", "PROGRESS", "status"}
            table.Columns.Add(column)
        Next
        For Each row In rows
            table.Rows.Add(False, row(0), row(1), "n", row(2), row(3), "c", "e", "e", "", "", "0", "", "", row(4))
        Next
        Return table
    End Function

    <Fact>
    Public Sub MainTableTellsWhatEachCatalogNeeds()
        ' CAT_ID, ENT_ID, ORIGIN_CAT_ID, VER, status
        cat_remote = Catalogs({"1", "5", "1", "1.0", "Not Installed"}, {"2", "6", "2", "1.0", "Not Installed"},
                              {"3", "5", "3", "2.0", "Not Installed"}, {"4", "5", "4", "1.0", "Not Installed"})
        ' Catalog 3 is installed as 30 through ORIGIN_CAT_ID 3 at 1.10, older than remote 2.0, so
        ' it needs an update. Catalog 4 matches remote exactly.
        cat_local = Catalogs({"30", "5", "3", "1.10", "Installed"}, {"4", "5", "4", "1.0", "Installed"})
        data_remote = Catalogs({"0", "5", "0", "2", "Not Installed"}, {"0", "6", "0", "1", "Not Installed"})
        ' Enterprise 5's data is at version 1 locally and 2 remotely, so its CAT_ID 0 row needs an
        ' update. Enterprise 6 has no data installed.
        data_local = Catalogs({"0", "5", "0", "1", "Installed"})
        ent_local = New DataTable
        ent_local.Columns.Add("ID")
        ' Only enterprise 5 is installed, so its uninstalled catalog 1 shows as New. Catalog 2 of
        ' uninstalled enterprise 6 stays Not Installed.
        ent_local.Rows.Add("5")
        ' status and the update tables start as empty clones, which CreateMainTable fills.
        status = cat_remote.Clone
        cat_updates = cat_remote.Clone
        data_updates = data_remote.Clone

        Dim main As DataTable = New clsUpdater().CreateMainTable()
        Assert.Equal({"3|5|Update Required", "0|5|Update Required", "1|5|New", "2|6|Not Installed", "0|6|Not Installed", "4|5|Installed"}.OrderBy(Function(s) s),
                     main.Rows.Cast(Of DataRow).Select(Function(r) $"{r("CAT_ID")}|{r("ENT_ID")}|{r("status")}").OrderBy(Function(s) s))
        ' The first MAIN row is an Update Required one.
        Assert.Equal("Update Required", main.Rows(0)("status"))
        ' status collects the rows needing action: enterprise 5's data row 0, new catalog 1 and
        ' catalog 3.
        Assert.Equal({"0|5", "1|5", "3|5"}, status.Rows.Cast(Of DataRow).Select(Function(r) $"{r("CAT_ID")}|{r("ENT_ID")}").OrderBy(Function(s) s))
        ' Catalog and data updates are kept apart: cat_updates gets catalog 3, and data_updates
        ' gets enterprise 5's data.
        Assert.Equal({"3"}, cat_updates.Rows.Cast(Of DataRow).Select(Function(r) r("CAT_ID")))
        Assert.Equal({"5"}, data_updates.Rows.Cast(Of DataRow).Select(Function(r) r("ENT_ID")))
    End Sub
End Class
