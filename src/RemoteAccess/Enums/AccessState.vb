' Byte-sized access modes: none, always active, active for maintenance, or manually active.
Namespace RemoteAccess.Enums
    Public Enum AccessState As Byte
        None = 0
        AlwaysActive = 1
        MaintenanceActive = 2
        ManualActive = 3
    End Enum
End Namespace
