''' <summary>
''' &amp;HE1 is 225, the same code as PCIF_CMD.UPGRADE_CONNECTION_TYPE; both must stay equal.
''' </summary>
Public Enum PROTOCOL_CMD As Byte
    ' Enumerator for prot_v2 device configuration
    UPGRADE_CONNECTION_TYPE = &HE1
End Enum
