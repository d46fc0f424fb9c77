' Callback that gets a field name and a ByRef value it may replace, and returns a Boolean.
Namespace JSON
    Public Delegate Function PreFieldSerializingDelegate(ByVal name As String, ByRef value As Object) As Boolean
End Namespace
