' Copies list items into an array whose element type is chosen at run time, such as an Int32() of
' the same length; one overload block-copies and the other sets items one by one.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Namespace JSON.Extenstions
Module ListMethods
    Friend Function ToArray(ByVal container As List(Of Object), ByVal itemType As Type) As Array
        Dim result As Array = Array.CreateInstance(itemType, container.Count)
        Array.Copy(container.ToArray(), 0, result, 0, container.Count)
        Return result
    End Function
    Friend Function ToArray(ByVal container As IList, ByVal itemType As Type) As Array
        Dim result As Array = Array.CreateInstance(itemType, container.Count)
        For i As Integer = 0 To container.Count - 1
            ' SetValue throws if an item cannot be stored as itemType.
            result.SetValue(container(i), i)
        Next
        Return result
    End Function
End Module
End Namespace
