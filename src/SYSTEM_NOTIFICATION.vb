''' <summary>
''' Int16 system notification codes; its one member is explicitly 1.
''' </summary>
Public Enum SYSTEM_NOTIFICATION As Int16
    NOTIFICATION_DEBUG_OPTIONS_CHANGED = 1
End Enum
