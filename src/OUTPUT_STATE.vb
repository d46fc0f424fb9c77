''' <summary>
''' Implicit values 0 to 2, then 9 for unknown; 3 to 8 are unused.
''' </summary>
Public Enum OUTPUT_STATE As Byte
    ' Enumerator for output state
    STATE_OFF
    STATE_ON
    STATE_BLINK
    STATE_UNKNOWN = 9
End Enum
