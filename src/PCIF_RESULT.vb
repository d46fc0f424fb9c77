''' <summary>
''' Value 1 is unused, and the default 0 reads as RESPONSE_OK.
''' </summary>
Public Enum PCIF_RESULT As Integer
    '  list of all results of the pc interface protocol
    RESPONSE_OK = 0
    RESPONSE_FAILED = 2
End Enum
