''' <summary>
''' Status codes where NO_ERROR, listed first, equals zero, the default.
''' </summary>
Public Enum PCIFCOMM_ERROR
    NO_ERROR
    PACKET_FAILURE
    UNKNOWN_PROTOCOL_TYPE
End Enum
