' Byte-sized states a proxy reports. They cover switching online and offline, the connection life
' cycle, login and logout, the client ID exchange, registration, reconnection and timeout. They
' also name kinds of received traffic: bytes, RPC, CPU access lists, CPU connect results, and
' loader, CPU and terminal data. The wrapper switches on UserCpuAcceess_Received and
' CpuConnected_Successful to reshape RPC results.
Namespace RemoteAccess.Enums
    Public Enum ProxyState As Byte
        Offline = 0
        Online = 1
        SetOffline = 2
        SetOnline = 3
        Connected = 4
        Connecting = 5
        Disconnected = 6
        Disconnecting = 7
        Login_Send = 8
        Login_Successful = 9
        Login_Failed = 10
        Closed = 11
        [Error] = 12
        ClientId_Received = 13
        ClientId_Confirmed = 14
        InValid_SecurityToken = 15
        ClosedByRemote = 16
        TryReconnect = 17
        ConnectionTimeout = 18
        Registered = 19
        AlreadyRegisterd = 20
        Bytes_Received = 21
        Rpc_Received = 22
        ConnectionChanged = 23
        Logout_Successful = 24
        LogoutByRemote_Successful = 25
        Debug = 26
        UserCpuAcceess_Received = 27
        CpuConnected_Send = 28
        CpuConnected_Successful = 29
        CpuConnected_Failed = 30
        LoaderData_Received = 31
        CpuData_Received = 32
        TerminalData_Received = 33
    End Enum
End Namespace
