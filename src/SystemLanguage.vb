' Declares a numbered set of languages for other code to choose from.
Imports System.Windows
Imports Microsoft.Win32

#Region " Language engine enums"
''' <summary>
''' Values start at 1, so a variable left at its default holds 0, which matches no named language.
''' </summary>
Public Enum SystemLanguage
    English = 1
    German = 2
    French = 3
    Italian = 4
    Romanian = 5
    Spanish = 6
    Danish = 7
    Portugues = 8
    Swedish = 9
    Norwegian = 10
    Dutch = 11
    Croatian = 12
    Hungarian = 13
End Enum
#End Region
