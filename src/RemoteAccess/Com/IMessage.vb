' Shape of a message: an ID, a security stamp, a data type label and a raw byte payload.
Namespace RemoteAccess.Com
    Public Interface IMessage
        Property Id As String
        Property SecurityStamp As String
        Property Payload As Byte()
        Property DataType As String
    End Interface
End Namespace
