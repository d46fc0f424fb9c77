' Wraps a Rebex TlsSocket as a forward-only Stream, and runs a per-session send thread that drains
' a session's outgoing message queue onto that stream or onto plain TCP. IPSecureStream either
' opens a TLS connection itself (Connect) or wraps an already accepted socket (Bind), and in both
' cases SetParameters sets the certificate and TLS settings before the handshake.
' IPSendThread.Send is the thread body: it picks a block size and pause from the queue length or
' the session's settings, then frames, writes and removes messages one by one. Between blocks it
' sleeps, and when the queue is empty it waits on an AutoResetEvent that Flush or RequestStop
' signals. UnclosableProxySocket passes each of its calls straight to ProxySocket.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Imports Rebex.net

Public Class IPSecureStream
	Inherits Stream

#Region "Class Internals"

	''' <summary>
	''' Nothing until Connect or Bind succeeds, and set back to Nothing when they fail and by Close;
	''' Read and WriteAndWait raise "Not connected." while it is Nothing.
	''' </summary>
	Private mySocket As TlsSocket
	Private myIPConnectionDelegate As IPConnectionDelegate
	''' <summary>
	''' Used both as the TLS common name in SetParameters and as the session id in Read's error
	''' reports, so a change through SessionID must come before Connect or Bind to reach the
	''' handshake.
	''' </summary>
	Private mySessionID As Integer

	Private myIPCertificateVerifier As IPCertificateVerifier

#End Region

	''' <summary>
	''' 0 after SetParameters succeeds, 1 after Connect fails with a general exception, or the
	''' ErrorCode of a ProxySocketException.
	''' </summary>
	Private myLastError As Integer

	ReadOnly Property Socket() As TlsSocket
		Get
			Return mySocket
		End Get
	End Property

	WriteOnly Property SessionID() As Integer
		Set(ByVal Value As Integer)
			mySessionID = Value
		End Set
	End Property

	Sub New(ByVal ipConnectionDelegate As IPConnectionDelegate, ByVal sessionID As Integer)
		Me.myIPConnectionDelegate = ipConnectionDelegate
		Me.mySessionID = sessionID
		myLastError = 0

		' Read once here, so a verifier assigned to the delegate after construction is not seen by
		' this stream.
		myIPCertificateVerifier = ipConnectionDelegate.CertificateVerifier

	End Sub

	''' <summary>
	''' Returns the connected socket, or Nothing after a general failure, in which case the socket
	''' is closed and LastError is 1; a ProxySocketException only records its ErrorCode and returns
	''' whatever mySocket holds.
	''' </summary>
	Function Connect(ByVal lep As IPEndPoint) As TlsSocket

		Try
			If Not mySocket Is Nothing Then
				Throw New InvalidOperationException("Already connected.")
			End If

			mySocket = New TlsSocket
			SetParameters()

			' The 3000 ms limit covers the TCP connect and the TLS handshake; -1 afterwards
			' removes the limit for later reads and writes.
			mySocket.Timeout = 3000
			mySocket.Connect(lep)

			mySocket.Negotiate()
			mySocket.Timeout = -1
		Catch ex As ProxySocketException

			myLastError = ex.ErrorCode

		Catch ex As Exception
			myLastError = 1
			If Not mySocket Is Nothing Then mySocket.Close()
			mySocket = Nothing
		End Try

		Return mySocket

	End Function

	Function LastError() As Integer
		Return myLastError
	End Function

	''' <summary>
	''' Wraps a socket that is already connected and runs the handshake in the role given by
	''' connectionEnd; on failure mySocket stays Nothing and the error is logged only when debugging
	''' is on.
	''' </summary>
	Friend Sub Bind(ByVal socket As Socket, ByVal connectionEnd As TlsConnectionEnd)
		Try
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventLogMessage(0, "TLS begin binding")
			End If

			mySocket = New TlsSocket(socket)
			SetParameters()

			mySocket.Timeout = 3000
			' Entity is set after SetParameters, so the role chosen by the caller is the one used
			' in Negotiate.
			mySocket.Parameters.Entity = connectionEnd

			mySocket.Negotiate()

		Catch ex As Exception

			mySocket = Nothing
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventExceptionError(0, "TLS binding:" & ex.ToString())
			End If

		Finally

			' The timeout is cleared only when the handshake succeeded, because a failed bind has
			' already dropped the socket.
			If Not mySocket Is Nothing Then mySocket.Timeout = -1

		End Try

		If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
			myIPConnectionDelegate.EventLogMessage(0, "TLS end binding")
		End If
	End Sub

	''' <summary>
	''' Requires a verifier and a non-null certificate chain; otherwise it raises and logs the error
	''' only when debugging is on, and the socket keeps whatever parameters it already had.
	''' </summary>
	Private Sub SetParameters()
		Try
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventLogMessage(0, "Secure Stream Begin SetParameters")
			End If

			If IsNothing(myIPCertificateVerifier) Then
				Throw New Exception("Error set TLS paramters:no certification verifier assigned!")
			ElseIf IsNothing(myIPCertificateVerifier.GetCertificateChain()) Then
				Throw New Exception("Error set TLS paramters:no certificate installed!")
			End If

			mySocket.Parameters.Certificate = myIPCertificateVerifier.GetCertificateChain()
			mySocket.Parameters.CertificateVerifier = myIPCertificateVerifier

			' The session id becomes the common name as decimal text, e.g. session 42 gives "42".
			mySocket.Parameters.CommonName = CStr(mySessionID)

			mySocket.Parameters.Version = TlsVersion.TLS12
			mySocket.Parameters.AllowedSuites = CType(33554432L, TlsCipherSuite)

			myLastError = 0

		Catch ex As Exception
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventExceptionError(0, "Secure Stream SetParameters:" & ex.ToString())
			End If
		Finally
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventLogMessage(0, "Secure Stream End SetParameters")
			End If
		End Try
	End Sub

#Region "Stream implementation"
	''' <summary>
	''' This method indicates whether the current stream supports reading.
	''' </summary>
	Public Overrides ReadOnly Property CanRead() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' This method indicates whether the current stream supports seeking.
	''' </summary>
	Public Overrides ReadOnly Property CanSeek() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' This method indicates whether the current stream supports writing.
	''' </summary>
	Public Overrides ReadOnly Property CanWrite() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Nothing to flush. However, it is part of the Stream interface.
	''' </summary>
	Public Overrides Sub Flush()
	End Sub

	''' <summary>
	''' Not supported.
	''' </summary>
	Public Overrides ReadOnly Property Length() As Long
		Get
			Throw New NotSupportedException()
		End Get
	End Property

	''' <summary>
	''' Not supported.
	''' </summary>
	Public Overrides Property Position() As Long
		Get
			Throw New NotSupportedException()
		End Get
		Set(ByVal Value As Long)
			Throw New NotSupportedException()
		End Set
	End Property

	''' <summary>
	''' Not supported.
	''' </summary>
	Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
		Throw New NotSupportedException()
	End Function

	''' <summary>
	''' Not supported.
	''' </summary>
	Public Overrides Sub SetLength(ByVal value As Long)
		Throw New NotSupportedException()
	End Sub

	''' <summary>
	''' Reads at most 'count' bytes from stream.
	''' </summary>
	Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
		Dim bytesRead As Integer
		Try
			If mySocket Is Nothing Then
				Throw New InvalidOperationException("Not connected.")
			End If

			' Any failure, including a missing socket, is reported with the session id and turned
			' into 0, which callers cannot tell apart from the end of the stream.
			bytesRead = mySocket.Receive(buffer, offset, count, SocketFlags.None)

		Catch ex As Exception
			myIPConnectionDelegate.EventExceptionError(mySessionID, "Secure Stream Read " & ex.ToString())
			bytesRead = 0
		End Try

		Return bytesRead
	End Function

	''' <summary>
	''' Unlike Read, errors here are not caught and reach the caller of Write.
	''' </summary>
	Private Sub WriteAndWait(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)

		Dim bytesWritten As Integer = 0

		If mySocket Is Nothing Then
			Throw New InvalidOperationException("Not connected.")
		End If
		' Repeats until all bytes are sent: count 1000 with 600 sent moves offset by 600 and
		' leaves 400. Raises when a send writes nothing or fails.
		While (count > 0)

			bytesWritten = mySocket.Send(buffer, offset, count, SocketFlags.None)

			If bytesWritten < 1 Then
				Throw New IOException("Secure Stream Write sent no bytes.")

			End If

			offset += bytesWritten
			count -= bytesWritten

		End While

	End Sub

	''' <summary>
	''' Writes 'count' bytes from buffer 'buffer' at offset 'offset' into the stream.
	''' </summary>
	Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
		WriteAndWait(buffer, offset, count)
	End Sub

	''' <summary>
	''' Closes the stream and all resources assigned to it.
	''' </summary>
	Public Overrides Sub Close()
		' Releases the TLS socket and drops the references to the delegate and verifier, so the
		' object cannot be connected again.
		MyBase.Close()
		If Not mySocket Is Nothing Then
			mySocket.Close()
			mySocket = Nothing
		End If
		myIPConnectionDelegate = Nothing
		myIPCertificateVerifier = Nothing

	End Sub
#End Region
End Class

''' <summary>
''' The constructor ignores ipConnectionDelegate. The Overloads members hide the base members with
''' the same signature, so calls made through a ProxySocket-typed reference reach the base directly.
''' </summary>
Public Class UnclosableProxySocket
	Inherits ProxySocket
	Sub New(ByVal ipConnectionDelegate As IPConnectionDelegate, ByVal socket As Socket)
		MyBase.New(socket)

	End Sub

	Public Overloads Function Receive(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer, ByVal socketFlags As SocketFlags) As Integer
		Return MyBase.Receive(buffer, offset, count, socketFlags)
	End Function

	Public Overloads Sub Close()
		MyBase.Close()
	End Sub

	Public Overloads Sub Shutdown(ByVal how As System.Net.Sockets.SocketShutdown)
		MyBase.Shutdown(how)
	End Sub

End Class


Public Class IPSendThread
	Inherits IPBaseClass
#Region "Class Internals"

	''' <summary>
	''' Set by RequestStop from another thread and by Send itself on write errors; checked before
	''' each message and each pass of the outer loop.
	''' </summary>
	Private myShouldStop As Boolean

	Private ReadOnly myIPConnectionDelegate As IPConnectionDelegate
	Private ReadOnly mySession As IPSession
	''' <summary>
	''' Moves from THREAD_STARTING (constructor) to THREAD_STARTED (Send), THREAD_ENDING
	''' (RequestStop) and THREAD_ENDED (Send's Finally).
	''' </summary>
	Private myThreadState As THREAD_STATE

	''' <summary>
	''' Starts unsignaled; a Set made while Send is busy is kept, so the next WaitOne returns at
	''' once instead of blocking.
	''' </summary>
	Private ReadOnly myAutoResetEvent As System.Threading.AutoResetEvent

#End Region
	Sub New(ByVal ipconnectiondelegate As IPConnectionDelegate, ByVal session As IPSession)
		myIPConnectionDelegate = ipconnectiondelegate
		mySession = session

		myAutoResetEvent = New System.Threading.AutoResetEvent(False)

		Me.ThreadState = THREAD_STATE.THREAD_STARTING

	End Sub

	Property ThreadState() As THREAD_STATE
		Get
			Return myThreadState
		End Get
		Set(ByVal Value As THREAD_STATE)
			myThreadState = Value
		End Set
	End Property

	Public Sub Send()
		Dim blockSize As Integer
		Dim tosleep As Integer
		Dim blockcount As Integer
		' Feeds only the debug log line; it does not change what is sent.
		Dim altKey As Boolean = False
		Try

			Me.ThreadState = THREAD_STATE.THREAD_STARTED
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventLogMessage(mySession.ID, "Thread started: Send")
			End If

			Do While Not myShouldStop

				Try
					If mySession.SendMessageBuffer.Count > 0 Then
						If Not mySession.IsClosing Then

							' Example in automatic mode (SendBlockCount -1): a queue of 60 gives
							' blocks of 50, with a 20 ms pause when SendBlockDelay is also -1.
							' tosleep is kept across passes, so when no branch sets it, the last
							' value, first 0, is used.
							blockcount = 0

							If mySession.SendBlockCount = -1 Then
								If mySession.SendMessageBuffer.Count > 100 Then
									blockSize = 100
									If mySession.SendBlockDelay = -1 Then
										tosleep = 20
									End If
								ElseIf mySession.SendMessageBuffer.Count > 50 Then
									blockSize = 50
									If mySession.SendBlockDelay = -1 Then
										tosleep = 20
									End If
								ElseIf mySession.SendMessageBuffer.Count > 10 Then
									blockSize = 10
									If mySession.SendBlockDelay = -1 Then
										tosleep = 10
									End If
								Else
									blockSize = 5
									If mySession.SendBlockDelay = -1 Then
										tosleep = 10
									End If
								End If
							Else
								blockSize = mySession.SendBlockCount
								If mySession.SendBlockDelay >= 0 Then
									tosleep = mySession.SendBlockDelay
								End If
							End If

							' Drains until the queue is empty, the session starts closing, a
							' stop is requested, or one block of blockSize messages has
							' gone out.
							Do While mySession.SendMessageBuffer.Count > 0 AndAlso Not mySession.IsClosing AndAlso Not myShouldStop
								If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
									' Counted only while debugging; after 999999 the counter wraps
									' to 0.
									Dim nextcount As Integer = mySession.MessagesSend + 1
									If nextcount > 999999 Then nextcount = 0
									mySession.MessagesSend = nextcount
								End If

								Dim ipMessage As IPMessage = DirectCast(mySession.SendMessageBuffer(0), IPMessage)

								' Messages over 500000 bytes lower the thread priority; it is set
								' back to Normal once the message has been removed.
								If ipMessage.Length() > 500000 Then
									Thread.CurrentThread.Priority = ThreadPriority.BelowNormal
								End If

								If ipMessage.DelayTics > 0 Then
									' special delay
									System.Threading.Thread.Sleep(ipMessage.DelayTics)
								End If

								' Messages skipped here, because the socket is down, the session
								' is being removed or the message is empty, are still dropped from
								' the queue below.
								If mySession.IsSocketConnected AndAlso Not mySession.ShouldRemove AndAlso ipMessage.Length() > 0 Then

									' only the client has the right to make the decision whether the alternate key is used or not. if server is encrypting, then the client is decrypting.
									altKey = (myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.BOTH) Or (myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.ENCRYPTING)

									Try
										If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES And Not ipMessage.Protocoltype = PROTOCOL_TYPE.CUSTOM Then
											myIPConnectionDelegate.EventLogMessage(mySession.ID, "Sending " & ipMessage.Length() & " bytes  protocoltype:" & CInt(ipMessage.Protocoltype) & " alternate key:" & altKey & " bytes:" & ipMessage.DataLog(200))
										End If

										' set countersend if protocoltype V3
										If ipMessage.Protocoltype = PROTOCOL_TYPE.V3 Then
											' if the max counter is reached then reset it.
											If mySession.CounterSender < 255 Then
												mySession.CounterSender = CByte(mySession.CounterSender + 1)
											Else
												mySession.CounterSender = 1
											End If
										End If

										' The frame is built only now, after the counter update,
										' so a V3 frame carries the new CounterSender value.
										ipMessage.CreateFrame()

										If ipMessage.StatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_OK Then

											If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then
												myIPConnectionDelegate.EventLogMessage(mySession.ID, "-> " & IPMessage.ByteLog(ipMessage.Frame, True, 200))
											End If

											' The secure stream takes precedence over the plain
											' socket. Its Write errors are not handled here and
											' reach the handler below, which stops the thread.
											If Not IsNothing(mySession.SecureStream) Then

												If mySession.SecureStream.Socket.Connected Then
													mySession.SecureStream.Write(ipMessage.Frame, 0, ipMessage.Frame.Length)

												End If

											ElseIf Not IsNothing(mySession.Socket) Then
												' Write Data
												If (mySession.Socket.Connected) Then

													Try
														mySession.TcpClient.GetStream.Write(ipMessage.Frame, 0, ipMessage.Frame.Length)
													Catch ex As SocketException
														myShouldStop = True
														' A connection reset still stops the thread but is
														' not reported as an error.
														If ex.ErrorCode <> SocketError.ConnectionReset Then

															' this exeption is called after this function sets the client disconnect
															' to exclused false positve exeptions
															myIPConnectionDelegate.EventExceptionError(mySession.ID, "Send Message Write " & ex.ToString())
														End If
													Catch ex As Exception
														myShouldStop = True
														myIPConnectionDelegate.EventExceptionError(mySession.ID, "Send Message Write " & ex.ToString())

													End Try

												End If
											End If

										ElseIf ipMessage.StatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.PROTOCOL_MISSING Then
											myIPConnectionDelegate.EventCommunicationError(mySession.ID, COMMUNICATION_ERROR.UNKNOWN_PROTOCOL_TYPE)
										Else
											myIPConnectionDelegate.EventExceptionError(mySession.ID, ipMessage.ErrorMsg)
										End If

										' Applied whether or not framing succeeded, and affects
										' the messages that follow.
										If ipMessage.SetProtocolType <> PROTOCOL_TYPE.UNDEFINED Then
											mySession.ProtocolType = ipMessage.SetProtocolType
										End If

									Catch ex As Exception
										myIPConnectionDelegate.EventExceptionError(mySession.ID, "Send Message" & ex.ToString())
										myShouldStop = True
									End Try

								End If
								' Removes by reference, and is reached whether the message was
								' sent, skipped or failed inside the inner handler.
								mySession.SendMessageBuffer.Remove(ipMessage)

								Thread.CurrentThread.Priority = ThreadPriority.Normal

								blockcount = blockcount + 1
								' Only a positive blockSize limits the block; 0 or negative
								' sends until the queue is empty.
								If blockSize > 0 And blockcount = blockSize Then
									Exit Do
								End If

							Loop
						End If
					End If
				Catch ex As Exception
					myIPConnectionDelegate.EventExceptionError(mySession.ID, "Send Loop " & ex.ToString())
					myShouldStop = True
					Exit Do
				End Try

				' One pause per block, so a queue of 60 in automatic mode goes out as 50 messages,
				' 20 ms, then the remaining 10.
				If tosleep > 0 Then
					System.Threading.Thread.Sleep(tosleep)
				Else
					System.Threading.Thread.Sleep(1)
				End If

				' Waits only when the queue is empty, so a producer must call Flush after queuing,
				' or the new message waits until the next signal.
				If mySession.SendMessageBuffer.Count = 0 AndAlso Not myShouldStop Then
					myAutoResetEvent.WaitOne()
				End If

			Loop
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventLogMessage(mySession.ID, "Send Thread Should Stop " & myShouldStop)
			End If

		Catch ex As Exception
			myIPConnectionDelegate.EventExceptionError(mySession.ID, "Send Thread Exeption:" & ex.ToString())

		Finally

			Me.ThreadState = THREAD_STATE.THREAD_ENDED
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_OFF Then
				myIPConnectionDelegate.EventLogMessage(mySession.ID, "Thread ended: Send")
			End If
		End Try

		' The session is closed when the loop ends for any reason, unless it was already closing.
		If Not mySession.IsClosing Then

			mySession.Close()

		End If

	End Sub

	''' <summary>
	''' Wakes Send so that it checks the queue again; calling it while Send is busy makes the next
	''' empty-queue wait return at once.
	''' </summary>
	Public Sub Flush()
		myAutoResetEvent.Set()
	End Sub

	Public Sub RequestStop()
		' A call before Send has set THREAD_STARTED also stops it: Send then ends at once.
		If myThreadState < THREAD_STATE.THREAD_ENDING Then
			Me.ThreadState = THREAD_STATE.THREAD_ENDING
			myShouldStop = True
			myAutoResetEvent.Set()

		End If
	End Sub

End Class
