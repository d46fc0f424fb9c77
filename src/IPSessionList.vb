''' <summary>
''' Keeps a lock-guarded collection of IPSession objects, keyed by connection ID, and lets callers
''' read or change one field of a session at a time. Every member takes SyncRoot, then either looks
''' up a single ID with Contains and Item or walks positions 1 through Count with ItemList, casting
''' each entry to IPSession and skipping Nothing entries. Each member catches its own exceptions and
''' reports them through ConnectionDelegate.EventExceptionError with connection -1, then returns its
''' default value, so callers never see a throw. Tag1 and Tag2 give a second way to find a session
''' besides its ID. IsClosing is the only member that removes entries, and it does so only after a
''' lookup has failed.
''' </summary>
Public Class IPSessionList
    Inherits IPCollection

    ''' <summary>
    ''' The delegate is passed to the base unchanged. The error and log calls in every member go
    ''' through the ConnectionDelegate member.
    ''' </summary>
    Public Sub New(ByVal delgate As IPConnectionDelegate)
        MyBase.New(delgate)
    End Sub

    ''' <summary>
    ''' Returns the IDs of connected sessions in position order. For example, entries [connected 4,
    ''' Nothing, idle 7, connected 9] give [4, 9]. If an error stops the scan partway, the IDs
    ''' gathered so far are still returned.
    ''' </summary>
    Public Function CurrentConnectionIDs() As ArrayList
        Dim connectionIDs As ArrayList = New ArrayList()
        Dim sess As IPSession
        ' Holding SyncRoot for the whole walk stops other code that locks SyncRoot from adding or
        ' removing entries while positions are being read.
        SyncLock SyncRoot
            Try
                For i As Int32 = 1 To MyBase.Count
                    ' CType throws if an entry is not an IPSession. The Catch then ends the whole
                    ' scan rather than skipping just that entry.
                    sess = CType(MyBase.ItemList(i), IPSession)
                    If Not sess Is Nothing Then
                        If sess.IsConnected Then
                            connectionIDs.Add(sess.ID)
                        End If
                    End If
                Next
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "CurrentConnectionIDs Error:" & ex.ToString)
            End Try
        End SyncLock
        Return connectionIDs
    End Function

    ''' <summary>
    ''' Counts sessions whose IsConnected is true, using the same scan as CurrentConnectionIDs. For
    ''' example, entries [connected, Nothing, not connected] give 1. If the scan fails, the count
    ''' reached so far is returned.
    ''' </summary>
    Public Function CurrentConnections() As Integer
        Dim connectedCount As Int32 = 0
        Dim sess As IPSession
        SyncLock SyncRoot
            Try
                For i As Int32 = 1 To MyBase.Count
                    sess = CType(MyBase.ItemList(i), IPSession)
                    If Not sess Is Nothing Then
                        If sess.IsConnected Then
                            connectedCount = connectedCount + 1
                        End If
                    End If
                Next
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "CurrentConnections Error:" & ex.ToString)
            End Try
        End SyncLock

        Return connectedCount
    End Function

    ''' <summary>
    ''' Negative IDs skip the lookup entirely. An unknown ID, a Nothing entry or an error all return
    ''' AUTHENTICATION_FAILED, so they look the same to the caller as a real failed login.
    ''' </summary>
    Public Function GetAuthenticationState(ByVal connectionID As Integer) As AUTHENTICATION_STATE
        Dim auth As AUTHENTICATION_STATE = AUTHENTICATION_STATE.AUTHENTICATION_FAILED
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    ' Contains is checked before Item is read. The AndAlso keeps Item from being
                    ' read for an ID that is not present. The later Is Nothing test repeats the
                    ' IsNothing check after the cast.
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        ' A non-IPSession entry makes CType throw InvalidCastException. The method
                        ' then returns the default value through the Catch.
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            auth = sess.AuthenticationState
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetAuthenticationState Error:" & ex.ToString)
        End Try

        Return auth
    End Function

    ''' <summary>
    ''' Uses the same lookup as GetAuthenticationState, but the fallback is OTHER_ERROR. An unknown
    ''' or negative ID therefore reads as OTHER_ERROR, not as a missing session.
    ''' </summary>
    Public Function GetAuthenticationErrorCode(ByVal connectionID As Integer) As LOGIN_RESPONSE_CODE
        Dim loginRC As LOGIN_RESPONSE_CODE = LOGIN_RESPONSE_CODE.OTHER_ERROR
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            loginRC = sess.AuthenticationErrorCode
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetAuthenticationErrorCode Error:" & ex.ToString)
        End Try

        Return loginRC
    End Function

    ''' <summary>
    ''' There is no negative-ID guard here, so the Contains lookup alone decides. An unknown ID or a
    ''' failure returns an empty string, which cannot be told apart from a session with an empty
    ''' ClientAddress.
    ''' </summary>
    Public Function GetClientAddress(ByVal connectionID As Integer) As String
        Dim addr As String = ""
        Try
            SyncLock SyncRoot
                If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                    Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                    If Not sess Is Nothing Then
                        addr = sess.ClientAddress
                    End If
                End If
            End SyncLock

        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetClientAddress Error:" & ex.ToString)
        End Try

        Return addr
    End Function

    ''' <summary>
    ''' Returns the ID of the first session, in position order, whose Tag1 and Tag2 both match; -1
    ''' means no match. VB string "=" treats Nothing and "" as equal, so a Nothing argument matches
    ''' a session whose tag is empty.
    ''' </summary>
    Public Function GetConnectionID(ByVal tag1 As String, ByVal tag2 As String) As Integer
        Dim connectionID As Integer = -1
        Try
            SyncLock SyncRoot
                Dim sess As IPSession = Nothing
                For i As Int32 = 1 To MyBase.Count
                    sess = CType(MyBase.ItemList(i), IPSession)
                    If Not sess Is Nothing Then
                        If sess.Tag1 = tag1 AndAlso sess.Tag2 = tag2 Then
                            ' The ID is returned whatever the session's connection state, so a
                            ' match may be a session that is closing or already closed.
                            connectionID = sess.ID
                            Exit For
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetConnectionID Error:" & ex.ToString)
        End Try

        Return connectionID
    End Function

    ''' <summary>
    ''' UNKWOWN is returned for a negative ID, an unknown ID, a Nothing entry or an error.
    ''' </summary>
    Public Function GetConnectionType(ByVal connectionID As Integer) As CONNECTION_TYPE
        Dim connectionType As CONNECTION_TYPE = CONNECTION_TYPE.UNKWOWN
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            connectionType = sess.ConnectionType
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetConnectionType Error:" & ex.ToString)
        End Try

        Return connectionType
    End Function

    ''' <summary>
    ''' Returns whatever SetCustomObject last stored, or Nothing when the ID is missing or the
    ''' lookup fails. A stored Nothing and a missing session look the same.
    ''' </summary>
    Public Function GetCustomObject(ByVal connectionID As Integer) As Object
        Dim customObject As Object = Nothing
        Try
            SyncLock SyncRoot
                If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                    Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                    If Not sess Is Nothing Then
                        customObject = sess.CustomObject
                    End If
                End If
            End SyncLock

        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetCustomObject Error:" & ex.ToString)
        End Try

        Return customObject
    End Function

    ''' <summary>
    ''' As the Default property, this lets callers write list(id) to get the session's IPAddress. An
    ''' empty string means the session was not found or an error occurred.
    ''' </summary>
    Default Public ReadOnly Property GetIPAddress(ByVal connectionID As Integer) As String
        Get
            Dim addr As String = ""
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            addr = sess.IPAddress
                        End If
                    End If
                End SyncLock

            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "GetIPAddress Error:" & ex.ToString)
            End Try

            Return addr
        End Get
    End Property

    ''' <summary>
    ''' PROTOCOL_TYPE.UNDEFINED doubles as the not-found result. A negative ID returns it without
    ''' taking the lock.
    ''' </summary>
    Public Function GetProtocolType(ByVal connectionID As Integer) As PROTOCOL_TYPE
        Dim protocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            protocolType = sess.ProtocolType
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetProtocolType Error:" & ex.ToString)
        End Try

        Return protocolType
    End Function

    ''' <summary>
    ''' SECURITY_LEVEL.UNDEFINED is returned for negative or unknown IDs and on error, just as
    ''' GetProtocolType falls back to UNDEFINED.
    ''' </summary>
    Public Function GetSecurityLevel(ByVal connectionID As Integer) As SECURITY_LEVEL
        Dim securityLevel As SECURITY_LEVEL = SECURITY_LEVEL.UNDEFINED
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            securityLevel = sess.SecurityLevel
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetSecurityLevel Error:" & ex.ToString)
        End Try

        Return securityLevel
    End Function

    ''' <summary>
    ''' Reads the session's SendMessageBufferCount. 0 is returned both when nothing is queued and
    ''' when the ID is unknown.
    ''' </summary>
    Public Function GetSendMessageCount(ByVal connectionID As Integer) As Integer
        Dim msgCount As Integer = 0
        Try
            SyncLock SyncRoot
                If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                    Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                    If Not sess Is Nothing Then
                        msgCount = sess.SendMessageBufferCount
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetSendMessageCount Error:" & ex.ToString)
        End Try

        Return msgCount
    End Function

    ''' <summary>
    ''' The optional connectionID defaults to -1, which the &gt;= 0 guard rejects. A call that gives
    ''' only a key therefore always returns an empty string.
    ''' </summary>
    Public Function GetValue(ByVal key As String, Optional ByVal connectionID As Integer = -1) As String
        Dim value As String = ""
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            ' Checking ContainsKey first means a missing key leaves value as "".
                            ' An empty stored value returns the same "".
                            If sess.KeyValues.ContainsKey(key) Then
                                value = sess.KeyValues.Item(key)
                            End If
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "GetValue Error:" & ex.ToString)
        End Try
        Return value
    End Function

    ''' <summary>
    ''' A connectionID of exactly -1 asks whether any session is connected. Any other value,
    ''' including other negatives, is looked up directly. Unlike IsConnecting, this parameter has no
    ''' default. An unknown ID returns False.
    ''' </summary>
    Public Function IsConnected(ByVal connectionID As Integer) As Boolean
        Dim connected As Boolean
        Try
            If connectionID = -1 Then
                SyncLock SyncRoot
                    For i As Int32 = 1 To MyBase.Count
                        Dim sess As IPSession = CType(MyBase.ItemList(i), IPSession)
                        If Not sess Is Nothing Then
                            If sess.IsConnected Then
                                ' Return from inside SyncLock still releases SyncRoot, because the
                                ' language exits the lock block on any exit path.
                                Return True
                            End If
                        End If
                    Next
                End SyncLock
            Else
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            connected = sess.IsConnected
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "IsConnected Error:" & ex.ToString)
        End Try
        Return connected
    End Function

    ''' <summary>
    ''' With the default -1, returns True if any session is connecting. Otherwise returns the named
    ''' session's IsConnecting, or False if it is absent.
    ''' </summary>
    Public Function IsConnecting(Optional ByVal connectionID As Integer = -1) As Boolean
        Dim connecting As Boolean = False
        Try
            If connectionID = -1 Then
                SyncLock SyncRoot
                    For i As Int32 = 1 To MyBase.Count
                        Dim sess As IPSession = CType(MyBase.ItemList(i), IPSession)
                        If Not sess Is Nothing Then
                            If sess.IsConnecting Then
                                Return True
                            End If
                        End If
                    Next
                End SyncLock
            Else
                SyncLock SyncRoot
                    ' Only Contains is tested here. A Nothing entry is still stopped by the Is
                    ' Nothing check that follows the cast.
                    If MyBase.Contains(connectionID) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            connecting = sess.IsConnecting
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "IsConnecting Error:" & ex.ToString)
        End Try
        Return connecting
    End Function

    ''' <summary>
    ''' Only the first session matching both tags is examined. If an earlier match is not
    ''' connecting, the result is False even when a later match is connecting.
    ''' </summary>
    Public Function IsConnectingTag(ByVal tag1 As String, ByVal tag2 As String) As Boolean
        Dim connecting As Boolean = False
        Try
            SyncLock SyncRoot
                Dim sess As IPSession = Nothing
                For i As Int32 = 1 To MyBase.Count
                    sess = CType(MyBase.ItemList(i), IPSession)
                    If Not sess Is Nothing Then
                        If sess.Tag1 = tag1 AndAlso sess.Tag2 = tag2 Then
                            connecting = sess.IsConnecting
                            Exit For
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "IsConnectingTag Error:" & ex.ToString)
        End Try
        Return connecting
    End Function

    ''' <summary>
    ''' With -1, returns True if any session is closing. Otherwise returns the named session's
    ''' IsClosing. On any error, the method also sweeps Nothing entries out of the collection before
    ''' returning.
    ''' </summary>
    Public Function IsClosing(Optional ByVal connectionID As Integer = -1) As Boolean
        Dim sess As IPSession
        ' pos records the last step reached, so the error report shows where the lookup failed.
        ' For example, a throw from the CType after pos = 5 is reported as "pos 5".
        Dim pos As Integer = 0
        Dim closing As Boolean = False
        Try
            If connectionID = -1 Then
                ' pos = 1 marks the scan over all sessions, as opposed to the single-ID path that
                ' starts at 2.
                pos = 1
                SyncLock SyncRoot
                    For i As Int32 = 1 To MyBase.Count
                        sess = CType(MyBase.ItemList(i), IPSession)
                        If Not sess Is Nothing Then
                            If sess.IsClosing Then
                                closing = True
                                Return True
                            End If
                        End If
                    Next
                End SyncLock
            Else
                pos = 2
                SyncLock SyncRoot
                    pos = 3
                    If MyBase.Contains(connectionID) Then
                        pos = 4
                        If Not IsNothing(MyBase.Item(connectionID)) Then
                            pos = 5
                            sess = CType(MyBase.Item(connectionID), IPSession)
                            pos = 6
                            If Not sess Is Nothing Then
                                pos = 7
                                closing = sess.IsClosing
                                pos = 8
                            End If
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ' closing still holds whatever was set before the throw, normally False, and that
            ' value is returned after the cleanup below.
            ConnectionDelegate.EventExceptionError(-1, "IsClosing Error pos " + pos.ToString + ":" + ex.ToString)
            Try
                ConnectionDelegate.EventLogMessage(-1, "IsClosing: removing empty session")
' Cleanup after a failed lookup. Any Nothing entry is removed. The scan holds SyncRoot.
                SyncLock SyncRoot
' The For end value is fixed when the loop starts. Because a removal can change Count, the scan
' restarts from position 1 after each removal instead of carrying on with a stale bound.
redo:
                    For i As Int32 = 1 To MyBase.Count
                        If (IsNothing(MyBase.ItemList(i))) Then
                            ConnectionDelegate.EventLogMessage(-1, "IsClosing: removing empty session do for session #" + i.ToString)
                            ' The removal runs under the same SyncRoot lock as all lookups, so no
                            ' other locked member sees a half-cleaned list.
                            MyBase.RemoveItem(i)
                            ConnectionDelegate.EventLogMessage(-1, "IsClosing: removing empty session done for session #" + i.ToString)
                            ' Jumping back to redo re-enters the For, re-reading Count. Removing
                            ' two Nothing entries takes three passes: two that remove one entry
                            ' each, then one that finds none.
                            GoTo redo
                        End If
                    Next
                End SyncLock
                ' This message is logged even when no Nothing entry was found, because a failed
                ' lookup always runs the sweep.
                ConnectionDelegate.EventLogMessage(-1, "IsClosing: removing empty session finished")
            Catch ex2 As Exception
                ConnectionDelegate.EventExceptionError(-1, "IsClosing removing empty session failed:" & ex2.ToString)

            End Try
        End Try


        Return closing
    End Function

    ''' <summary>
    ''' Mirrors IsConnectingTag but reads IsClosing. Only the first session matching both tags is
    ''' checked, and False is returned when none match.
    ''' </summary>
    Public Function IsClosingTag(ByVal tag1 As String, ByVal tag2 As String) As Boolean
        Dim closing As Boolean = False
        Try
            SyncLock SyncRoot
                Dim sess As IPSession = Nothing
                For i As Int32 = 1 To MyBase.Count
                    sess = CType(MyBase.ItemList(i), IPSession)
                    If Not sess Is Nothing Then
                        If sess.Tag1 = tag1 AndAlso sess.Tag2 = tag2 Then
                            closing = sess.IsClosing
                            Exit For
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "IsClosingTag Error:" & ex.ToString)
        End Try
        Return closing
    End Function

    ''' <summary>
    ''' The result starts as True. An empty list, an unknown ID or an error therefore all report
    ''' disconnected.
    ''' </summary>
    Public Function IsDisconnected(Optional ByVal connectionID As Integer = -1) As Boolean
        Dim disconnected As Boolean = True
        Try
            If connectionID = -1 Then
                SyncLock SyncRoot

                    For i As Int32 = 1 To MyBase.Count
                        Dim sess As IPSession = CType(MyBase.ItemList(i), IPSession)
                        If Not sess Is Nothing Then
                            ' A session counts as active if it is connecting, connected or
                            ' closing. For example, a list holding only a closing session gives
                            ' False. Or evaluates all three properties, with no short-circuit.
                            If sess.IsConnecting Or sess.IsConnected Or sess.IsClosing Then
                                disconnected = False
                                Exit For
                            End If
                        End If
                    Next
                End SyncLock
            Else
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            If sess.IsConnecting Or sess.IsConnected Or sess.IsClosing Then
                                disconnected = False
                            End If
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "IsDisconnected Error:" & ex.ToString)
        End Try
        Return disconnected
    End Function

    ''' <summary>
    ''' The getter returns -1 when the session is missing or an error occurs. The setter does
    ''' nothing for an unknown ID, so a write can be lost without any report.
    ''' </summary>
    Public Property LastConnectTicks(ByVal connectionID As Integer) As Integer
        Get
            Dim lastConnected As Integer = -1
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            lastConnected = sess.TimeStampConnected
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Get LastConnectTicks Error:" & ex.ToString)
            End Try

            Return lastConnected
        End Get
        Set(ByVal value As Integer)
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            sess.TimeStampConnected = value
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Set LastConnectTicks Error:" & ex.ToString)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as LastConnectTicks, but for TimeStampLastResponse. -1 on read means not found,
    ''' and writes to unknown IDs are dropped.
    ''' </summary>
    Public Property LastResponseTicks(ByVal connectionID As Integer) As Integer
        Get
            Dim lastResponse As Integer = -1
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            lastResponse = sess.TimeStampLastResponse
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Get LastResponseTicks Error:" & ex.ToString)
            End Try

            Return lastResponse
        End Get
        Set(ByVal value As Integer)
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            sess.TimeStampLastResponse = value
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Set LastResponseTicks Error:" & ex.ToString)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Both values are handed to the session's own SetAuthenticationState in a single call under
    ''' SyncRoot. A reader using GetAuthenticationState and GetAuthenticationErrorCode cannot see
    ''' one value updated without the other. Negative IDs are ignored.
    ''' </summary>
    Public Sub SetAuthenticationState(ByVal connectionID As Integer, ByVal authenticationState As AUTHENTICATION_STATE, ByVal authenticationErrorCode As LOGIN_RESPONSE_CODE)
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            sess.SetAuthenticationState(authenticationState, authenticationErrorCode)
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "SetAuthenticationState Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stores any object, including Nothing, on the session for later retrieval by GetCustomObject.
    ''' There is no negative-ID guard, so the Contains lookup alone decides.
    ''' </summary>
    Public Sub SetCustomObject(ByVal connectionID As Integer, ByVal obj As Object)
        Try
            SyncLock SyncRoot
                If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                    Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                    If Not sess Is Nothing Then
                        sess.CustomObject = obj
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "SetCustomObject Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Negative IDs are ignored. For a found session, the new value replaces ProtocolType, and the
    ''' change may be logged first, as the comment below describes.
    ''' </summary>
    Public Sub SetProtocolType(ByVal connectionID As Integer, ByVal protocolType As PROTOCOL_TYPE)
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            ' The change is logged before the assignment so that the old value is
                            ' still readable. Logging happens only at DEBUG_BYTES or above.
                            If ConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then _
                            ConnectionDelegate.EventLogMessage(connectionID, "ProtocolType changed from " & sess.ProtocolType & " to " & protocolType)
                            sess.ProtocolType = protocolType
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "SetProtocolType Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Negative or unknown IDs are skipped silently. Nothing is logged, unlike SetProtocolType.
    ''' </summary>
    Public Sub SetSecurityLevel(ByVal connectionID As Integer, ByVal securityLevel As SECURITY_LEVEL)
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            sess.SecurityLevel = securityLevel
                        End If

                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "SetSecurityLevel Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The Integer argument is stored as-is in the session's RandomDataTicks. Negative IDs are
    ''' ignored.
    ''' </summary>
    Public Sub EnableRandomData(ByVal connectionID As Integer, ByVal supportsRandomData As Integer)
        Try
            If connectionID >= 0 Then
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            sess.RandomDataTicks = supportsRandomData
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "SetSecurityLevel Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the key if it is new, otherwise overwrites it. For example, SetValue("a","1",3) then
    ''' SetValue("a","2",3) leaves GetValue("a",3) = "2". With the default -1, the write happens
    ''' only if the base collection reports Contains(-1).
    ''' </summary>
    Public Sub SetValue(ByVal key As String, ByVal value As String, Optional ByVal connectionID As Integer = -1)
        Try
            SyncLock SyncRoot
                If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                    Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                    If Not sess Is Nothing Then
                        If sess.KeyValues.ContainsKey(key) Then
                            sess.KeyValues.Item(key) = value
                        Else
                            sess.KeyValues.Add(key, value)
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ConnectionDelegate.EventExceptionError(-1, "SetValue Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The getter returns "" for an unknown ID. Changing Tag1 changes which session
    ''' GetConnectionID, IsConnectingTag and IsClosingTag find for a given tag pair.
    ''' </summary>
    Public Property Tag1(ByVal connectionID As Integer) As String
        Get
            Dim tag As String = ""
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            tag = sess.Tag1
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Get Tag1 Error:" & ex.ToString)
            End Try

            Return tag
        End Get
        Set(ByVal value As String)
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            sess.Tag1 = value
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Set Tag1 Error:" & ex.ToString)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Tag1. A tag-pair lookup needs both tags to match, so both must be set before a
    ''' session can be found by tag.
    ''' </summary>
    Public Property Tag2(ByVal connectionID As Integer) As String
        Get
            Dim tag As String = ""
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            tag = sess.Tag2
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Get Tag2 Error:" & ex.ToString)
            End Try

            Return tag
        End Get
        Set(ByVal value As String)
            Try
                SyncLock SyncRoot
                    If MyBase.Contains(connectionID) AndAlso Not IsNothing(MyBase.Item(connectionID)) Then
                        Dim sess As IPSession = CType(MyBase.Item(connectionID), IPSession)
                        If Not sess Is Nothing Then
                            sess.Tag2 = value
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ConnectionDelegate.EventExceptionError(-1, "Set Tag2 Error:" & ex.ToString)
            End Try
        End Set
    End Property

End Class
