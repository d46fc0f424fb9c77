''' <summary>
''' PMX device command codes, implicitly numbered from zero; inserting a member shifts all later
''' values.
''' </summary>
Public Enum PMX_CMD As Byte
    ' Enumerator for pmx device configuration
    GET_CONFIGURATION
    GET_STATISTIC
    CHANGE_ACCESSPOINT
    NEIGHBOUR_SCAN
    GET_GW_INFO
    SET_TX_POWER
    SET_SF
    GET_SENSOR_VALUES
    START_PAGER
    GET_SAVED_SENSOR_VALUES
    RESET_RADIO
    RESET_SENSOR
    READ_MESSAGE_LOG
End Enum
