''' <summary>
''' Holds what is known of one board. The name and support flag are public fields, while the board
''' id and OS version are read-only properties. Those two are set only through their setter methods
''' and stay empty until set.
''' </summary>
Public Class Hardwareinfo
    Public name As String
    Public supported As String

    Private _boardid As String = ""
    Private _osversion As String = ""

    Public ReadOnly Property boardid As String
        Get
            Return _boardid
        End Get
    End Property

    Public ReadOnly Property osversion As String
        Get
            Return _osversion
        End Get
    End Property

    Public Sub SetBoardId(boardid As String)
        _boardid = boardid
    End Sub

    Public Sub SetOSVersion(osversion As String)
        _osversion = osversion
    End Sub

End Class
