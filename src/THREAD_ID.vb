''' <summary>
''' Implicit values start at 0, so each is its thread number minus one.
''' </summary>
Public Enum THREAD_ID As Integer
    '  Enumerator id of threads
    THREAD_ID_WATCHDOG      '  Thread Nr. 1; time generation for all other threads
    THREAD_ID_CONNECTIONS   '  Thread Nr. 2; Check for incoming tcp/ip connections
    THREAD_ID_SYSTEMTIME    '  Thread Nr. 3; handling of special events, timing triggering of events
End Enum
