''' <summary>
''' Implicit values 0 to 3 follow declaration order; inserting a state shifts the later ones.
''' </summary>
Public Enum THREAD_STATE As Integer
    '  Enumerator for thread states
    THREAD_STARTING         '  thread is starting
    THREAD_STARTED          '  thread is running
    THREAD_ENDING           '  thread is ending
    THREAD_ENDED            '  thread has ended
End Enum
