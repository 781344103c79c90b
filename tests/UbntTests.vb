Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs against the stand-ins that stubs/start starts; the device stand-in listens on 127.0.0.2.
Public Class UbntTests

    Public Sub New()
        Environment.SetEnvironmentVariable("UBNT_IP", "127.0.0.2")
    End Sub

    <Fact>
    Public Sub BoardIdIsReadFromTheDevice()
        Assert.Equal("0xe1a5", New ubnt().getBoardId())
    End Sub

    <Fact>
    Public Sub OSVersionIsReadFromTheDevice()
        Assert.Equal("XW.ar934x.v6.1.7.32555.180523.1729", New ubnt().getOSVersion().Trim())
    End Sub

    <Fact>
    Public Sub DeviceWithSSHAndWebAdminIsInItsOS()
        Dim hw As New ubnt
        Assert.Equal(IHardwareMfg.Bootmode.OS, hw.getMode(Nothing))
        ' probed again once only its SSH port answers, with no OS behind it: neither in its OS nor in its loader
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Parse("127.0.0.4"), 22)
        listener.Start()
        ' The same instance now reports a different mode, so getMode reads UBNT_IP at each call
        ' rather than once at construction.
        Environment.SetEnvironmentVariable("UBNT_IP", "127.0.0.4")
        Try
            Assert.Equal(IHardwareMfg.Bootmode.UNKNOWN, hw.getMode(Nothing))
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DeviceThatPingsWithoutSSHIsInItsLoader()
        Environment.SetEnvironmentVariable("UBNT_IP", "127.0.0.3")
        Dim hw As New ubnt
        Assert.Equal(IHardwareMfg.Bootmode.LOADER, hw.getMode(Nothing))
        ' No board id can be read there, and the result is an empty string rather than an
        ' exception.
        Assert.Equal("", hw.getBoardId())
    End Sub

    <Fact>
    Public Sub MeshNodeOnTheCardSetToDHCPRunsTORBETOR()
        ' First throws InvalidOperationException if the machine has no loopback interface.
        Dim nic = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().First(
            Function(n) n.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Loopback)
        Assert.Equal(IHardwareMfg.Bootmode.TORBETOR, New ubnt().getMode(nic, True))
    End Sub

End Class
