' Usage: Example <family>, e.g. Example bullet-m; the device is the one at UBNT_IP.
Module Program

    Sub Main(args As String())
        Dim hw As IHardwareMfg = New ubnt
        Dim web As New WebData
        Dim mode = hw.getMode(Nothing)
        Console.WriteLine("mode: " & mode.ToString())
        ' Board id and hardware info are read only in OS mode, so a device in its loader or in an
        ' unknown mode goes straight to the firmware list.
        If mode = IHardwareMfg.Bootmode.OS Then
            Dim board As String = hw.getBoardId()
            Dim info As Hardwareinfo = web.getHardwareInfo(board)
            Console.WriteLine("board id: " & board)
            Console.WriteLine("hardware: " & info.name & ", supported: " & info.supported & ", OS version: " & info.osversion.Trim())
        End If
        Console.WriteLine("firmware of " & args(0) & ":")
        ' True adds nightly builds to the released images for that family.
        For Each f In web.getFirmwareListforFamily("ubnt", args(0), True)
            Console.WriteLine("  " & f)
        Next
    End Sub

End Module
