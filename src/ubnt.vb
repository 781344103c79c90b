Option Explicit On

Imports Tftp.Net

''' <summary>
''' Implements IHardwareMfg by running shell commands over SSH and probing ports at ip; getMode
''' combines these probes into one Bootmode.
''' </summary>
Public Class ubnt
    Implements IHardwareMfg

    ''' <summary>
    ''' Last result of getMode. It is reset to UNKNOWN at the start of each call, so it never
    ''' carries a state over from an earlier probe.
    ''' </summary>
    Private ProbeResult As IHardwareMfg.Bootmode = IHardwareMfg.Bootmode.UNKNOWN

#Region "Ports and Protocols"

    ''' <summary>
    ''' Fixed login passed with ip and port to every HardwareComm.sendSSHCmd call in this class.
    ''' </summary>
    Public ReadOnly Property user As String Implements IHardwareMfg.user
        Get
            Return "ubnt"
        End Get
    End Property

    Public ReadOnly Property password As String Implements IHardwareMfg.password
        Get
            Return "ubnt"
        End Get
    End Property

    Public ReadOnly Property ip As String Implements IHardwareMfg.ip
        Get
            ' If returns the environment variable when it is set and falls back to the built-in
            ' default only when GetEnvironmentVariable gives Nothing, so the address can be
            ' changed without rebuilding.
            Return If(Environment.GetEnvironmentVariable("UBNT_IP"), "192.168.1.20")
        End Get
    End Property

    Public ReadOnly Property port As Integer Implements IHardwareMfg.port
        Get
            ' SSH port. inLoaderMode reads a reachable host with this port closed as the loader
            ' state.
            Return 22
        End Get
    End Property

#End Region

    Public Function getBoardId() As String Implements IHardwareMfg.getBoardId
        '  ubnt Present load all type 1 
        '  Written to hd: `BDID' Offset 0 .. 5 
        '  /etc/board.info:board.sysid=[e60a8414eebc5f2c]
        '  /etc/board.info:board.deviceid=[44]
        '  /etc/board.info:board.compatibleid=[e60a8414eebc5f2c;1192686080]
        Dim board As String = ""
        ' grep keeps only the sysid line, so the reply begins with the 12-character prefix
        ' "board.sysid=" that the Substring below skips.
        Dim cmd As String = "cat /var/etc/board.info|grep board.sysid"
        Dim val = HardwareComm.sendSSHCmd(ip, port, user, password, cmd)
        ' An empty reply, meaning no SSH answer or no matching line, leaves board as an empty
        ' string.
        If val <> "" Then
            ' Takes characters 12 to 17, the six right after "=". For a reply
            ' "board.sysid=ABCDEFGH" this yields "ABCDEF".
            board = val.Substring(12, 6)
        End If
        Return board
    End Function

    Public Function getOSVersion() As String Implements IHardwareMfg.getOSVersion
        '  bl_version 1.6 (Jan 4 2015 - 15:28:48)
        Dim cmd As String = "cat /etc/version"
        ' Returns the raw command output unchanged. inStandardOSMode treats an empty result as
        ' meaning no OS is running.
        Return HardwareComm.sendSSHCmd(ip, port, user, password, cmd)
    End Function

    Public Function inStandardOSMode() As Boolean Implements IHardwareMfg.inStandardOSMode
        Dim alive As Boolean = NetworkManagement.IsAlive(ip)
        Dim hasVersion As Boolean = getOSVersion() <> ""
        Dim hasWebAdmin As Boolean = NetworkManagement.ProbePort(ip, 80)
        ' VB's And does not short-circuit, so the SSH query and the port 80 probe still run when
        ' the ping fails. All three checks must succeed.
        Return alive And hasVersion And hasWebAdmin
    End Function

    Public Function inLoaderMode() As Boolean Implements IHardwareMfg.inLoaderMode
        ' The host answers but the SSH port is closed, which is read as the loader state. Both
        ' probes always run because And does not short-circuit.
        Return NetworkManagement.IsAlive(ip) And Not NetworkManagement.ProbePort(ip, port)
    End Function

    Public Function inTORBETORMode() As Boolean Implements IHardwareMfg.inTORBETORMode
        Dim remote As String = "localnode"
        ' This probe ignores ip. It pings and checks port 8080 on the name "localnode", and asks
        ' "localnode.local.mesh" for the version. All three checks must succeed.
        Return NetworkManagement.IsAlive(remote) And HardwareComm.getTORBETORVersion("localnode.local.mesh") <> "" And NetworkManagement.ProbePort(remote, 8080)
    End Function

    ''' <summary>
    ''' includeTORBETOR selects one of two separate checks. The first is the TORBETOR probe, which
    ''' runs only after SetDHCP succeeds on nic. The second runs the OS probe and then the loader
    ''' probe against ip. Any state that matches neither stays UNKNOWN.
    ''' </summary>
    Public Function getMode(ByRef nic As System.Net.NetworkInformation.NetworkInterface, Optional includeTORBETOR As Boolean = False) As IHardwareMfg.Bootmode Implements IHardwareMfg.getMode
        ProbeResult = IHardwareMfg.Bootmode.UNKNOWN
        If includeTORBETOR = True Then
            If NetworkManagement.SetDHCP(nic) Then
                If inTORBETORMode() Then
                    ProbeResult = IHardwareMfg.Bootmode.TORBETOR
                End If
            End If
        Else
            ' OS is tested before loader, so a device that passes the OS checks is never reported
            ' as LOADER.
            If inStandardOSMode() Then
                ProbeResult = IHardwareMfg.Bootmode.OS
            ElseIf inLoaderMode() Then
                ProbeResult = IHardwareMfg.Bootmode.LOADER
            End If
        End If
        Return ProbeResult
    End Function

End Class

''' <summary>
''' Downloads and caches firmware lists and per-board hardware data. The list functions fill a cache
''' on first use when it is Nothing and reuse it afterwards.
''' </summary>
Public Class WebData
    Public Enum FileVersion
        Release
        Nightly
        Stock
        Local
    End Enum

    Public Const DownloadSite As String = "downloads.torbetor.org"
    ''' <summary>
    ''' The base URLs end in "/" so that file names from the factory lists can be appended directly.
    ''' </summary>
    Public Const ReleaseBaseUrl As String = "http://" & DownloadSite & "/firmware/ubnt/"
    Public Const NightlyBaseUrl As String = "http://" & DownloadSite & "/snapshots/trunk/ar71xx/generic/"
    Public Const HardwareInfoDataFile As String = "http://" & DownloadSite & "/firmware/ubnt/hardwareinfo.json"

    ''' <summary>
    ''' Holds the "hardwareinfo" object keyed by board id. Only fetchHardwareInfo sets it.
    ''' </summary>
    Public HICache As Newtonsoft.Json.Linq.JObject
    Public StockFirmwareCache As List(Of String)
    Public NightlyFirmwareCache As List(Of String)
    Public ReleasedFirmwareCache As List(Of String)

    ''' <summary>
    ''' Fills the release list, the nightly list and then the hardware data, in that order. Any
    ''' exception stops the sequence and is swallowed, giving False. A True result reflects only
    ''' fetchHardwareInfo.
    ''' </summary>
    Public Function CacheData() As Boolean
        Dim result As Boolean = False
        Try
            ReleasedFirmwareCache = fetchFirmwareFactoryList(FileVersion.Release)
            NightlyFirmwareCache = fetchFirmwareFactoryList(FileVersion.Nightly)
            result = fetchHardwareInfo()
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Function fetchHardwareInfo() As Boolean
        ' This local shadows the field, so the field is replaced only at the end and never holds a
        ' half-built object.
        Dim HICache As New Newtonsoft.Json.Linq.JObject
        Dim OSImageCache As New Newtonsoft.Json.Linq.JArray
        Dim result As Boolean = False
        Using web As New System.Net.WebClient
            Try
                Dim info As String = web.DownloadString(HardwareInfoDataFile)
                ' The file is parsed twice, once per top-level key. Exceptions other than
                ' WebException, such as bad JSON or a missing "stockfirmware" key, propagate to
                ' the caller without Me.HICache being assigned.
                HICache = CType(Newtonsoft.Json.Linq.JObject.Parse(info).SelectToken("hardwareinfo"), Newtonsoft.Json.Linq.JObject)
                OSImageCache = CType(Newtonsoft.Json.Linq.JObject.Parse(info).SelectToken("stockfirmware"), Newtonsoft.Json.Linq.JArray)
                StockFirmwareCache = OSImageCache.ToObject(Of List(Of String))()
                result = True
            Catch ex As Net.WebException
                Dim resp As Net.HttpWebResponse = CType(ex.Response, Net.HttpWebResponse)
                If resp IsNot Nothing Then
                    ' Records the HTTP status under "error" in the otherwise empty object.
                    HICache.Add("error", resp.StatusCode)
                End If
                result = False
            End Try
        End Using
        ' This assignment also happens on a WebException, so HICache is no longer Nothing
        ' afterwards and getHardwareInfo and listProductImages will not fetch again.
        Me.HICache = HICache
        Return result
    End Function

    ''' <summary>
    ''' Looks up boardid in HICache, fetching the data once if the cache is Nothing. It then sets
    ''' the board id and the live OS version, queried over SSH through a new ubnt. A failed fetch
    ''' returns the freshly constructed Hardwareinfo. An unknown board id makes SelectToken throw
    ''' JsonException, which is handled below.
    ''' </summary>
    Public Function getHardwareInfo(boardid As String) As Hardwareinfo
        Dim info As New Hardwareinfo
        Dim hw As New ubnt

        Try
            If IsNothing(HICache) Then
                ' try once more
                If Not fetchHardwareInfo() Then
                    Return info
                End If
            End If
            info = CType(HICache.SelectToken(boardid, True), Newtonsoft.Json.Linq.JObject).ToObject(Of Hardwareinfo)()
            info.SetBoardId(boardid)
            info.SetOSVersion(hw.getOSVersion)
        Catch ex As Newtonsoft.Json.JsonException
            ' Also reached when the cache holds only the "error" entry, because the board id is
            ' then missing.
            info.name = "Unknown device"
            info.supported = ""
        End Try
        Return info
    End Function

    ''' <summary>
    ''' Release reads the release list, while Nightly and Stock both read the list under
    ''' NightlyBaseUrl. Local lists the *-factory.bin files in firmwareDir and returns file names
    ''' only. Download errors propagate to the caller.
    ''' </summary>
    Public Function fetchFirmwareFactoryList(fileVer As FileVersion, Optional firmwareDir As String = "") As List(Of String)
        Dim data As String
        Dim lines() As String

        Dim result As New List(Of String)
        Select Case fileVer
            Case FileVersion.Release, FileVersion.Nightly, FileVersion.Stock
                Using web As New System.Net.WebClient
                    If fileVer = FileVersion.Release Then
                        data = web.DownloadString(ReleaseBaseUrl & "firmware.all-factory.list")
                    Else
                        data = web.DownloadString(NightlyBaseUrl & "firmware.all-factory.list")
                    End If
                    ' Blank lines and lines without "-squashfs" are dropped.
                    lines = data.Split(vbLf)
                    For Each x As String In lines
                        If x <> "" Then
                            If x.Contains("-squashfs") Then
                                result.Add(x)
                            End If
                        End If
                    Next
                End Using
            Case FileVersion.Local
                For Each x In IO.Directory.GetFiles(firmwareDir, "*-factory.bin")
                    result.Add(IO.Path.GetFileName(x))
                Next
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Returns the released entries, then the nightly ones if asked, whose names end with the
    ''' vendor-family suffix. For example, mfg "a" and family "b" match names ending
    ''' "-a-b-squashfs-factory.bin". An entry found in both lists appears twice.
    ''' </summary>
    Public Function getFirmwareListforFamily(mfg As String, family As String, includeNightly As Boolean) As List(Of String)
        Dim result As New List(Of String)

        If IsNothing(ReleasedFirmwareCache) Then
            ReleasedFirmwareCache = fetchFirmwareFactoryList(FileVersion.Release)
        End If
        For Each x As String In ReleasedFirmwareCache
            If x.EndsWith("-" & mfg & "-" & family & "-squashfs-factory.bin") Then
                result.Add(x)
            End If
        Next

        If includeNightly Then
            If IsNothing(NightlyFirmwareCache) Then
                NightlyFirmwareCache = fetchFirmwareFactoryList(FileVersion.Nightly)
            End If
            For Each x As String In NightlyFirmwareCache
                If x.EndsWith("-" & mfg & "-" & family & "-squashfs-factory.bin") Then
                    result.Add(x)
                End If
            Next
        End If

        Return result
    End Function

    Public Function listProductImages() As List(Of String)
        Dim result As List(Of String) = New List(Of String)
        If IsNothing(HICache) Then
            fetchHardwareInfo()
        End If
        ' SelectTokens("*") yields each board entry's value. Entries without product_image throw
        ' JsonException and are skipped, as are empty names. Distinct then drops images shared by
        ' several boards.
        For Each x In HICache.SelectTokens("*")
            Try
                Dim productImage As Newtonsoft.Json.Linq.JToken = x.SelectToken("product_image", True)
                If Not String.Equals(CType(productImage, String), "") Then
                    result.Add(CType(productImage, String))
                End If
            Catch ex As Newtonsoft.Json.JsonException
            End Try
        Next
        Return result.Distinct().ToList
    End Function

    Public Function listStockFirmware() As List(Of String)
        Dim result As List(Of String) = New List(Of String)
        ' Only fetchHardwareInfo fills StockFirmwareCache, so if that fetch fails the empty list
        ' is returned. The result is a copy, so callers can change it without touching the cache.
        If IsNothing(StockFirmwareCache) Then
            If Not fetchHardwareInfo() Then
                Return result
            End If
        End If
        For Each x In StockFirmwareCache
            Try
                result.Add(x)
            Catch ex As Newtonsoft.Json.JsonException
            End Try
        Next
        Return result
    End Function

    Public Function listNightlyFirmware() As List(Of String)
        Dim result As List(Of String) = New List(Of String)
        If IsNothing(NightlyFirmwareCache) Then
            NightlyFirmwareCache = fetchFirmwareFactoryList(FileVersion.Nightly)
        End If
        ' Copies the cached nightly list, fetching it first if needed, so callers cannot change
        ' the cache through the result.
        For Each x In NightlyFirmwareCache
            Try
                result.Add(x)
            Catch ex As Newtonsoft.Json.JsonException
            End Try
        Next
        Return result
    End Function

    Public Function getProductImage(url As String, localpath As String) As String
        Dim d As New DownloadFile
        ' The file name is the text after the last "/" and is appended to localpath unchanged, so
        ' localpath needs a trailing separator. A url ending "/x/a.png" with localpath "C:\img\"
        ' gives "C:\img\a.png".
        Dim filename As String = url.Substring(url.LastIndexOf("/") + 1)
        Dim result As String = localpath + filename
        d.GetFile(url, localpath + filename)
        Return result
    End Function

    Public Function getStockFirmware(url As String, localpath As String) As String
        Dim d As New DownloadFile
        ' Builds the local path the same way as getProductImage.
        Dim filename As String = url.Substring(url.LastIndexOf("/") + 1)
        Dim result As String = localpath + filename
        d.GetFile(url, localpath + filename)
        Return result
    End Function

    Public Function getNightlyFirmware(filename As String, localpath As String) As String
        Dim d As New DownloadFile
        ' filename is an entry from a nightly list, so NightlyBaseUrl supplies its folder.
        d.GetFile(NightlyBaseUrl + filename, localpath + filename)
        Return localpath + filename
    End Function

End Class
