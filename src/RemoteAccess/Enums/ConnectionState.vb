' Byte-sized connection outcome: connected, disconnected, error or timeout.
Namespace RemoteAccess.Enums
    Public Enum ConnectionState As Byte
        Connected = 0
        Disconnected = 1
        [Error] = 2
        Timeout = 3
    End Enum
End Namespace
