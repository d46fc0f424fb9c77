''' <summary>
''' Protocol type and security level codes, each with -1 as UNDEFINED and all other values set
''' explicitly.
''' </summary>
Public Enum PROTOCOL_TYPE As Integer
    ' Enumerator for Protocol Type
    UNDEFINED = -1
    V1 = 0
    V2 = 1
    V3 = 2
    RAW = 99
    RAW_FRAME = 100
    CUSTOM = 101


End Enum

''' <summary>
''' Levels rise from plaintext to dynamic-key authentication.
''' </summary>
Public Enum SECURITY_LEVEL As Integer
    ' Enumerator for Security Level
    UNDEFINED = -1
    LEVEL0_UNENCRYPTED_PLAINTEXT = 0
    LEVEL1_UNENCRYPTED_NO_PLAINTEXT = 1
    LEVEL2_STATIC_KEY_USERCODE = 2
    LEVEL3_DYNAMIC_KEY_USERCODE = 3
    LEVEL4_DYNAMIC_KEY_AUTHENTICATION = 4
End Enum
