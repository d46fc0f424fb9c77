' Flag values naming message origins and targets. Each value is its own bit, so values combine
' with Or; for example, LorvitorCpu Or LorvitorTerminal equals 24.
Namespace RemoteAccess.Enums
    <Flags()> _
    Public Enum OriginTarget As Byte
        RemoteAccessServer = 1
        RemoteAccessProxyCpu = 2
        LorvitorLoader = 4
        LorvitorCpu = 8
        LorvitorTerminal = 16
        RemoteAccessProxyLorvitorConfig = 32
    End Enum
End Namespace
