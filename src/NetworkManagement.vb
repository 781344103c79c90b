''' <summary>
''' Local network helpers: an ICMP reachability check, a TCP port probe, and switching a network
''' card to DHCP by running netsh. The ping and the probe give up after one second and report an
''' unreachable host as False.
''' </summary>
Public Class NetworkManagement

    Public Shared Function IsAlive(host As String) As Boolean
        Using p As New System.Net.NetworkInformation.Ping
            Try
                Return p.Send(host, 1000).Status = System.Net.NetworkInformation.IPStatus.Success
            Catch ex As System.Net.NetworkInformation.PingException
                Return False
            End Try
        End Using
    End Function

    Public Shared Function ProbePort(host As String, port As Integer) As Boolean
        Using client As New System.Net.Sockets.TcpClient
            Try
                ' Wait returns False if the connection is still pending after a second, and a
                ' refused connection surfaces as AggregateException, which also yields False.
                Return client.ConnectAsync(host, port).Wait(1000)
            Catch ex As AggregateException
                Return False
            End Try
        End Using
    End Function

    Public Shared Function SetDHCP(nic As System.Net.NetworkInformation.NetworkInterface) As Boolean
        Try
            Using p As Process = Process.Start("netsh", "interface ip set address name=""" & nic.Name & """ source=dhcp")
                p.WaitForExit()
                ' Only a netsh exit code of 0 counts as success.
                Return p.ExitCode = 0
            End Using
        Catch ex As System.ComponentModel.Win32Exception
            Return False
        End Try
    End Function

End Class
