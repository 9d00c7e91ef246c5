<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The pointer file and both dialogs, under a PUBLIC folder of this test run's own.</summary>
Public Class PMPointerTests
    ''' <summary>
    ''' A shared constructor runs once, before the first test. Every test in the class then uses the
    ''' pointer file under one fresh temporary PUBLIC folder, and parallel runs are disabled because
    ''' the tests share that file.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("PUBLIC", Path.Combine(Path.GetTempPath(), "lanlevel-tests-" & Guid.NewGuid.ToString("N")))
    End Sub

    <Fact>
    Public Sub PointerFileRoundTrip()
        ' Removing the pointer first makes the reads below start from a missing file. GetDataPath
        ' then returns the default path and leaves a pointer file behind, as the next assertion
        ' shows, and MultiUser reads -1.
        LanleVel.PMPointer.RemovePointerXML()
        Assert.Equal(LanleVel.PMPointer.GetDefaultDataPath, LanleVel.PMPointer.GetDataPath)
        Assert.True(LanleVel.PMPointer.PMPointerExists)
        Assert.Equal(-1, LanleVel.PMPointer.GetMultiUser)

        LanleVel.PMPointer.SaveDataPath("/srv/data")
        LanleVel.PMPointer.SaveMultiUser(3)
        Assert.Equal("/srv/data", LanleVel.PMPointer.GetDataPath)
        Assert.Equal(3, LanleVel.PMPointer.GetMultiUser)

        ' A pointer file without a MultiUser node reads -1, and saving appends the node.
        File.WriteAllText(LanleVel.PMPointer.GetPointerPath, "<Paths><Data>/srv/other</Data></Paths>")
        Assert.Equal(-1, LanleVel.PMPointer.GetMultiUser)
        LanleVel.PMPointer.SaveMultiUser(2)
        Assert.Equal(2, LanleVel.PMPointer.GetMultiUser)
        Assert.Equal("/srv/other", LanleVel.PMPointer.GetDataPath)

        LanleVel.PMPointer.RemovePointerXML()
        Assert.False(LanleVel.PMPointer.PMPointerExists)
    End Sub

    <Fact>
    Public Sub EnterpriseFoldersLieUnderTheDataPath()
        ' A relative data path "D" keeps the expected strings short. Each path is joined with
        ' backslashes on every platform: D, enterprise 7, Symbols and 2D give D\7\Symbols\2D.
        LanleVel.PMPointer.SaveDataPath("D")
        Assert.Equal("D\master.db", LanleVel.PMPointer.GetMasterDBPath)
        Assert.Equal("D\7\Files", LanleVel.PMPointer.GetFilesPath("7"))
        Assert.Equal("D\7\Materials", LanleVel.PMPointer.GetMaterialsPath("7"))
        Assert.Equal("D\7\Swatches", LanleVel.PMPointer.GetSwatchesPath("7"))
        Assert.Equal("D\7\Images", LanleVel.PMPointer.GetImagesPath("7"))
        Assert.Equal("D\7\Symbols", LanleVel.PMPointer.GetSymbolsPath("7"))
        Assert.Equal("D\7\Symbols\2D", LanleVel.PMPointer.Get2DSymbolsPath("7"))
        Assert.Equal("D\7\Symbols\3D", LanleVel.PMPointer.Get3DSymbolsPath("7"))
    End Sub

    <Theory>
    <InlineData(GetType(LanleVel.frmProjectSpec), "ProjectSpec Paths")>
    <InlineData(GetType(LanleVel.frmProjectSymbols), "ProjectSymbols Paths")>
    Public Sub DialogShowsDefaultsAndSavesThePath(form As Type, title As String)
        LanleVel.PMPointer.SaveDataPath("/srv/shown")
        ' Show keeps the form non-modal, so the test can read its controls and click its buttons
        ' without blocking.
        Using dialog As Form = CType(Activator.CreateInstance(form), Form)
            dialog.Show()
            Dim text As TextBox = CType(dialog.Controls("TextBox1"), TextBox)
            Assert.Equal(title, dialog.Text)
            Assert.Equal("/srv/shown", text.Text)

            ' Button4 only puts the default path in the text box. The saved data path stays
            ' /srv/shown until Button3 saves the typed text and closes with OK.
            CType(dialog.Controls("Button4"), Button).PerformClick()
            Assert.Equal(LanleVel.PMPointer.GetDefaultDataPath, text.Text)
            Assert.Equal("/srv/shown", LanleVel.PMPointer.GetDataPath)

            text.Text = "/srv/typed"
            CType(dialog.Controls("Button3"), Button).PerformClick()
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Assert.Equal("/srv/typed", LanleVel.PMPointer.GetDataPath)
        End Using
    End Sub
End Class
