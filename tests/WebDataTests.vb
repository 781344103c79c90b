Imports Xunit

' Runs against the download site stand-in that stubs/start starts, serving stubs/downloads/.
Public Class WebDataTests

    ''' <summary>
    ''' Expected URLs are built on the same base the class downloads from, so they follow any change
    ''' to it.
    ''' </summary>
    Private Const Site As String = WebData.ReleaseBaseUrl
    Private ReadOnly web As New WebData

    ''' <summary>
    ''' Each call makes a fresh temporary folder, and the trailing separator lets callers append a
    ''' file name directly.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return IO.Directory.CreateTempSubdirectory().FullName & IO.Path.DirectorySeparatorChar
    End Function

    Public Sub New()
        Environment.SetEnvironmentVariable("UBNT_IP", "127.0.0.2")
    End Sub

    <Fact>
    Public Sub LocalFactoryListHoldsOnlyFactoryImages()
        Dim dir As String = NewFolder()
        ' Only the two names ending in factory.bin should be listed. The local list does not
        ' require squashfs, unlike the site lists checked further down.
        For Each f In {"a-ubnt-bullet-m-squashfs-factory.bin", "b-ubnt-nano-m-factory.bin", "c-sysupgrade.bin"}
            IO.File.WriteAllText(dir & f, "")
        Next
        Dim list = web.fetchFirmwareFactoryList(WebData.FileVersion.Local, dir)
        ' The list is sorted before comparing because directory listing order is not guaranteed.
        Assert.Equal({"a-ubnt-bullet-m-squashfs-factory.bin", "b-ubnt-nano-m-factory.bin"}, list.OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub CacheDataFillsTheListsAndHardwareInfo()
        ' CacheData reports True and fills all four caches in one call.
        Assert.True(web.CacheData())
        Assert.Equal(2, web.ReleasedFirmwareCache.Count)
        Assert.Equal(2, web.NightlyFirmwareCache.Count)
        Assert.Equal(3, web.HICache.Count)
        Assert.Equal(2, web.StockFirmwareCache.Count)
    End Sub

    <Fact>
    Public Sub HardwareInfoOfKnownAndUnknownBoards()
        Dim info = web.getHardwareInfo("0xe1a5")
        Assert.Equal({"Bullet M2", "yes", "0xe1a5"}, {info.name, info.supported, info.boardid})
        Assert.Equal("XW.ar934x.v6.1.7.32555.180523.1729", info.osversion.Trim())
        ' An unknown board gives an object named Unknown device rather than Nothing.
        Assert.Equal("Unknown device", web.getHardwareInfo("0xffff").name)
    End Sub

    <Fact>
    Public Sub FactoryListsHoldOnlySquashfsImages()
        Assert.Equal({"torbetor-3.25.1.0-ubnt-bullet-m-squashfs-factory.bin", "torbetor-3.25.1.0-ubnt-nano-m-squashfs-factory.bin"},
                     web.fetchFirmwareFactoryList(WebData.FileVersion.Release))
        Assert.Equal({"torbetor-r4501-ubnt-bullet-m-squashfs-factory.bin", "torbetor-r4501-ubnt-rocket-m-squashfs-factory.bin"},
                     web.fetchFirmwareFactoryList(WebData.FileVersion.Nightly))
    End Sub

    <Fact>
    Public Sub FirmwareListForFamilyTakesNightlyOnlyWhenAsked()
        ' False leaves out the nightly r4501 build, and True appends it after the release.
        Assert.Equal({"torbetor-3.25.1.0-ubnt-bullet-m-squashfs-factory.bin"}, web.getFirmwareListforFamily("ubnt", "bullet-m", False))
        Assert.Equal({"torbetor-3.25.1.0-ubnt-bullet-m-squashfs-factory.bin", "torbetor-r4501-ubnt-bullet-m-squashfs-factory.bin"},
                     web.getFirmwareListforFamily("ubnt", "bullet-m", True))
    End Sub

    <Fact>
    Public Sub ProductImagesAreDistinctAndSkipBoardsWithout()
        ' Three hardware-info entries yield one URL, because repeated images collapse and boards
        ' without one are skipped.
        Assert.Equal({Site & "images/bullet-m.png"}, web.listProductImages())
    End Sub

    <Fact>
    Public Sub StockFirmwareIsListed()
        Assert.Equal({Site & "stock/XM.v6.1.7.bin", Site & "stock/XW.v6.1.7.bin"}, web.listStockFirmware())
        ' a site without its hardware info has no stock firmware to list
        Dim file As String = IO.Path.Combine(AppContext.BaseDirectory, "../../../../stubs/downloads/firmware/ubnt/hardwareinfo.json")
        ' Moving the file aside makes the site stop serving it, and Finally puts it back for the
        ' other tests.
        IO.File.Move(file, file & ".away")
        Try
            ' A new WebData keeps anything the shared instance already fetched from answering.
            Assert.Empty(New WebData().listStockFirmware())
        Finally
            IO.File.Move(file & ".away", file)
        End Try
    End Sub

    <Fact>
    Public Sub NightlyFirmwareIsListed()
        Assert.Equal(2, web.listNightlyFirmware().Count)
    End Sub

    <Fact>
    Public Sub DownloadsLandUnderTheFolderGiven()
        Dim dir As String = NewFolder()
        web.getProductImage(Site & "images/bullet-m.png", dir)
        web.getStockFirmware(Site & "stock/XW.v6.1.7.bin", dir)
        ' Stock firmware and images take full URLs, while nightly firmware takes a bare file name.
        web.getNightlyFirmware("torbetor-r4501-ubnt-rocket-m-squashfs-factory.bin", dir)
        ' Ordinal ordering puts the uppercase XW name before the lowercase ones.
        Assert.Equal({"XW.v6.1.7.bin", "bullet-m.png", "torbetor-r4501-ubnt-rocket-m-squashfs-factory.bin"},
                     IO.Directory.GetFiles(dir).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
    End Sub

End Class
