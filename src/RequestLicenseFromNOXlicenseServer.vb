Imports System.Threading

''' <summary>
''' Fetches a license file from a remote license server on a background thread and reports it back
''' through two events. RequestLicenseFile stores the application details and starts
''' GetLicenseFromCPU, which connects and waits up to about ten seconds while the client's event
''' handlers carry out the exchange. Once connected, the handler sends a "GLF" request. Each
''' received packet is unwrapped by CheckReceivedMessage and dispatched on its three-letter command,
''' and a "GSI" command is answered with the stored details through SendLicenseServer. Both
''' directions derive their keys from the current local date, so the keys change when the date
''' changes.
''' </summary>
<Microsoft.VisualBasic.ComClass("822E47CF-905B-4f59-94F6-ACA19560671E", "22f7a062-df2e-4a63-b42b-e384fe5ca679", "a223a590-e289-45d5-93db-2af8ace2e8d6")> Public Class RequestLicenseFromNOXlicenseServer


    '// Class Id 
    Public Const ClassId As String = "822E47CF-905B-4f59-94F6-ACA19560671E"
    '// Interface Id 
    Public Const InterfaceId As String = "22f7a062-df2e-4a63-b42b-e384fe5ca679"
    '// Event Id 
    Public Const EventsId As String = "a223a590-e289-45d5-93db-2af8ace2e8d6"

    ''' <summary>
    ''' Also raised with "ERROR:Connection failed" when connecting fails, so handlers must tell that
    ''' text apart from a license.
    ''' </summary>
    Public Event LicenseFileReceived(ByVal licenseFile As String)
    Public Event LockLicenseFileReceived(ByVal licenseFile As String)


    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive this client's connection and packet
    ''' events.
    ''' </summary>
    WithEvents IPlicenseServer As IPClient
    Dim myTCPParams As IPParams = Nothing

    Private Const LORVITOR_UPDATE_DOMAIN = "license.example"
    Private Const PCIF_PORT As Integer = 8777

    ''' <summary>
    ''' Set when the connection is established and used as the target of every Send.
    ''' </summary>
    Private myActiveConnectionID As Integer
    ''' <summary>
    ''' Filled by RequestLicenseFile and sent to the server only when it asks with "GSI".
    ''' </summary>
    Private myApplicationName, myApplicationVersion, myInfo As String

    ''' <summary>
    ''' Guards one-time creation of the client and its parameters, so later requests reuse them.
    ''' </summary>
    Private myIsInitialized As Boolean
    Private myGetterThread As System.Threading.Thread


    ''' <summary>
    ''' Returns at once, and the result arrives later through LicenseFileReceived or
    ''' LockLicenseFileReceived. A background thread does not keep the process alive.
    ''' </summary>
    Public Sub RequestLicenseFile(ByVal applicationName As String, ByVal applicationVersion As String, ByVal info As String)
        myApplicationName = applicationName
        myApplicationVersion = applicationVersion
        myInfo = info
        myGetterThread = New System.Threading.Thread(AddressOf Me.GetLicenseFromCPU)
        myGetterThread.IsBackground = True
        myGetterThread.Start()
    End Sub

    Public Sub GetLicenseFromCPU()

        If Not myIsInitialized Then
            IPlicenseServer = New IPClient
            IPlicenseServer.InitIPClient(1)

            myTCPParams = New IPParams
            myTCPParams.Init(0, "", SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE, SECURITY_LEVEL.UNDEFINED, True, 0)

            myTCPParams.ResponseTimeout = 8
            myTCPParams.ReceiveByteArray = False

            myTCPParams.Port = PCIF_PORT
            myTCPParams.IPAddress = LORVITOR_UPDATE_DOMAIN
            ' Transport protection stays at plaintext, and message content is protected by the
            ' key-based encryption in SendLicenseServer and CheckReceivedMessage.
            myTCPParams.ConnectSecurityLevel = SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT
            myTCPParams.UpgradeSecurityLevel = SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT

            myIsInitialized = True
        End If

        IPlicenseServer.Connect(myTCPParams)
        ' Polls once a second and leaves once more than 10 whole seconds have passed, about 11
        ' sleeps, or earlier if the link drops. Abs makes the order of the DateDiff arguments
        ' irrelevant.
        Dim startConn As Date = Now
        Do While (IPlicenseServer.IsConnected Or IPlicenseServer.IsConnecting)
            Thread.Sleep(1000)
            If Math.Abs(DateDiff(DateInterval.Second, Now, startConn)) > 10 Then
                Exit Do
            End If
        Loop
        ' Runs whether the loop ended by timeout or by the server closing the link.
        IPlicenseServer.Disconnect(-1)

    End Sub

    Public Function CurrentUserName() As String
        Return Environment.UserName
    End Function

    Public Function CurrentDomainName() As String
        Return Environment.UserDomainName
    End Function

    Public Function CurrentMachineName() As String
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' CurrentCulture is the formatting culture, which can differ from the Windows display
    ''' language.
    ''' </summary>
    Public Function CurrentWindowsLanguage() As String
        Return System.Globalization.CultureInfo.CurrentCulture.DisplayName
    End Function

    Private Sub SendLicenseServer(ByVal whatToSend As String)
        ' When not connected, the message is dropped without any error.
        If IPlicenseServer.IsConnected Then
            Dim xx As Integer
            Dim XCRC, Xsum, XSKEY, XKEY, Ss As String

            ' The key source embeds today's day, month and year, so it changes with the local
            ' date.
            Ss = "=jN01*x" & Now.Day & "t&" & Now.Month & ")'f" & Now.Year & "jE+"

            For xx = 3 To Len(Ss)
                Mid(Ss, xx, 1) = NOXclass.lorvitorChr(NOXclass.lorvitorAsc(Mid(Ss, xx, 1)) Xor xx + 12)
            Next
            Mid(Ss, 6, 1) = NOXclass.lorvitorChr((NOXclass.lorvitorAsc(Mid(Ss, 9, 1)) + 322) Mod 256)
            XCRC = DllGlobal.Lorvitor.GetMD5(Ss & "12hell")
            XKEY = DllGlobal.Lorvitor.EncryptWithKey12(Ss, Now.Year * 2, Now.Day * 122, Now.Month * 3, Val("&H" & Mid(XCRC, 5, 5)), Val("&H" & Mid(XCRC, 6, 4)), Val("&H" & Mid(XCRC, 12, 3)), Val("&H" & Mid(XCRC, 3, 6)), Val("&H" & Mid(XCRC, 3, 8)) - 1, Val("&H" & Mid(XCRC, 8, 6)), Val("&H" & Mid(XCRC, 9, 3)), Val("&H" & Mid(XCRC, 5, 5)), 349578387)
            XSKEY = ""
            ' Keeps digits 9 to 16 of the tick count as an 8-character prefix. For example, ticks
            ' 638000000012345678 give "6380000000123456" after Left 16, then "00123456".
            Xsum = Left(Format(Now.Ticks, "0000000000000000"), 16)
            Xsum = Right(Xsum, 8)
            whatToSend = Xsum & whatToSend
            ' The reversed copy goes in front of the forward text, and the receiver keeps only the
            ' second half.
            For xx = Len(whatToSend) To 1 Step -1 'Invert
                XSKEY = XSKEY & Mid(whatToSend, xx, 1)
            Next

            whatToSend = FAFLStatic.EvreFenEncoding.EncodeToBase64String2String(DllGlobal.Lorvitor.CompressZIP(XSKEY & whatToSend))
            ' The outgoing order is compress, Base64, then encrypt with the daily key.
            XCRC = DllGlobal.Lorvitor.EncryptWithKey(whatToSend, XKEY)
            IPlicenseServer.Send(myActiveConnectionID, XCRC)
        End If

    End Sub

    Private Sub IPlicenseServer_IPConnectionClosed(ByVal connectionID As Integer) Handles IPlicenseServer.IPConnectionClosed


    End Sub

    Private Sub IPlicenseServer_IPConnectionFailed(ByVal connectionID As Integer, ByVal errorMessage As String) Handles IPlicenseServer.IPConnectionFailed
        RaiseEvent LicenseFileReceived("ERROR:Connection failed")
    End Sub

    Private Sub IPlicenseServer_IPPacketReceived(ByVal connectionID As Integer, ByVal packet As String) Handles IPlicenseServer.IPPacketReceived
        Call CheckReceivedMessage(packet)
    End Sub

    Private Sub CheckReceivedMessage(ByVal recMsg As String)
        Dim j As Integer
        Dim SKEY, XCRC, dupabook, whatList As String
        Dim Ss As String
        ' The receive key uses different XOR offsets, multipliers and hash suffix than the send
        ' key, so each direction has its own daily key.
        Ss = "=jN01*x" & Now.Day & "t&" & Now.Month & ")'f" & Now.Year & "jE+"
        For j = 3 To 6 ' Protect against cracking...
            Mid(Ss, j, 1) = NOXclass.lorvitorChr(NOXclass.lorvitorAsc(Mid(Ss, j, 1)) Xor j)
        Next
        Mid(Ss, 6, 1) = NOXclass.lorvitorChr((NOXclass.lorvitorAsc(Mid(Ss, 9, 1)) + 322) Mod 256)

        XCRC = DllGlobal.Lorvitor.GetMD5(Ss & "12hello")
        SKEY = DllGlobal.Lorvitor.EncryptWithKey12(Ss, Now.Year * 5, Now.Day * 112, Now.Month * 4, Val("&H" & Mid(XCRC, 3, 5)), Val("&H" & Mid(XCRC, 6, 4)), Val("&H" & Mid(XCRC, 12, 3)), Val("&H" & Mid(XCRC, 3, 6)), Val("&H" & Mid(XCRC, 3, 8)) - 1, Val("&H" & Mid(XCRC, 8, 6)), Val("&H" & Mid(XCRC, 9, 3)), Val("&H" & Mid(XCRC, 5, 5)), 349578387)
        ' Unwraps with Base64, decryption, a second Base64 step, then decompression.
        recMsg = FAFLStatic.EvreFenEncoding.DecodeFromBase64(recMsg)
        whatList = DllGlobal.Lorvitor.DecryptWithKey(recMsg, SKEY)
        whatList = FAFLStatic.EvreFenEncoding.DecodeFromBase64(whatList)
        whatList = DllGlobal.Lorvitor.DeCompress(whatList, "")


        ' The right half is the forward copy, and dropping 8 more characters removes the tick
        ' prefix. For example, "00123456LICabc" reversed and prepended makes 28 characters, so
        ' Right 14 restores it and Right 6 leaves "LICabc".
        whatList = Right(whatList, Len(whatList) / 2)
        whatList = Right(whatList, Len(whatList) - 8)
        Dim cmd As String = Left(whatList, 3)
        If cmd = "LIC" Then
            ' The text after the command is Base64, and its first three decoded characters are
            ' skipped.
            dupabook = Right(whatList, Len(whatList) - 3)
            dupabook = FAFLStatic.EvreFenEncoding.DecodeFromBase64(dupabook)
            RaiseEvent LicenseFileReceived(Mid(dupabook, 4))
        ElseIf cmd = "LID" Then
            dupabook = Right(whatList, Len(whatList) - 3)
            dupabook = FAFLStatic.EvreFenEncoding.DecodeFromBase64(dupabook)
            RaiseEvent LockLicenseFileReceived(Mid(dupabook, 4))
        ElseIf cmd = "GSI" Then
            ' The reply joins name and version directly, then adds "/" and the info.
            SendLicenseServer(myApplicationName & myApplicationVersion & "/" & myInfo)
        ElseIf cmd = "END" Then
            ' A failure on close is ignored, and unknown commands get no action.
            Try
                Call IPlicenseServer.Close()
            Catch ex As Exception
                'Do nothing, and forget about it
            End Try
        End If

    End Sub

    Private Sub IPlicenseServer_IPConnectionEstablished(ByVal connectionID As Integer, ByVal paddress As String) Handles IPlicenseServer.IPConnectionEstablished
        ' Pauses 200 ms, records the connection, switches it to raw frames, then starts the
        ' exchange.
        Thread.Sleep(200)
        myActiveConnectionID = connectionID
        IPlicenseServer.SetProtocolType(connectionID, PROTOCOL_TYPE.RAW_FRAME)
        SendLicenseServer("GLF")
    End Sub

End Class
