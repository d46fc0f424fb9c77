Imports System.Net
Imports System.Net.Sockets

''' <summary>Ports of this machine for the network tests.</summary>
Friend Module Loopback
    ''' <summary>A port on 127.0.0.1 that nothing listens on right now.</summary>
    Friend Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function
End Module
