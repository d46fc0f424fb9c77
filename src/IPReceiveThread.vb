Option Explicit On
Option Strict On
Imports System
Imports System.Threading
Imports System.Net.Sockets
''' <summary>
''' Receives bytes from a session's plain or TLS socket through a chain of asynchronous reads,
''' reassembles them into frames according to the session's protocol type, and hands each complete
''' message to the connection delegate on the thread pool. Receive posts the first read, and
''' Read_Callback parses the data through ProcessData and then posts the next read. The chain ends
''' when the peer closes, an error occurs or a stop is requested. Parsed messages pass through a
''' queue that delivers one message at a time and moves on only when DidProcessReceivedData is
''' called back through the IPMessageDelegate interface.
''' </summary>
Public Class IPReceiveThread
    Inherits IPBaseClass

    Implements IPMessageDelegate

#Region "private class"
    ''' <summary>
    ''' Carries the receive buffer and the socket in use from SetupReceive to Read_Callback as the
    ''' async state. One instance is created per Receive call and reused for every later read.
    ''' </summary>
    Private Class StateObject

        Const BUFFER_SIZE As Integer = 16 * 1024
        ''' <summary>
        ''' VB array bounds are upper bounds, so this buffer holds BUFFER_SIZE + 1 = 16385 bytes,
        ''' and each BeginReceive asks for up to that many.
        ''' </summary>
        Public ReadOnly Buffer(BUFFER_SIZE) As Byte
        ''' <summary>
        ''' SetupReceive sets either Socket or TLSSocket. Read_Callback checks TLSSocket first to
        ''' decide which one gets the EndReceive call.
        ''' </summary>
        Public Socket As Socket
        Public TLSSocket As Rebex.Net.TlsSocket
    End Class
#End Region
#Region "private varaiables"
    ''' <summary>
    ''' Set by ThreadEnd. Once it is true, a pending Read_Callback returns without ending the read
    ''' or posting another, which ends the receive chain.
    ''' </summary>
    Private myShouldStop As Boolean
    Private ReadOnly myIPConnectionDelegate As IPConnectionDelegate
    Private Const BUF_SIZE As Integer = 16 * 1024
    Private ReadOnly mySession As IPSession
    ''' <summary>
    ''' Holds bytes that have been received but not yet consumed as frames, carried over between
    ''' reads. An upper bound of -1 makes it an empty array rather than Nothing, so Length starts at
    ''' 0.
    ''' </summary>
    Private myReceiveBuffer(-1) As Byte

    Private myThreadState As THREAD_STATE
    Private myCount As Integer
    ''' <summary>
    ''' Holds back V3 message delivery in ProcessData while the session is not yet connected.
    ''' ConnectionEstablished and RequestStop set it to release the waiting callback thread.
    ''' </summary>
    Private ReadOnly myAutoResetEvent As New AutoResetEvent(False)

    ''' <summary>
    ''' One-based VB Collection used as a first-in first-out queue of parsed IPMessage objects.
    ''' Every access happens under SyncLock on this object.
    ''' </summary>
    Private ReadOnly myReceivedData As New Collection
    ''' <summary>
    ''' True from the moment the head of the queue is dispatched until DidProcessReceivedData
    ''' reports it done. It keeps PushReceivedData from dispatching a second message at the same
    ''' time.
    ''' </summary>
    Private myReceivedDataInProcess As Boolean
    ''' <summary>
    ''' Used only for PROTOCOL_TYPE.CUSTOM, where it parses the whole buffer. It can stay Nothing
    ''' for the built-in protocols.
    ''' </summary>
    Private ReadOnly myCustomProtocol As IIPProtocol
#End Region


    ''' <summary>
    ''' Empties the queue and sets the state to THREAD_STARTING. SendNextItem dispatches nothing
    ''' until Receive moves the state to THREAD_STARTED.
    ''' </summary>
    Public Sub New(ipConnectionDelegate As IPConnectionDelegate, session As IPSession, receiveBytesAsArray As Boolean, Optional customProtocol As IIPProtocol = Nothing)

        myIPConnectionDelegate = ipConnectionDelegate
        mySession = session
        myCustomProtocol = customProtocol

        myReceivedData.Clear()
        myReceivedDataInProcess = False
        myThreadState = THREAD_STATE.THREAD_STARTING
    End Sub
    ''' <summary>
    ''' Writable from outside. The value it holds controls dispatch in SendNextItem and whether
    ''' RequestStop acts.
    ''' </summary>
    Public Property ThreadState As THREAD_STATE
        Get
            Return myThreadState
        End Get
        Set(value As THREAD_STATE)
            myThreadState = value
        End Set
    End Property
    ''' <summary>
    ''' Posts one asynchronous read on the session's connection, with Read_Callback as the
    ''' completion. When the session has a secure stream, only its TLS socket is considered and the
    ''' plain socket is ignored. If the chosen socket is missing or disconnected, no read is posted
    ''' and nothing else happens. Any exception while posting ends the thread and closes the session
    ''' through ThreadEnd.
    ''' </summary>
    Private Sub SetupReceive(so As StateObject)
        Try
            If Not IsNothing(mySession.SecureStream) Then
                If Not IsNothing(mySession.SecureStream.Socket) Then

                    If mySession.SecureStream.Socket.Connected Then
                        so.TLSSocket = mySession.SecureStream.Socket
                        If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "Begin Receive")
                        End If
                        so.TLSSocket.BeginReceive(so.Buffer, 0, so.Buffer.Length, SocketFlags.None, AddressOf Read_Callback, so)

                    End If
                    Return
                End If
            Else
                If Not IsNothing(mySession.Socket) Then
                    If mySession.Socket.Connected Then
                        so.Socket = mySession.Socket
                        If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "Begin Receive")
                        End If
                        so.Socket.BeginReceive(so.Buffer, 0, so.Buffer.Length, SocketFlags.None, AddressOf Read_Callback, so)

                    End If
                End If
            End If
        Catch ex As Exception
            ThreadEnd()
        End Try
    End Sub
#Region "public dll functions"
    ''' <summary>
    ''' Entry point that takes an Object so it fits a WaitCallback signature; the state argument is
    ''' not used. It marks the thread started, posts the first read and returns at once, so all
    ''' further receiving runs on the callbacks.
    ''' </summary>
    Public Sub Receive(state As Object)
        Try

            ' Must happen before any message is parsed, because SendNextItem dispatches only in
            ' THREAD_STARTED.
            myThreadState = THREAD_STATE.THREAD_STARTED

            If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
                myIPConnectionDelegate.EventLogMessage(mySession.ID, "Thread started: Receive")
            End If
            Dim receiveState As New StateObject
            SetupReceive(receiveState)
            Return
        Catch ex As Exception
            myIPConnectionDelegate.EventExceptionError(mySession.ID, "Receive Thread Exeption:" + ex.ToString())
            myThreadState = THREAD_STATE.THREAD_ENDED
        Finally

        End Try
    End Sub

#End Region


    'check if there is another packet available
    Private Function RemoveBytesUntilNewPackage(removeBytes As Integer) As Boolean
        ' Drops consumed bytes from the front of myReceiveBuffer and returns True if any bytes
        ' remain. A positive count removes exactly that many bytes: 20 buffered bytes with
        ' removeBytes 14 leave the last 6 at index 0. Zero or a negative count resynchronizes
        ' instead: the first byte is overwritten so IndexOf cannot match at 0, then everything
        ' before the next frame start character is dropped. If no start character is found, the
        ' whole buffer is dropped.
        Try
            If removeBytes <= 0 Then
                If myReceiveBuffer.Length > 0 Then
                    ' Without this, a buffer that already starts with the start character would
                    ' match at index 0 and nothing would be removed, so ProcessData would loop on
                    ' the same bytes.
                    myReceiveBuffer(0) = 0 'destroy first byte
                End If
                removeBytes = Array.IndexOf(myReceiveBuffer, mySession.ProtocolFrameStartChr)
            End If
            If removeBytes >= 0 Then
                Dim newLen As Integer = myReceiveBuffer.Length - removeBytes
                'keep the remaining part of the buffer
                Try
                    Array.Copy(myReceiveBuffer, removeBytes, myReceiveBuffer, 0, newLen)
                    ' ReDim Preserve keeps the first newLen bytes, which the copy has just filled
                    ' with the remainder. A newLen of 0 gives upper bound -1, an empty array.
                    ReDim Preserve myReceiveBuffer(newLen - 1)
                Catch ex As Exception
                    myIPConnectionDelegate.EventExceptionError(mySession.ID, "Ex remove Bytes " + ex.ToString())
                End Try
            Else
                'no beginning of next frame found - delete everything
                ReDim myReceiveBuffer(-1)
            End If
        Catch ex As Exception
            myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception while removing packet:" + ex.ToString())
        Finally

        End Try
        ' True only means bytes remain, not that they form a whole frame. ProcessData loops again
        ' and stops once a pass consumes nothing.
        Return myReceiveBuffer.Length > 0
    End Function
    ''' <summary>
    ''' Completion handler for each posted read, using the socket saved in the state object. Zero
    ''' bytes, a failed EndReceive or a disconnected socket count as a remote close. Otherwise the
    ''' bytes go to ProcessData and the next read is posted with the same state object. Only this
    ''' path posts further reads, so returning early on myShouldStop, or while the session is
    ''' closing, stops receiving.
    ''' </summary>
    Private Sub Read_Callback(ByVal ar As IAsyncResult)
        Try
            Dim receiveState As StateObject = CType(ar.AsyncState, StateObject)
            Dim bytesReceived As Integer
            If myShouldStop Then Return
            If Not IsNothing(receiveState.TLSSocket) Then
                If receiveState.TLSSocket.Connected Then
                    Try
                        ' An exception here is swallowed and leaves bytesReceived at 0, which the
                        ' check below handles as a closed connection.
                        bytesReceived = receiveState.TLSSocket.EndReceive(ar)
                    Catch ex As Exception
                    End Try

                End If
            Else
                If Not IsNothing(receiveState.Socket) Then
                    If receiveState.Socket.Connected Then
                        Try
                            bytesReceived = receiveState.Socket.EndReceive(ar)
                        Catch ex As Exception
                        End Try

                    End If
                End If
            End If
            ' The close is reported only when the session is not already closing by itself.
            ' ThreadEnd runs either way and closes the session if needed.
            If bytesReceived <= 0 Then
                'connection closed
                If Not mySession.IsClosing Then

                    myIPConnectionDelegate.EventCommunicationError(mySession.ID, COMMUNICATION_ERROR.CONNECTION_CLOSED_BY_REMOTE)
                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "Remote closed connection")
                End If
                ThreadEnd()
                Return
            End If

            If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                myIPConnectionDelegate.EventLogMessage(mySession.ID, "Received Bytes:" + CStr(bytesReceived))
            End If
            ' The received-message counter is kept only while debugging is on, and it wraps from
            ' 999999 back to 0.
            If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
                myCount = mySession.MessagesReceived + 1
                If myCount > 999999 Then
                    myCount = 0
                End If
                mySession.MessagesReceived = myCount
            End If
            ' While the session is closing, the received bytes are dropped and no new read is
            ' posted, so the chain ends here without calling ThreadEnd.
            If Not mySession.IsClosing Then


                If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                    myIPConnectionDelegate.EventBytesReceived(mySession.ID, bytesReceived)
                End If
                ' Stamps the session with the delegate's current time in ticks on every non-empty
                ' read.
                mySession.TimeStampLastResponse = myIPConnectionDelegate.IPSystemTime.Ticks

                ' Parsing finishes before the next read is posted, so this call path never runs
                ' ProcessData twice at once and myReceiveBuffer is touched by one callback at a
                ' time. It also means a V3 wait for the connection holds back further reads.
                ProcessData(receiveState.Buffer, bytesReceived)
                SetupReceive(receiveState)
            End If

        Catch ex As Exception
            ThreadEnd()
            myIPConnectionDelegate.EventLogMessage(mySession.ID, "Exception Receive Thread:" + ex.ToString())
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Stops the receive chain, marks the thread ended and closes the session unless it is already
    ''' closing. It is reached from SetupReceive, Read_Callback and RequestStop, so it can run more
    ''' than once, and it swallows any exception.
    ''' </summary>
    Private Sub ThreadEnd()
        Try

            If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
                myIPConnectionDelegate.EventLogMessage(mySession.ID, "Thread ended: Receive")
            End If
            myShouldStop = True
            myThreadState = THREAD_STATE.THREAD_ENDED

            If Not mySession.IsClosing Then
                mySession.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub
    'we have to buffer the bytes as we do not know if wee have a complete message or only a part
    Private Sub ProcessData(bytes() As Byte, bytesReceived As Integer)
        ' Appends the new bytes to myReceiveBuffer, then loops, parsing at most one frame per pass
        ' with the parser chosen by the protocol type. Each decoded message is pushed to the queue
        ' and its bytes are removed. A pass that cannot complete a frame leaves myProcessRawBytes
        ' False, so the loop ends and the partial frame waits for the next read. The loop also
        ' stops once the session starts closing.
        Dim myProcessRawBytes As Boolean = True 'bytes are left to process (the loop runs while true)
        Dim decrBytes() As Byte
        Dim crc16 As Integer, expectedCounter As Byte
        Dim frameEnd As Integer = -1, msgLen As Integer = 0
        Dim rawByteLen As Integer = 0, wait As Boolean, payload() As Byte = Nothing, useAltKey As Boolean
        Dim myIPMessage As IPMessage
        Dim ipMessageParams As IPMessageParams
        Try
            Dim oldBufferLen As Integer = myReceiveBuffer.Length
            'copy bytes to buffer
            Try

                ' Grows the buffer by the received count. For example, 3 leftover bytes and 5 new
                ' ones give upper bound 7, and the new bytes are copied in starting at index 3.
                ReDim Preserve myReceiveBuffer(myReceiveBuffer.Length + bytesReceived - 1)
                Array.Copy(bytes, 0, myReceiveBuffer, oldBufferLen, bytesReceived)

            Catch ex As Exception
                myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception while buffering:" + ex.ToString())
            End Try

            'check if buffer starts with valid start char
            If Not (myReceiveBuffer(0) = mySession.ProtocolFrameStartChr) And Not (mySession.ProtocolType = PROTOCOL_TYPE.RAW) And Not (mySession.ProtocolType = PROTOCOL_TYPE.CUSTOM) Then
                ' Every protocol except RAW and CUSTOM must start at the frame start character, so
                ' leading bytes are discarded up to the next one. The buffer is not empty here,
                ' because Read_Callback calls this only with a positive count.
                myProcessRawBytes = RemoveBytesUntilNewPackage(-1)
            End If


            ' The alternate Blowfish key is used only when the delegate's direction is BOTH or
            ' DECRYPTING. Only V1 and V2 payloads are decrypted.
            If myProcessRawBytes And (mySession.ProtocolType = PROTOCOL_TYPE.V1 Or mySession.ProtocolType = PROTOCOL_TYPE.V2) Then
                useAltKey = myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.BOTH Or myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.DECRYPTING
            End If
            ' One parameter set is built per call and shared by every message created in the loop.
            ' MessageDelegate = Me makes consumers report completion to DidProcessReceivedData.
            ipMessageParams = New IPMessageParams(mySession.ProtocolType, mySession.ReceiveByteArray, mySession.RandomDataTicks)
            ipMessageParams.MessageDelegate = Me
            ipMessageParams.Session = mySession
            Do While myProcessRawBytes And Not mySession.IsClosing

                ' Cleared at the start of each pass. Only a branch that consumes a frame or
                ' resynchronizes sets it again.
                myProcessRawBytes = False


                If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then

                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "Buffer has " + CStr(myReceiveBuffer.Length) + " bytes " + " protocoltype:" + CStr(mySession.ProtocolType) + " using alternate key:" + CStr(useAltKey))
                End If




                ' Dispatches on the parameters' protocol type rather than the session's, so the V1
                ' branch can change the parser for the rest of the buffer by updating
                ' ipMessageParams.
                Select Case ipMessageParams.ProtocolType
                    Case PROTOCOL_TYPE.V1
                        ' A V1 frame is the start character, an encrypted payload, then the first
                        ' frame end character after it. With the end character at index 6, the
                        ' payload is bytes 1 to 5 (5 bytes) and 7 bytes are removed, even if
                        ' decryption failed. With no end character in the buffer, nothing is
                        ' consumed and the bytes wait for more data.
                        Try
                            ' old protocol
                            wait = False
                            'In message length
                            If myReceiveBuffer.Length >= 2 Then
                                If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "V1 " + IPMessage.ByteLog(myReceiveBuffer, True, 200))
                                End If
                                frameEnd = Array.IndexOf(myReceiveBuffer, mySession.ProtocolFrameEndChr)
                                If frameEnd > 0 Then
                                    Try

                                        rawByteLen = frameEnd - 1
                                        ReDim payload(rawByteLen - 1)
                                        Array.Copy(myReceiveBuffer, 1, payload, 0, rawByteLen)

                                        If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "V1 decrypt message")
                                        End If
                                        decrBytes = IPBlowfish.DecryptBytes(payload, useAltKey, True)
                                        If decrBytes.Length > 0 And Not mySession.IsClosing Then
                                            Dim byteLogLen As Integer
                                            If decrBytes.Length > 200 Then
                                                byteLogLen = 200
                                            Else
                                                byteLogLen = decrBytes.Length
                                            End If
                                            If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                                myIPConnectionDelegate.EventLogMessage(mySession.ID, "Received " + CStr(decrBytes.Length) + " bytes " + IPMessage.ByteLog(decrBytes, True, byteLogLen))
                                            End If

                                            ' While the session accepts an upgrade, a two-byte
                                            ' message whose first byte is the upgrade command
                                            ' requests a security level equal to the second byte
                                            ' minus 64 (a second byte of 66 gives level value 2)
                                            ' and upgrades the connection. Other messages are
                                            ' queued without dispatch only while the connect
                                            ' security level is below LEVEL3_DYNAMIC_KEY_USERCODE;
                                            ' otherwise they are not queued at all.
                                            ' FlushBufferedData later starts delivery of the
                                            ' queued ones.
                                            If mySession.AcceptUpgradeConnection Then
                                                If decrBytes(0) = PROTOCOL_CMD.UPGRADE_CONNECTION_TYPE And decrBytes.Length = 2 Then
                                                    'set client requested security Level
                                                    mySession.SetRequestedUpgradeSecurityLevel(CType((decrBytes(1) - 64), SECURITY_LEVEL))
                                                    mySession.UpgradeConnection()
                                                Else
                                                    If mySession.ConnectSecurityLevel < SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE Then
                                                        If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
                                                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "Buffering message")
                                                        End If
                                                        ' buffer message until connection established
                                                        myIPMessage = New IPMessage(ipMessageParams)
                                                        myIPMessage.AddBytes(decrBytes)

                                                        ' bufferOnly True appends the message without
                                                        ' dispatching it, even when the queue is idle.
                                                        PushReceivedData(myIPMessage, True)
                                                    End If
                                                End If
                                            Else
                                                If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "V1 message length:" + CStr(decrBytes.Length))
                                                End If
                                                myIPMessage = New IPMessage(ipMessageParams)
                                                myIPMessage.AddBytes(decrBytes)
                                                PushReceivedData(myIPMessage, False)
                                            End If

                                        End If
                                    Catch ex As Exception
                                        myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception decrypting V1:" + ex.ToString())
                                    End Try
                                    'clean up buffer


                                    myProcessRawBytes = RemoveBytesUntilNewPackage(rawByteLen + 2)
                                    'myProcessRawBytes is true if bytes are left in buffer - frame end is end of this packages and the starting 2 chars 
                                    If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "V1 new buffer length:" + CStr(myReceiveBuffer.Length))
                                    End If

                                    ' If handling this frame changed the session's protocol type,
                                    ' the rest of the buffer is parsed under the new type on the
                                    ' next pass.
                                    If ipMessageParams.ProtocolType <> mySession.ProtocolType Then
                                        ipMessageParams.ProtocolType = mySession.ProtocolType
                                    End If

                                End If
                            End If
                        Catch ex As Exception
                            myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception processing V1:" + ex.ToString())
                        End Try

                    Case PROTOCOL_TYPE.V2

                        ' A V2 frame is the start character, a four-byte big-endian length, then
                        ' the encrypted payload from index 5; the whole frame is that length plus
                        ' 1. Length bytes 0,0,0,12 give msgLen 13, an 8-byte payload at indexes 5
                        ' to 12, and 13 bytes removed. At least 5 bytes must be buffered before
                        ' the length can be read.
                        Try
                            wait = False

                            If myReceiveBuffer.Length >= 5 Then
                                If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "V2 " + IPMessage.ByteLog(myReceiveBuffer, True, 200))
                                End If
                                'get message length
                                msgLen = CInt(Math.Min((CLng(myReceiveBuffer(1)) * 256 * 256 * 256) + (CLng(myReceiveBuffer(2)) * 256 * 256) + (CLng(myReceiveBuffer(3)) * 256) + CLng(myReceiveBuffer(4)) + 1, CLng(Integer.MaxValue)))
                                'message is complete when the buffer holds the whole length
                                If myReceiveBuffer.Length >= msgLen Then

                                    ' The frame is removed after this Try even when decryption
                                    ' throws, so a bad frame is skipped rather than parsed again.
                                    Try
                                        rawByteLen = msgLen - 5
                                        ReDim payload(rawByteLen - 1)
                                        Array.Copy(myReceiveBuffer, 5, payload, 0, rawByteLen)

                                        If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "V2 decrypt message")
                                        End If
                                        decrBytes = IPBlowfish.DecryptBytes(payload, useAltKey, False)
                                        If decrBytes.Length > 0 And Not mySession.IsClosing Then

                                            If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                                myIPConnectionDelegate.EventLogMessage(mySession.ID, "Received " + CStr(decrBytes.Length) + " bytes " + IPMessage.ByteLog(decrBytes, True, 200))
                                            End If

                                            ' Follows the same upgrade and pre-connection queuing
                                            ' rules as the V1 branch.
                                            If mySession.AcceptUpgradeConnection Then
                                                If decrBytes(0) = PROTOCOL_CMD.UPGRADE_CONNECTION_TYPE And decrBytes.Length = 2 Then
                                                    'set client requested security Level
                                                    mySession.SetRequestedUpgradeSecurityLevel(CType((decrBytes(1) - 64), SECURITY_LEVEL))
                                                    mySession.UpgradeConnection()
                                                Else
                                                    If mySession.ConnectSecurityLevel < SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE Then
                                                        If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
                                                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "Buffering message")
                                                        End If
                                                        ' buffer message until connection established
                                                        myIPMessage = New IPMessage(ipMessageParams)
                                                        myIPMessage.AddBytes(decrBytes)

                                                        PushReceivedData(myIPMessage, True)
                                                    End If
                                                End If
                                            Else
                                                If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "V2 message length:" + CStr(decrBytes.Length))
                                                End If
                                                myIPMessage = New IPMessage(ipMessageParams)
                                                myIPMessage.AddBytes(decrBytes)
                                                PushReceivedData(myIPMessage, False)
                                            End If

                                        End If
                                    Catch ex As Exception
                                        myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception decrypting V2:" + ex.ToString())
                                    End Try

                                    myProcessRawBytes = RemoveBytesUntilNewPackage(msgLen)

                                    wait = False

                                    If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "V2 new buffer length:" + CStr(myReceiveBuffer.Length))
                                    End If

                                Else
                                    If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "V2 wait for Messagelen:" + CStr(msgLen))
                                    End If
                                    ' The frame is still incomplete, so nothing is consumed and
                                    ' the loop ends after this pass.
                                    wait = True
                                End If
                            Else
                                wait = True
                            End If
                            If wait Then
                                If mySession.PreviousProtocolType = PROTOCOL_TYPE.V1 Then
                                End If
                                ' A declared length above 16777216 bytes is not waited for. The
                                ' buffer is resynchronized to the next start character instead.
                                If msgLen > 16777216 And ipMessageParams.ProtocolType = PROTOCOL_TYPE.V2 Then
                                    'remove everything until next start chr
                                    myProcessRawBytes = RemoveBytesUntilNewPackage(-1)
                                    If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "V2 cleared buffer until stx - new length:" + CStr(myReceiveBuffer.Length))
                                    End If

                                End If

                            End If
                        Catch ex As Exception
                            myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception processing V2:" + ex.ToString())
                        End Try

                    Case PROTOCOL_TYPE.V3
                        ' A V3 frame is the start character, a four-byte big-endian payload
                        ' length, a send counter at index 5, a byte at index 6 that is only
                        ' logged, the unencrypted payload from index 7, a two-byte big-endian CRC
                        ' and one more byte: 10 bytes plus the payload. A length of 4 gives a
                        ' 14-byte frame, with the payload at indexes 7 to 10 and the CRC at 11 and
                        ' 12.
                        Try
                            wait = False

                            If myReceiveBuffer.Length >= 10 Then
                                If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "Receive V3 " + IPMessage.ByteLog(myReceiveBuffer, True, 200))
                                End If

                                Dim v3Len As Long = (CLng(myReceiveBuffer(1)) * 256 * 256 * 256) + (CLng(myReceiveBuffer(2)) * 256 * 256) + (CLng(myReceiveBuffer(3)) * 256) + CLng(myReceiveBuffer(4))
                                ' Lengths above 16777216 resynchronize instead of waiting. The
                                ' AndAlso test below then keeps a rawByteLen left over from an
                                ' earlier pass from being used.
                                If v3Len > 16777216 Then
                                    'remove everything until next start chr
                                    myProcessRawBytes = RemoveBytesUntilNewPackage(-1)
                                    If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "V3 cleared buffer until stx - new length:" + CStr(myReceiveBuffer.Length))
                                    End If
                                Else
                                    rawByteLen = CInt(v3Len)
                                End If
                                If v3Len <= 16777216 AndAlso myReceiveBuffer.Length >= rawByteLen + 10 Then

                                    Try
                                        ' The expected counter is one more than the last accepted
                                        ' one and wraps from 255 to 1, so 0 is never expected.
                                        ' After 254 it expects 255; after 255 it expects 1.
                                        expectedCounter = mySession.CounterReceiver
                                        If expectedCounter = 255 Then
                                            expectedCounter = 1
                                        Else
                                            expectedCounter = CByte(expectedCounter + 1)
                                        End If

                                        If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "V3 Client has records send:" + CStr(myReceiveBuffer(5)) + " received:" + CStr(myReceiveBuffer(6)))
                                        End If
                                        'check counter
                                        If expectedCounter = myReceiveBuffer(5) Then
                                            ' The stored counter advances only on a matching
                                            ' frame. A mismatch reports WRONG_COUNTER_RECEIVER and
                                            ' marks the session for removal, and the frame is
                                            ' still dropped below.
                                            mySession.CounterReceiver = expectedCounter
                                            ReDim payload(rawByteLen - 1)
                                            Array.Copy(myReceiveBuffer, 7, payload, 0, rawByteLen)


                                            ' The session computes CRC16 over the payload alone.
                                            ' The result is compared with the two bytes after the
                                            ' payload, high byte first.
                                            crc16 = mySession.CRC16(payload)
                                            If mySession.IsClosing Then
                                                ' Exit Try skips delivery but still reaches the
                                                ' frame removal after the Try.
                                                Exit Try
                                            End If
                                            'check crc
                                            If crc16 = (CInt(myReceiveBuffer(7 + rawByteLen)) * 256) + CInt(myReceiveBuffer(8 + rawByteLen)) Then
                                                Dim isRandomDataTick As Boolean = False
                                                ' A payload that starts with these five byte values
                                                ' is treated as filler and not delivered. A payload
                                                ' whose first byte is the upgrade command is not
                                                ' delivered either.
                                                If payload.Length >= 5 Then
                                                    If payload(0) = 68 And payload(1) = 85 And payload(2) = 77 And payload(3) = 77 And payload(4) = 89 Then
                                                        isRandomDataTick = True
                                                        If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_STATE Then
                                                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "Received Random Data")
                                                        End If
                                                    End If

                                                End If

                                                If payload(0) = PROTOCOL_CMD.UPGRADE_CONNECTION_TYPE Then
                                                    'used for connection setup
                                                ElseIf isRandomDataTick Then
                                                    'no random receive

                                                Else
                                                    If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "Received " + CStr(payload.Length) + " bytes " + IPMessage.ByteLog(payload, True, 200))
                                                    End If

                                                    If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_STATE Then
                                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "V3 message length:" + CStr(payload.Length))
                                                    End If


                                                    ' Delivery waits on the event until
                                                    ' ConnectionEstablished or RequestStop signals it.
                                                    ' As an AutoResetEvent, one Set releases one wait,
                                                    ' and a Set with no waiter stays signaled for the
                                                    ' next one. The wait blocks the read callback, so no
                                                    ' further reads are posted meanwhile.
                                                    If Not mySession.IsConnected Then
                                                        myAutoResetEvent.WaitOne()

                                                    End If
                                                    myIPMessage = New IPMessage(ipMessageParams)
                                                    myIPMessage.AddBytes(payload)

                                                    PushReceivedData(myIPMessage, False)
                                                End If
                                            Else
                                                ' A CRC mismatch marks the session for removal
                                                ' without closing it here. The frame is still
                                                ' discarded below.
                                                myIPConnectionDelegate.EventCommunicationError(mySession.ID, COMMUNICATION_ERROR.WRONG_CRC)
                                                mySession.ShouldRemove = True
                                                ' delete everything if crc invalid but do not call session remove
                                            End If
                                        Else
                                            If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                                myIPConnectionDelegate.EventLogMessage(mySession.ID, "V3 Different counter:" + CStr(expectedCounter) + " - " + CStr(myReceiveBuffer(5)))
                                            End If

                                            myIPConnectionDelegate.EventCommunicationError(mySession.ID, COMMUNICATION_ERROR.WRONG_COUNTER_RECEIVER)
                                            mySession.ShouldRemove = True

                                        End If
                                    Catch ex As Exception
                                        myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception decrypting V3:" + ex.ToString())
                                    End Try
                                    ' Removes the whole frame, payload length plus 10, whether it
                                    ' was delivered, rejected or threw.
                                    myProcessRawBytes = RemoveBytesUntilNewPackage(rawByteLen + 10)
                                    If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                        myIPConnectionDelegate.EventLogMessage(mySession.ID, "V3 new buffer length:" + CStr(myReceiveBuffer.Length))
                                    End If

                                End If

                            End If

                        Catch ex As Exception
                            myIPConnectionDelegate.EventExceptionError(mySession.ID, "Exception processing V3:" + ex.ToString())
                        End Try

                    Case PROTOCOL_TYPE.RAW
                        ' RAW has no framing: every buffered byte becomes one message and the
                        ' buffer is emptied, so the loop ends after one pass.
                        rawByteLen = myReceiveBuffer.Length
                        If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                            myIPConnectionDelegate.EventLogMessage(mySession.ID, "RAW " + IPMessage.ByteLog(myReceiveBuffer, True, 200))
                        End If
                        myIPMessage = New IPMessage(ipMessageParams)
                        myIPMessage.AddBytes(myReceiveBuffer)

                        PushReceivedData(myIPMessage, False)
                        myProcessRawBytes = RemoveBytesUntilNewPackage(rawByteLen)
                    Case PROTOCOL_TYPE.RAW_FRAME
                        ' RAW_FRAME ends a frame at the first byte with value 3 and takes the
                        ' bytes from index 1 up to it as the payload, then removes frameEnd + 1
                        ' bytes. The leading byte is checked only by the start-character test
                        ' before the loop.
                        frameEnd = Array.IndexOf(myReceiveBuffer, CByte(3))

                        If frameEnd > 0 Then
                            rawByteLen = frameEnd - 1
                            ReDim Preserve payload(rawByteLen - 1)
                            Array.Copy(myReceiveBuffer, 1, payload, 0, rawByteLen)

                            If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                myIPConnectionDelegate.EventLogMessage(mySession.ID, "RAW_FRAME" + IPMessage.ByteLog(myReceiveBuffer, True, 200))
                            End If

                            myIPMessage = New IPMessage(ipMessageParams)
                            myIPMessage.AddBytes(payload)

                            PushReceivedData(myIPMessage, False)

                            myProcessRawBytes = RemoveBytesUntilNewPackage(rawByteLen + 2)
                        End If
                    Case PROTOCOL_TYPE.CUSTOM
                        ' The custom protocol parses the whole buffer and reports through the
                        ' message's status. FRAME_OK means a frame of myIPMessage.Length() bytes
                        ' sits at the front, and those bytes are removed after delivery.
                        myIPMessage = myCustomProtocol.BytesReceived(myReceiveBuffer, ipMessageParams)
                        If myIPMessage.StatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_OK Then

                            If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
                                myIPConnectionDelegate.EventLogMessage(mySession.ID, "<-" + IPMessage.ByteLog(myReceiveBuffer, True, 200))
                            End If

                            PushReceivedData(myIPMessage, False)
                            myProcessRawBytes = RemoveBytesUntilNewPackage(myIPMessage.Length())

                        Else
                            ' On a checksum error the session is marked for removal, but the
                            ' buffer is left as it is. Any status other than FRAME_OK ends the
                            ' loop, and the bytes wait for the next read.
                            If myIPMessage.StatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.CHECKSUM_ERROR Then
                                myIPConnectionDelegate.EventCommunicationError(mySession.ID, COMMUNICATION_ERROR.WRONG_CRC)
                                mySession.ShouldRemove = True
                            End If

                        End If

                    Case Else
                        ' An unknown type reports an error and resynchronizes to the next start
                        ' character, which discards the frame at the front.
                        myIPConnectionDelegate.EventCommunicationError(mySession.ID, COMMUNICATION_ERROR.UNKNOWN_PROTOCOL_TYPE)
                        'unknown protocol
                        myProcessRawBytes = RemoveBytesUntilNewPackage(-1)
                End Select
            Loop

        Catch ex As Exception
            myIPConnectionDelegate.EventExceptionError(mySession.ID, "ProcessData unknown error:" + ex.ToString())
        End Try



    End Sub

    Public Sub ConnectionEstablished()
        ' Releases a V3 delivery waiting in ProcessData. If nothing is waiting, the event stays
        ' signaled so the next wait passes at once.
        myAutoResetEvent.Set()

    End Sub

    Public Sub RequestStop()
        ' Acts only when the state compares below THREAD_ENDING. ThreadEnd then moves the state
        ' straight on to THREAD_ENDED and closes the session, and the Set releases a callback
        ' blocked on the V3 connection wait.
        If myThreadState < THREAD_STATE.THREAD_ENDING Then

            myThreadState = THREAD_STATE.THREAD_ENDING
            ThreadEnd()
            ' Releases a receive that waits for the connection.
            myAutoResetEvent.Set()
        End If
    End Sub


#Region "Handling of received data"

    'this will be called on the event when the connection has been established
    Public Sub FlushBufferedData()
        ' Starts delivery of messages queued while the connection was being set up. Only the head
        ' is dispatched; the rest follow through DidProcessReceivedData.
        SyncLock myReceivedData
            If myReceivedData.Count > 0 Then
                SendNextItem()
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Queues a parsed message. It is dispatched at once only when the queue is empty, nothing is
    ''' in flight and bufferOnly is False; otherwise it waits its turn. Once 10000 messages are
    ''' queued, new ones are discarded.
    ''' </summary>
    Private Sub PushReceivedData(data As IPMessage, Optional bufferOnly As Boolean = False)
        SyncLock myReceivedData
            If myReceivedData.Count = 0 And Not bufferOnly And Not myReceivedDataInProcess Then
                If myReceivedData.Count < 10000 Then
                    myReceivedData.Add(data)
                End If
                SendNextItem()

            Else
                If myReceivedData.Count < 10000 Then
                    myReceivedData.Add(data)
                End If
            End If
        End SyncLock
    End Sub

    'send the next item in the received items buffer (if there is one)
    Private Sub SendNextItem()


        ' Dispatches nothing unless Receive has set THREAD_STARTED; the in-process flag then stays
        ' False and the message waits in the queue. All callers hold the lock on myReceivedData.
        ' The head, at index 1 because collections are one-based, stays queued until
        ' DidProcessReceivedData removes it.
        If myThreadState = THREAD_STATE.THREAD_STARTED Then
            myReceivedDataInProcess = True

            ThreadPool.QueueUserWorkItem(AddressOf myIPConnectionDelegate.EventPacketReceived, myReceivedData.Item(1))

        End If

    End Sub

    ''' <summary>
    ''' Called by the consumer once it has finished with a message. It removes the head, which is
    ''' the dispatched message, then dispatches the next or clears the in-process flag. The
    ''' receivedData argument is not used; queue order alone decides which message is removed.
    ''' </summary>
    Public Sub DidProcessReceivedData(receivedData As IPMessage) Implements IPMessageDelegate.DidProcessReceivedData
        SyncLock myReceivedData
            If myReceivedData.Count > 0 Then
                myReceivedData.Remove(1)
                If myReceivedData.Count > 0 Then
                    SendNextItem()

                Else
                    myReceivedDataInProcess = False
                End If
            Else
                myReceivedDataInProcess = False
            End If
        End SyncLock
    End Sub
#End Region

End Class
