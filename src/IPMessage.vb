Imports System.Text

''' <summary>
''' One message of a session, to send or received. It keeps a copy of the values of the params it
''' was created with, so the params object can be reused. CreateFrame builds the bytes on the wire
''' for the message's protocol type; a CUSTOM protocol derives from this class and overrides
''' BytesReceived, CreateFrame, Length and DataLog.
''' </summary>
Public Class IPMessage
    Implements IIPProtocol

    Private myData As Byte() = New Byte() {}
    Private myFrame As Byte() = New Byte() {}
    Private myStatusCode As IIPProtocol.IPPROTOCOL_STATUS_CODE = IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_OK
    Private myErrorMsg As String = ""
    Private myProtocolType As PROTOCOL_TYPE
    Private ReadOnly mySetProtocolType As PROTOCOL_TYPE
    Private ReadOnly myIsByteArray As Boolean
    Private ReadOnly myDelayTics As Integer
    Private ReadOnly myIsUsingAltKey As Boolean
    Private mySession As IPSession
    Private myMessageDelegate As IPMessageDelegate

    Public Sub New(ByVal params As IPMessageParams)
        ' A protocol type given for this message (SetProtocolType) is the one it is framed in.
        If params.SetProtocolType <> PROTOCOL_TYPE.UNDEFINED Then
            myProtocolType = params.SetProtocolType
        Else
            myProtocolType = params.ProtocolType
        End If
        mySetProtocolType = params.SetProtocolType
        myIsByteArray = params.IsByteArray
        myDelayTics = params.DelayTics
        myIsUsingAltKey = params.IsUsingAltKey
        mySession = params.Session
        myMessageDelegate = params.MessageDelegate
    End Sub

#Region "Data"
    Public Sub AddBytes(ByVal bytes As Byte())
        If IsNothing(bytes) OrElse bytes.Length = 0 Then Return
        Dim oldLength As Integer = myData.Length
        ReDim Preserve myData(oldLength + bytes.Length - 1)
        Array.Copy(bytes, 0, myData, oldLength, bytes.Length)
    End Sub

    Public Sub AddString(ByVal value As String)
        If String.IsNullOrEmpty(value) Then Return
        AddBytes(Encoding.Default.GetBytes(value))
    End Sub

    Public ReadOnly Property DataBytes() As Byte()
        Get
            Return myData
        End Get
    End Property

    Public ReadOnly Property DataString() As String
        Get
            Return Encoding.Default.GetString(myData)
        End Get
    End Property
#End Region

#Region "Properties"
    Public Property Session() As IPSession
        Get
            Return mySession
        End Get
        Set(ByVal value As IPSession)
            mySession = value
        End Set
    End Property

    ''' <summary>ID of the message's session, or -1 without a session.</summary>
    Public ReadOnly Property ConnectionID() As Integer
        Get
            If IsNothing(mySession) Then Return -1
            Return mySession.ID
        End Get
    End Property

    Public Property MessageDelegate() As IPMessageDelegate
        Get
            Return myMessageDelegate
        End Get
        Set(ByVal value As IPMessageDelegate)
            myMessageDelegate = value
        End Set
    End Property

    Public ReadOnly Property Protocoltype() As PROTOCOL_TYPE
        Get
            Return myProtocolType
        End Get
    End Property

    ''' <summary>Protocol type the session switches to once this message is sent; UNDEFINED keeps it.</summary>
    Public ReadOnly Property SetProtocolType() As PROTOCOL_TYPE
        Get
            Return mySetProtocolType
        End Get
    End Property

    Public ReadOnly Property IsByteArray() As Boolean
        Get
            Return myIsByteArray
        End Get
    End Property

    Public ReadOnly Property DelayTics() As Integer
        Get
            Return myDelayTics
        End Get
    End Property

    Public Property StatusCode() As IIPProtocol.IPPROTOCOL_STATUS_CODE
        Get
            Return myStatusCode
        End Get
        Set(ByVal value As IIPProtocol.IPPROTOCOL_STATUS_CODE)
            myStatusCode = value
        End Set
    End Property

    Public Property ErrorMsg() As String
        Get
            Return myErrorMsg
        End Get
        Set(ByVal value As String)
            myErrorMsg = value
        End Set
    End Property

    ''' <summary>The bytes on the wire, as CreateFrame built them.</summary>
    Public Property Frame() As Byte()
        Get
            Return myFrame
        End Get
        Set(ByVal value As Byte())
            myFrame = value
        End Set
    End Property
#End Region

#Region "IIPProtocol"
    ''' <summary>
    ''' Only a CUSTOM protocol reads frames through this; the plain message has no protocol of its own.
    ''' </summary>
    Public Overridable Function BytesReceived(ByVal bytes As Byte(), ByVal params As IPMessageParams) As IPMessage Implements IIPProtocol.BytesReceived
        Dim message As New IPMessage(params)
        message.StatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.PROTOCOL_MISSING
        message.ErrorMsg = "No protocol for received data"
        Return message
    End Function

    ''' <summary>
    ''' Builds Frame from the data for the message's protocol type and sets StatusCode and ErrorMsg:
    ''' RAW the data as is; RAW_FRAME [02][data][03]; V1 [02][Blowfish, hex][03];
    ''' V2 [02][4 bytes big-endian: 4 + cipher length][Blowfish];
    ''' V3 [02][4 bytes big-endian: data length][counter sent][counter received][data][CRC16 hi][lo][03].
    ''' </summary>
    Public Overridable Sub CreateFrame() Implements IIPProtocol.CreateFrame
        Dim cipher As Byte()
        myStatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_OK
        myErrorMsg = ""
        Try
            Select Case myProtocolType
                Case PROTOCOL_TYPE.RAW
                    myFrame = CType(myData.Clone(), Byte())

                Case PROTOCOL_TYPE.RAW_FRAME
                    myFrame = EnclosedFrame(myData)

                Case PROTOCOL_TYPE.V1, PROTOCOL_TYPE.V2
                    cipher = IPBlowfish.EncryptBytes(myData, myIsUsingAltKey, myProtocolType = PROTOCOL_TYPE.V1)
                    If cipher.Length = 0 Then
                        SetFrameError(IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_CREATE_ERROR, "Blowfish encryption failed")
                        Return
                    End If
                    If myProtocolType = PROTOCOL_TYPE.V1 Then
                        myFrame = EnclosedFrame(cipher)
                    Else
                        ReDim myFrame(cipher.Length + 4)
                        myFrame(0) = 2
                        PutLength(myFrame, 1, cipher.Length + 4)
                        Array.Copy(cipher, 0, myFrame, 5, cipher.Length)
                    End If

                Case PROTOCOL_TYPE.V3
                    If IsNothing(mySession) Then
                        SetFrameError(IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_MISSING, "V3 frame without session")
                        Return
                    End If
                    Dim dataLength As Integer = myData.Length
                    Dim crc As Integer = mySession.CRC16(myData)
                    ReDim myFrame(dataLength + 9)
                    myFrame(0) = 2
                    PutLength(myFrame, 1, dataLength)
                    myFrame(5) = mySession.CounterSender
                    myFrame(6) = mySession.CounterReceiver
                    Array.Copy(myData, 0, myFrame, 7, dataLength)
                    myFrame(7 + dataLength) = CByte((crc >> 8) And &HFF)
                    myFrame(8 + dataLength) = CByte(crc And &HFF)
                    myFrame(9 + dataLength) = 3

                Case Else
                    SetFrameError(IIPProtocol.IPPROTOCOL_STATUS_CODE.PROTOCOL_MISSING, "No frame for protocol type " & CInt(myProtocolType))
            End Select
        Catch ex As Exception
            SetFrameError(IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_CREATE_ERROR, "CreateFrame:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>Number of data bytes the frame is built from.</summary>
    Public Overridable Function Length() As Integer Implements IIPProtocol.Length
        Return myData.Length
    End Function

    Public Overridable Function DataLog(ByVal length As Integer) As String Implements IIPProtocol.DataLog
        Return ByteLog(myData, True, length)
    End Function
#End Region

    Private Sub SetFrameError(ByVal statusCode As IIPProtocol.IPPROTOCOL_STATUS_CODE, ByVal errorMsg As String)
        myFrame = New Byte() {}
        myStatusCode = statusCode
        myErrorMsg = errorMsg
    End Sub

    ''' <summary>[02][payload][03]</summary>
    Private Shared Function EnclosedFrame(ByVal payload As Byte()) As Byte()
        Dim frame(payload.Length + 1) As Byte
        frame(0) = 2
        Array.Copy(payload, 0, frame, 1, payload.Length)
        frame(payload.Length + 1) = 3
        Return frame
    End Function

    Private Shared Sub PutLength(ByVal frame As Byte(), ByVal offset As Integer, ByVal value As Integer)
        frame(offset) = CByte((value >> 24) And &HFF)
        frame(offset + 1) = CByte((value >> 16) And &HFF)
        frame(offset + 2) = CByte((value >> 8) And &HFF)
        frame(offset + 3) = CByte(value And &HFF)
    End Sub

    ''' <summary>
    ''' Text of at most max bytes for the log: hexadecimal pairs when asHex is True, else the
    ''' characters with control characters as [nn]. "..." marks a cut.
    ''' </summary>
    Public Shared Function ByteLog(ByVal bytes As Byte(), ByVal asHex As Boolean, ByVal max As Integer) As String
        If IsNothing(bytes) Then Return ""
        Dim count As Integer = Math.Min(bytes.Length, Math.Max(max, 0))
        Dim text As New StringBuilder
        For i As Integer = 0 To count - 1
            If asHex Then
                If i > 0 Then text.Append(" "c)
                text.Append(General.myHex(bytes(i)))
            ElseIf bytes(i) < 32 Then
                text.Append("[" & General.myHex(bytes(i)) & "]")
            Else
                text.Append(Encoding.Default.GetString(bytes, i, 1))
            End If
        Next
        If count < bytes.Length Then text.Append("...")
        Return text.ToString
    End Function

End Class

''' <summary>
''' Values a new IPMessage copies. The receive loop reuses one object for several messages.
''' </summary>
Public Class IPMessageParams
    Private myProtocolType As PROTOCOL_TYPE
    Private mySetProtocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED
    Private myIsByteArray As Boolean
    Private myRandomDataTicks As Integer
    Private myDelayTics As Integer
    Private myIsUsingAltKey As Boolean
    Private mySession As IPSession
    Private myMessageDelegate As IPMessageDelegate

    Public Sub New(ByVal protocolType As PROTOCOL_TYPE, ByVal isByteArray As Boolean, ByVal randomDataTicks As Integer)
        myProtocolType = protocolType
        myIsByteArray = isByteArray
        myRandomDataTicks = randomDataTicks
    End Sub

    Public Property ProtocolType() As PROTOCOL_TYPE
        Get
            Return myProtocolType
        End Get
        Set(ByVal value As PROTOCOL_TYPE)
            myProtocolType = value
        End Set
    End Property

    ''' <summary>Protocol type of the message and of the session after it; UNDEFINED by default.</summary>
    Public Property SetProtocolType() As PROTOCOL_TYPE
        Get
            Return mySetProtocolType
        End Get
        Set(ByVal value As PROTOCOL_TYPE)
            mySetProtocolType = value
        End Set
    End Property

    Public Property IsByteArray() As Boolean
        Get
            Return myIsByteArray
        End Get
        Set(ByVal value As Boolean)
            myIsByteArray = value
        End Set
    End Property

    Public Property RandomDataTicks() As Integer
        Get
            Return myRandomDataTicks
        End Get
        Set(ByVal value As Integer)
            myRandomDataTicks = value
        End Set
    End Property

    Public Property DelayTics() As Integer
        Get
            Return myDelayTics
        End Get
        Set(ByVal value As Integer)
            myDelayTics = value
        End Set
    End Property

    Public Property IsUsingAltKey() As Boolean
        Get
            Return myIsUsingAltKey
        End Get
        Set(ByVal value As Boolean)
            myIsUsingAltKey = value
        End Set
    End Property

    Public Property Session() As IPSession
        Get
            Return mySession
        End Get
        Set(ByVal value As IPSession)
            mySession = value
        End Set
    End Property

    Public Property MessageDelegate() As IPMessageDelegate
        Get
            Return myMessageDelegate
        End Get
        Set(ByVal value As IPMessageDelegate)
            myMessageDelegate = value
        End Set
    End Property
End Class
