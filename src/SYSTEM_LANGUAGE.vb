''' <summary>
''' Numbering starts at 1, so the default value 0 names no language.
''' </summary>
Public Enum SYSTEM_LANGUAGE As Integer
    '  enum. of system languages
    ENGLISH = 1
    GERMAN = 2
    FRENCH = 3
    ITALIAN = 4
    ROMANIAN = 5
    SPANISH = 6
    DANISH = 7
    PORTUGUES = 8
    SWEDISH = 9
    NORWEGIAN = 10
    DUTCH = 11
    CROATIAN = 12   ' new language
    HUNGARIAN = 13  ' new language
End Enum
