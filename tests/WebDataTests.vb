Imports Xunit

Public Class WebDataTests

    <Fact>
    Public Sub LocalFactoryListHoldsOnlyFactoryImages()
        Dim dir As String = IO.Directory.CreateTempSubdirectory().FullName
        For Each f In {"a-ubnt-bullet-m-squashfs-factory.bin", "b-ubnt-nano-m-factory.bin", "c-sysupgrade.bin"}
            IO.File.WriteAllText(IO.Path.Combine(dir, f), "")
        Next
        Dim list = New WebData().fetchFirmwareFactoryList(WebData.FileVersion.Local, dir)
        Assert.Equal({"a-ubnt-bullet-m-squashfs-factory.bin", "b-ubnt-nano-m-factory.bin"}, list.OrderBy(Function(x) x))
    End Sub

End Class
