' Holds JSON punctuation as character constants: braces for objects, brackets for arrays, quote
' for strings, comma between elements, colon inside pairs.
Namespace JSON
  Public NotInheritable Class JsonTokens

     Public Const STARTOBJECTLITERALCHARACTER As Char = "{"c
     Public Const ENDOBJLITERALCHARACTER As Char = "}"c

     Public Const STARTARRAYCHARACTER As Char = "["c
     Public Const ENDARRAYCHARACTER As Char = "]"c

     Public Const STRDELIMITER As Char = ControlChars.Quote
     Public Const ELEMENTSEPARATOR As Char = ","c
     Public Const PAIRSEPARATOR As Char = ":"c

  End Class


End Namespace
