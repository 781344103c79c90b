''' <summary>
''' Talks to a device in two ways: it runs one shell command over SSH and returns the output, or it
''' reads firmware_version from the sysinfo.json served on port 8080. Any SSH failure, and a failed
''' web request, come back as an empty string.
''' </summary>
Public Class HardwareComm

    Public Shared Function sendSSHCmd(ip As String, port As Integer, user As String, password As String, cmd As String) As String
        Try
            Using ssh As New Renci.SshNet.SshClient(ip, port, user, password)
                ' The five-second limit bounds connecting, so a dead host fails quickly into the
                ' empty result.
                ssh.ConnectionInfo.Timeout = TimeSpan.FromSeconds(5)
                ssh.Connect()
                Return ssh.RunCommand(cmd).Result
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function getTORBETORVersion(host As String) As String
        Using web As New System.Net.WebClient
            Try
                Dim info As String = web.DownloadString("http://" & host & ":8080/cgi-bin/sysinfo.json")
                Return CType(Newtonsoft.Json.Linq.JObject.Parse(info).SelectToken("firmware_version"), String)
            Catch ex As Net.WebException
                Return ""
            End Try
        End Using
    End Function

End Class
