''' <summary>
''' Contract that a device vendor class fills in: the login and address used to reach the device,
''' queries for its board id and OS version, and probes that sort the device's current state into a
''' Bootmode value.
''' </summary>
Public Interface IHardwareMfg

    Enum Bootmode
        OS
        LOADER
        REBOOTING
        TORBETOR
        UNKNOWN
    End Enum

    ReadOnly Property user As String
    ReadOnly Property password As String
    ReadOnly Property ip As String
    ReadOnly Property port As Integer

    Function getBoardId() As String
    Function getOSVersion() As String
    Function inStandardOSMode() As Boolean
    Function inLoaderMode() As Boolean
    Function inTORBETORMode() As Boolean
    Function getMode(ByRef nic As System.Net.NetworkInformation.NetworkInterface, Optional includeTORBETOR As Boolean = False) As Bootmode

End Interface
