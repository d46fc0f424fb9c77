' Error codes for RPC replies, grouped in blocks of one hundred. Parse errors sit near -32700,
' invalid request and method errors near -32600, and application errors such as unauthorized or
' registration failed near -32500. Single generic codes cover system, transport and custom server
' errors.
Namespace RemoteAccess.Rpc
    Public Enum RpcErrorCode As Integer
        ParseError_NotWellFormed = -32700
        ParseError_UnsupportedEncoding = -32701
        ParseError_InvalidCharacterForEncoding = -32702
        ServerError_InvalidRpcRequest = -32600
        ServerError_RequestedMethodNotFound = -32601
        ServerError_InvalidMethodParameter = -32602
        ServerError_InternalRpcError = -32603
        ApplicationError_UnexpectedError = -32500
        ApplicationError_Unauthorized = -32501
        ApplicationError_Forbidden = -32502
        ApplicationError_ConnectionFailed = -32503
        ApplicationError_RegistrationFailed = -32504
        SystemError_UnexpectedError = -32400
        TransportError_UnexpectedError = -32300
        CustomServerError_UnexpectedError = -32200
    End Enum
End Namespace
