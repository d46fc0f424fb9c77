' Builds and parses the text messages of the PCIF protocol. Each request is a command character
' followed by fields. Each response parser reads a result code from character 2 and, unless that
' code equals the failed code, fills its ByRef outputs from fixed positions and from
' separator-split tails. Single-byte fields go through lorvitorChr and lorvitorAsc, which convert
' via Encoding.Default. Multi-character numbers go out through Make2 or Make4 and come back
' through Dec2 or Dec4. The shared flag myUseDEculture makes each of the four string-byte
' converters switch culture around its conversion, and the shared constructor prepares the padding
' table and the client cipher once for all instances.
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Text
Imports System.Collections.Concurrent

#Region "Delegates etc..."
#End Region

<ClassInterface(ClassInterfaceType.AutoDual), Guid("F123E88F-AD38-4a9a-9A69-0F8DC0EDB4E3")> Partial Public Class NOXclass
    Implements INOXClass
    Implements IDisposable

#Region "Private Member Variables"

    Private Shared myStartDate As Date
    ''' <summary>
    ''' dd.MM.yy writes a two-digit year; TIME_DATE_FORMAT_LANG differs only in writing the year
    ''' with four digits.
    ''' </summary>
    Public Const TIME_DATE_FORMAT As String = "dd.MM.yy HH:mm:ss"
    Public Const TIME_DATE_FORMAT_LANG As String = "dd.MM.yyyy HH:mm:ss"

    Public Const LORVITOR_ALL As Integer = 9999

    Private Const MAX_LANG As Byte = 20

    Public Const DLL_VERSION As Byte = 3

    ''' <summary>
    ''' Chr(0) to Chr(9) as constants: the PCIF result codes use CHR0 to CHR6, CHR2 and CHR3 double
    ''' as frame start and end, and CHR3 and CHR9 serve as field separators in the messages below.
    ''' </summary>
    Public Const CHR0 As String = Chr(0)
    Public Const CHR1 As String = Chr(1)
    Public Const CHR2 As String = Chr(2)
    Public Const CHR3 As String = Chr(3)
    Public Const CHR4 As String = Chr(4)
    Public Const CHR5 As String = Chr(5)
    Public Const CHR6 As String = Chr(6)
    Public Const CHR7 As String = Chr(7)
    Public Const CHR8 As String = Chr(8)
    Public Const CHR9 As String = Chr(9)

    Public Const MAX_INPS As Integer = 5000
    Private ReadOnly myIn4Wert() As Single
    Private Shared myClientBlowfish As IPBlowfish.Blowfish
    Private Shared myClientBlowfishCrypto As IPBlowfish.BlowfishCrypto

    Private Shared myIphoneClientBlowfish As IPBlowfish.Blowfish
    Private Shared myIphoneClientBlowfishCrypto As IPBlowfish.BlowfishCrypto
    Private Shared mySystemTicks As Integer
    Private Shared mySystemTickCounterStarted As Boolean
    Private Shared mySecondsSince2000Now As Integer
    Private Shared myThreadSystemTicks As System.Threading.Thread

    ' Disposed-Variable, um dieses Klasse zu dispose
    Private myMDisposed As Boolean

    Private Shared myEvreFenDebug As IEvreFenDebug
    ''' <summary>
    ''' When True, BytesToString (both overloads), StringToBytes and StringToBytesVB6 wrap their
    ''' Encoding.Default call between clsCultureInfo.SetupGermanCultureInfo and
    ''' clsCultureInfo.RestoreCultureInfo.
    ''' </summary>
    Private Shared myUseDEculture As Boolean
    Private myLevelText As String

    Private Const HASH_HASH_SIZE As Byte = 16
    Private Const HASH_SALT_SIZE As Byte = 16
    Private Const HASH_INTERATIONS As Integer = 1000

    ''' <summary>
    ''' Nine entries, indexes 0 to 8, filled once by the shared constructor.
    ''' </summary>
    Private Shared ReadOnly mySpad(8) As String

    ''' <summary>
    ''' mySpad(n) is n times Chr(n), the padding EncryptString adds and DecryptString strips; the
    ''' client cipher uses the static key.
    ''' </summary>
    Shared Sub New()
        For i As Integer = 0 To 8
            mySpad(i) = StrDup(i, Chr(i))
        Next
        myClientBlowfish = New IPBlowfish.Blowfish(IPBlowfish.StaticKey)
        myClientBlowfishCrypto = New IPBlowfish.BlowfishCrypto(myClientBlowfish)
    End Sub
#End Region

#Region "PubliC props"
    Public ReadOnly Property DLLversion As String
        Get
            Dim assemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName()
            Return assemblyVersion.Version.Major.ToString & "." & assemblyVersion.Version.Minor.ToString & "." & assemblyVersion.Version.Build.ToString
        End Get
    End Property
#End Region

#Region "Byte To String, bytes are really choosen out of the actual encoded char sets!"
    ''' <summary>
    ''' Decodes the whole array with the default code page; the array is only read, even though it
    ''' is passed ByRef.
    ''' </summary>
    Public Shared Function BytesToString(ByRef bytes() As Byte) As String
        If myUseDEculture = True Then
            clsCultureInfo.SetupGermanCultureInfo()
        End If
        BytesToString = System.Text.Encoding.Default.GetString(bytes, 0, bytes.Length)
        If myUseDEculture = True Then
            clsCultureInfo.RestoreCultureInfo()
        End If
    End Function

    ''' <summary>
    ''' index and count go straight to GetString, so they must lie within the array or GetString
    ''' throws an ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function BytesToString(ByRef bytes() As Byte, ByVal index As Integer, ByVal count As Integer) As String
        If myUseDEculture = True Then
            clsCultureInfo.SetupGermanCultureInfo()
        End If
        BytesToString = System.Text.Encoding.Default.GetString(bytes, index, count)
        If myUseDEculture = True Then
            clsCultureInfo.RestoreCultureInfo()
        End If
    End Function

    ''' <summary>
    ''' Reverse of BytesToString under the same code page; with a single-byte code page each
    ''' character becomes exactly one byte, which is what lorvitorAsc takes as b(0).
    ''' </summary>
    Public Shared Function StringToBytes(ByVal value As String) As Byte()
        If myUseDEculture = True Then
            clsCultureInfo.SetupGermanCultureInfo()
        End If
        StringToBytes = System.Text.Encoding.Default.GetBytes(value)
        If myUseDEculture = True Then
            clsCultureInfo.RestoreCultureInfo()
        End If
    End Function

    ''' <summary>
    ''' Instance twin of StringToBytes with the same body; being non-Shared, it is reachable through
    ''' the class interface by COM callers.
    ''' </summary>
    Public Function StringToBytesVB6(ByVal value As String) As Byte()
        If myUseDEculture = True Then
            clsCultureInfo.SetupGermanCultureInfo()
        End If
        StringToBytesVB6 = System.Text.Encoding.Default.GetBytes(value)
        If myUseDEculture = True Then
            clsCultureInfo.RestoreCultureInfo()
        End If
    End Function
#End Region

#Region "alternative string and byte handling"

#Region " lorvitorChr(ByVal B as Byte) As String"
    ''' <summary>
    ''' returns the string of the characters of the byte
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>LORVITOR4, byte count 1</remarks>
    Public Shared Function lorvitorChr(ByVal value As Byte) As String
        ' The byte is decoded with Encoding.Default, so values above 127 map through the system
        ' code page. lorvitorAsc gives the same byte back only where the same single-byte code page
        ' is in use.
        Dim b(0) As Byte
        b(0) = value
        Return BytesToString(b)
    End Function
#End Region

#Region "asc(ByVal zeichen As String) As Byte"
    ''' <summary>
    ''' Encodes the whole string and returns only its first byte, so "AB" gives 65 and an empty
    ''' string gives 0. The parsers pass one-character Mid slices, and a slice past the end of a
    ''' response is empty, so it reads as 0.
    ''' </summary>
    Public Shared Function lorvitorAsc(ByVal inputString As String) As Byte
        If Len(inputString) > 0 Then
            Dim b() As Byte = StringToBytes(inputString)
            Return b(0)
        Else
            Return 0
        End If
    End Function
#End Region

#Region "MMI Operations"
    ''' <summary>
    ''' Operation codes for MMI commands; the values 3 to 7 have no name here.
    ''' </summary>
    Public Const MMI_SET_OP As Byte = 1
    Public Const MMI_UNSET_OP As Byte = 2
    Public Const MMI_FIXECODE_OP As Byte = 8
    Public Const MMI_AUTO_OP As Byte = 9
#End Region

#End Region

#Region "Structure state defintions"
    ''' <summary>
    ''' Input state codes run from 0 to 4, with 9 for unknown; the output states below reuse 0 to 2
    ''' and 9.
    ''' </summary>
    Public ReadOnly Property Input_State_Close As Byte
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Input_State_Open As Byte
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Input_State_SabOpen As Byte
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Input_State_SabClose As Byte
        Get
            Return 3
        End Get
    End Property


    Public ReadOnly Property Input_State_Open2 As Byte
        Get
            Return 4
        End Get
    End Property
    Public ReadOnly Property Input_State_Unknown As Byte
        Get
            Return 9
        End Get
    End Property

    Public ReadOnly Property Output_State_Off As Byte
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Output_State_On As Byte
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Output_State_Blink As Byte
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Output_State_Unknown As Byte
        Get
            Return 9
        End Get
    End Property


    ''' <summary>
    ''' Ok is 0, and every other set-area code is a distinct power of two from 1 to 4096, so a
    ''' response value can be tested bit by bit. For example, 20 splits into 4 (active alarms) and
    ''' 16 (open inputs). Each _InSlave variant has its own bit.
    ''' </summary>
    Public ReadOnly Property Set_Area_Response_Ok As Short
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_NoAccess As Short
        Get
            Return 1
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_NoAccess_InSlave As Short
        Get
            Return 2
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_ActiveAlarms As Short
        Get
            Return 4
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_ActiveAlarms_InSlave As Short
        Get
            Return 8
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_OpenInputs As Short
        Get
            Return 16
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_OpenInputs_InSlave As Short
        Get
            Return 32
        End Get
    End Property

    Public ReadOnly Property Set_Area_Response_InBlockTime As Short
        Get
            Return 64
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_InBlockTime_InSlave As Short
        Get
            Return 128
        End Get
    End Property

    Public ReadOnly Property Set_Area_Response_ActiveWarnings As Short
        Get
            Return 256
        End Get
    End Property

    Public ReadOnly Property Set_Area_Response_AreaStateNotAllowed As Short
        Get
            Return 512
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_AttachedAreaNoInTargetState As Short
        Get
            Return 1024
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_CentralAreaNotInTargetState As Short
        Get
            Return 2048
        End Get
    End Property
    Public ReadOnly Property Set_Area_Response_ActiveWarnings_InSlave As Short
        Get
            Return 4096
        End Get
    End Property


    ''' <summary>
    ''' Unit type codes in this list run from 1 to 94, and no property here returns 29; each
    ''' property returns a fixed Byte.
    ''' </summary>
    Public ReadOnly Property Unit_Type_CPU As Byte
        Get
            Return 1
        End Get
    End Property
    Public ReadOnly Property Unit_Type_PSU As Byte
        Get
            Return 2
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CPA As Byte
        Get
            Return 3
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CRD As Byte
        Get
            Return 4
        End Get
    End Property
    Public ReadOnly Property Unit_Type_IN4 As Byte
        Get
            Return 5
        End Get
    End Property
    Public ReadOnly Property Unit_Type_RE4 As Byte
        Get
            Return 6
        End Get
    End Property
    Public ReadOnly Property Unit_Type_KPD As Byte
        Get
            Return 7
        End Get
    End Property
    Public ReadOnly Property Unit_Type_PRT As Byte
        Get
            Return 8
        End Get
    End Property
    Public ReadOnly Property Unit_Type_DCF As Byte
        Get
            Return 9
        End Get
    End Property
    Public ReadOnly Property Unit_Type_IO1 As Byte
        Get
            Return 10
        End Get
    End Property
    Public ReadOnly Property Unit_Type_MIO As Byte
        Get
            Return 11
        End Get
    End Property
    Public ReadOnly Property Unit_Type_RXM As Byte
        Get
            Return 12
        End Get
    End Property
    Public ReadOnly Property Unit_Type_S8P As Byte
        Get
            Return 13
        End Get
    End Property
    Public ReadOnly Property Unit_Type_M31 As Byte
        Get
            Return 14
        End Get
    End Property
    Public ReadOnly Property Unit_Type_PMG As Byte
        Get
            Return 15
        End Get
    End Property
    Public ReadOnly Property Unit_Type_THS As Byte
        Get
            Return 16
        End Get
    End Property
    Public ReadOnly Property Unit_Type_TPA As Byte
        Get
            Return 17
        End Get
    End Property
    Public ReadOnly Property Unit_Type_NTF As Byte
        Get
            Return 18
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CRA As Byte
        Get
            Return 19
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CRB As Byte
        Get
            Return 20
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CRC As Byte
        Get
            Return 21
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CRE As Byte
        Get
            Return 22
        End Get
    End Property

    Public ReadOnly Property Unit_Type_9P3 As Byte
        Get
            Return 23
        End Get
    End Property
    Public ReadOnly Property Unit_Type_9CE As Byte
        Get
            Return 24
        End Get
    End Property
    Public ReadOnly Property Unit_Type_9CW As Byte
        Get
            Return 25
        End Get
    End Property
    Public ReadOnly Property Unit_Type_9MP As Byte
        Get
            Return 26
        End Get
    End Property
    Public ReadOnly Property Unit_Type_9P1 As Byte
        Get
            Return 27
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CRF As Byte
        Get
            Return 28
        End Get
    End Property

    Public ReadOnly Property Unit_Type_ATU As Byte
        Get
            Return 30
        End Get
    End Property

    Public ReadOnly Property Unit_Type_ACT As Byte
        Get
            Return 31
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CRG As Byte
        Get
            Return 32
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CMA As Byte
        Get
            Return 33
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CMB As Byte
        Get
            Return 34
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CMC As Byte
        Get
            Return 35
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CMD As Byte
        Get
            Return 36
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CME As Byte
        Get
            Return 37
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CMF As Byte
        Get
            Return 38
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CMG As Byte
        Get
            Return 39
        End Get
    End Property

    Public ReadOnly Property Unit_Type_IO4 As Byte
        Get
            Return 40
        End Get
    End Property

    Public ReadOnly Property Unit_Type_ABI As Byte
        Get
            Return 41
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CRH As Byte
        Get
            Return 42
        End Get
    End Property

    Public ReadOnly Property Unit_Type_IFT As Byte
        Get
            Return 43
        End Get
    End Property


    Public ReadOnly Property Unit_Type_THT As Byte
        Get
            Return 44
        End Get
    End Property


    Public ReadOnly Property Unit_Type_CMH As Byte
        Get
            Return 45
        End Get
    End Property


    Public ReadOnly Property Unit_Type_CRI As Byte
        Get
            Return 46
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CMI As Byte
        Get
            Return 47
        End Get
    End Property

    Public ReadOnly Property Unit_Type_ESP As Byte
        Get
            Return 48
        End Get
    End Property

    Public ReadOnly Property Unit_Type_KPL As Byte
        Get
            Return 49
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CRU As Byte
        Get
            Return 50
        End Get
    End Property

    Public ReadOnly Property Unit_Type_TIO As Byte
        Get
            Return 51
        End Get
    End Property

    Public ReadOnly Property Unit_Type_RXP As Byte
        Get
            Return 52
        End Get
    End Property


    Public ReadOnly Property Unit_Type_O32 As Byte
        Get
            Return 53
        End Get
    End Property

    Public ReadOnly Property Unit_Type_PAM As Byte
        Get
            Return 54
        End Get
    End Property

    Public ReadOnly Property Unit_Type_PAP As Byte
        Get
            Return 55
        End Get
    End Property

    Public ReadOnly Property Unit_Type_PA4 As Byte
        Get
            Return 56
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CMJ As Byte
        Get
            Return 57
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CML As Byte
        Get
            Return 58
        End Get
    End Property


    Public ReadOnly Property Unit_Type_CPC As Byte
        Get
            Return 59
        End Get
    End Property

    Public ReadOnly Property Unit_Type_K10 As Byte
        Get
            Return 60
        End Get
    End Property

    Public ReadOnly Property Unit_Type_SMB As Byte
        Get
            Return 61
        End Get
    End Property

    Public ReadOnly Property Unit_Type_PAF As Byte
        Get
            Return 62
        End Get
    End Property

    Public ReadOnly Property Unit_Type_UPE As Byte
        Get
            Return 63
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CPL As Byte
        Get
            Return 64
        End Get
    End Property

    Public ReadOnly Property Unit_Type_ADI As Byte
        Get
            Return 65
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CLC As Byte
        Get
            Return 66
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CMU As Byte
        Get
            Return 67
        End Get
    End Property

    Public ReadOnly Property Unit_Type_SIA As Byte
        Get
            Return 68
        End Get
    End Property

    Public ReadOnly Property Unit_Type_PS5 As Byte
        Get
            Return 69
        End Get
    End Property

    Public ReadOnly Property Unit_Type_UP4 As Byte
        Get
            Return 70
        End Get
    End Property


    Public ReadOnly Property Unit_Type_S8C As Byte
        Get
            Return 71
        End Get
    End Property

    Public ReadOnly Property Unit_Type_UP2 As Byte
        Get
            Return 72
        End Get
    End Property

    Public ReadOnly Property Unit_Type_IR1 As Byte
        Get
            Return 73
        End Get
    End Property

    Public ReadOnly Property Unit_Type_IOZ As Byte
        Get
            Return 74
        End Get
    End Property


    Public ReadOnly Property Unit_Type_IOS As Byte
        Get
            Return 75
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CCT As Byte
        Get
            Return 76
        End Get
    End Property

    Public ReadOnly Property Unit_Type_GM7 As Byte
        Get
            Return 77
        End Get
    End Property

    Public ReadOnly Property Unit_Type_AN1 As Byte
        Get
            Return 78
        End Get
    End Property

    Public ReadOnly Property Unit_Type_SNM As Byte
        Get
            Return 79
        End Get
    End Property
    Public ReadOnly Property Unit_Type_CPT As Byte
        Get
            Return 80
        End Get
    End Property

    Public ReadOnly Property Unit_Type_MOD As Byte
        Get
            Return 81
        End Get
    End Property

    Public ReadOnly Property Unit_Type_WNR As Byte
        Get
            Return 82
        End Get
    End Property

    Public ReadOnly Property Unit_Type_VIP As Byte
        Get
            Return 83
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CAB As Byte
        Get
            Return 84
        End Get
    End Property

    Public ReadOnly Property Unit_Type_IPP As Byte
        Get
            Return 85
        End Get
    End Property

    Public ReadOnly Property Unit_Type_LSN As Byte
        Get
            Return 86
        End Get
    End Property


    Public ReadOnly Property Unit_Type_RPT As Byte
        Get
            Return 87
        End Get
    End Property

    Public ReadOnly Property Unit_Type_IR3 As Byte
        Get
            Return 88
        End Get
    End Property

    Public ReadOnly Property Unit_Type_NX1 As Byte
        Get
            Return 89
        End Get
    End Property

    Public ReadOnly Property Unit_Type_CMO As Byte
        Get
            Return 90
        End Get
    End Property

    Public ReadOnly Property Unit_Type_PMX As Byte
        Get
            Return 91
        End Get
    End Property


    Public ReadOnly Property Unit_Type_PS1 As Byte
        Get
            Return 92
        End Get
    End Property

    Public ReadOnly Property Unit_Type_IPS As Byte
        Get
            Return 93
        End Get
    End Property

    Public ReadOnly Property Unit_Type_I16 As Byte
        Get
            Return 94
        End Get
    End Property


    ' internal used area states
    Public ReadOnly Property InternalAreaState_Armed As Byte
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property InternalAreaState_Disarmed As Byte
        Get
            Return 1
        End Get
    End Property

#End Region

#Region "PCIF Consts and fucntions"

    ''' <summary>
    ''' Frame start and end reuse CHR2 and CHR3, the same characters as PCIF_Response_Failed and
    ''' PCIF_Response_NoRights, so a frame marker and a result code are told apart only by their
    ''' position.
    ''' </summary>
    Public ReadOnly Property PCIF_StartChar As String
        Get
            Return CHR2
        End Get
    End Property
    Public ReadOnly Property PCIF_EndChar As String
        Get
            Return CHR3
        End Get
    End Property

    ''' <summary>
    ''' The parsers below compare the result code only against PCIF_Response_Failed, so every other
    ''' code, including NoRights and NotLoggedIn, lets them go on to read the fields.
    ''' </summary>
    Public ReadOnly Property PCIF_Response_OK As String
        Get
            Return CHR0
        End Get
    End Property
    Public ReadOnly Property PCIF_Response_OKmore As String
        Get
            Return CHR1
        End Get
    End Property
    Public ReadOnly Property PCIF_Response_Failed As String
        Get
            Return CHR2
        End Get
    End Property

    Public ReadOnly Property PCIF_Response_NoRights As String
        Get
            Return CHR3
        End Get
    End Property

    Public ReadOnly Property PCIF_Response_Auto As String
        Get
            Return CHR4
        End Get
    End Property
    Public ReadOnly Property PCIF_Response_NotLoggedIn As String
        Get
            Return CHR5
        End Get
    End Property

    Public ReadOnly Property PCIF_Response_Failed_LicenseViolation As String
        Get
            Return CHR6
        End Get
    End Property

#Region " 1 Connection / Synchronisation"
#Region " xGetLifesign() |  1 Connection / Synchronisation"
    ''' <summary>
    ''' The request is the single command character with no fields.
    ''' </summary>
    Public Function PCIF_xGetLifesign() As String
        Return lorvitorChr(PCIF_CMD.GET_LIFE_SIGN)
    End Function


    ''' <summary>
    ''' The result code sits in character 2; character 1 is not checked.
    ''' </summary>
    Public Function PCIF_xGetLifeSign_Response(ByVal resultString As String) As Byte
        Return lorvitorAsc(Mid(resultString, 2, 1))
    End Function
#End Region

#Region " xLogin() |  1 Connection / Synchronisation"
    Public Function PCIF_xLogin(ByVal encryptedUserCode As String, ByVal autoGetChanges As Byte,
                                ByVal slaveID As Byte, ByVal loginFromTPAunit As Short, ByVal clientID As Byte,
                                ByVal clientVersion As Short, ByVal requestProtocolVersion As Byte,
                                Optional ByVal loginName As String = "", Optional ByVal loginPassword As String = "",
                                Optional ByVal supportsRandomData As Byte = 1) As String

        ' PCIF_mxLogin reads this layout back. Character 1 is the command and 2 to 25 hold the
        ' encrypted user code, which must be exactly 24 characters for the later offsets. Then
        ' come 26 autoGetChanges, 27 slaveID, 28-29 loginFromTPAunit, 30 clientID, 31-32
        ' clientVersion and 33 requestProtocolVersion. After those, loginName and loginPassword
        ' are each ended by CHR9, and supportsRandomData follows as one raw byte.
        Return lorvitorChr(PCIF_CMD.LOGIN) & encryptedUserCode &
            lorvitorChr(autoGetChanges) &
            lorvitorChr(slaveID) &
            Make2(loginFromTPAunit) &
            lorvitorChr(clientID) &
            Make2(clientVersion) &
            lorvitorChr(requestProtocolVersion) &
            loginName & CHR9 & loginPassword & CHR9 &
            lorvitorChr(supportsRandomData)

    End Function


    Public Sub PCIF_mxLogin(ByVal receivedString As String, ByRef userCode As Integer, ByRef autoGetChanges As Byte,
                            ByRef slaveID As Byte, ByRef loginFromTPAunit As Short, ByRef clientID As Byte,
                            ByRef clientVersion As Short, ByRef requestProtocolVersion As Byte,
                            ByRef loginName As String, ByRef loginPassword As String, ByRef supportsRandomData As Byte)

        ' The 24 characters after the command are decrypted and must give numeric text, since CInt
        ' throws on text that is not a number.
        userCode = CInt(DecryptString(Mid(receivedString, 2, 24)))

        autoGetChanges = lorvitorAsc(Mid(receivedString, 26, 1))
        slaveID = lorvitorAsc(Mid(receivedString, 27, 1))
        loginFromTPAunit = Dec2(Mid(receivedString, 28, 2))
        ' Shorter messages stop after loginFromTPAunit. Only when character 30 exists are
        ' clientID, clientVersion and requestProtocolVersion read; otherwise those ByRef arguments
        ' keep the caller's values.
        If Len(receivedString) > 29 Then
            clientID = lorvitorAsc(Mid(receivedString, 30, 1))
            clientVersion = Dec2(Mid(receivedString, 31, 2))
            requestProtocolVersion = lorvitorAsc(Mid(receivedString, 33, 1))
        End If

        ' The tail from character 34 is split on CHR9: piece 1 is the login name, piece 2 the
        ' password and piece 3 the random-data byte. Any exception while reading piece 3 sets
        ' supportsRandomData to 0.
        If Len(receivedString) > 34 Then
            loginName = Lorvitor.GetLocation(1, Mid(receivedString, 34), CHR9)
            loginPassword = Lorvitor.GetLocation(2, Mid(receivedString, 34), CHR9)
            Try
                supportsRandomData = lorvitorAsc(Lorvitor.GetLocation(3, Mid(receivedString, 34), CHR9))
            Catch ex As Exception
                supportsRandomData = 0
            End Try

        End If

    End Sub

    Public Function PCIF_xLogin_Response(ByVal resultString As String, ByRef userProfileID As Short,
                                         ByRef configDate As Integer, ByRef autoLogoutTime As Short,
                                         ByRef whichChannel As Byte, ByRef loginUserName As String,
                                         ByRef slaveID As Byte, ByRef language As Byte,
                                         ByRef youAreInDuress As Byte, ByRef loginUserID As Integer,
                                         ByRef protocolVersion As Short, ByRef supportsRandomData As Integer) As Byte
        Dim telUser As String
        Dim result As Byte

        ' loginUserID and supportsRandomData are not reset here, so on a failed login they keep
        ' the values the caller passed in. userProfileID at characters 3-4 is read even when the
        ' login failed.
        configDate = 0
        autoLogoutTime = 0
        loginUserName = ""
        slaveID = 0
        whichChannel = 0
        language = 0
        youAreInDuress = 0
        protocolVersion = 0  ' if this is 0, then there is no version number

        userProfileID = Dec2(Mid(resultString, 3, 2))

        result = lorvitorAsc(Mid(resultString, 2, 1))

        ' Success layout: 5-8 configDate, 9-10 autoLogoutTime, 11 whichChannel, 12 slaveID, 13
        ' language, 14 youAreInDuress and 15-16 loginUserID. Everything from character 17 on is
        ' the tail.
        If result <> lorvitorAsc(PCIF_Response_Failed) Then
            configDate = Dec4(Mid(resultString, 5, 4))
            autoLogoutTime = Dec2(Mid(resultString, 9, 2))
            whichChannel = lorvitorAsc(Mid(resultString, 11, 1))
            slaveID = lorvitorAsc(Mid(resultString, 12, 1))
            language = lorvitorAsc(Mid(resultString, 13, 1))
            youAreInDuress = lorvitorAsc(Mid(resultString, 14, 1))
            loginUserID = Dec2(Mid(resultString, 15, 2))
            telUser = Microsoft.VisualBasic.Right(resultString, Len(resultString) - 16)

            ' A CHR3 in the tail marks the newer form, which holds the name, protocol version,
            ' user ID and random-data flag in that order. The user ID from the tail is used only
            ' when the fixed field gave 0, and Val turns non-numeric text into 0.
            If InStr(telUser, CHR3) > 0 Then
                loginUserName = GetLocation(1, telUser, CHR3)
                protocolVersion = CByte(Val(GetLocation(2, telUser, CHR3)))
                If loginUserID = 0 Then
                    loginUserID = CInt(Val(GetLocation(3, telUser, CHR3)))
                End If
                Try
                    supportsRandomData = CInt(Val(GetLocation(4, telUser, CHR3)))
                Catch ex As Exception
                    supportsRandomData = 0
                End Try
            Else
                ' older version
                loginUserName = telUser
            End If

        End If

        Return result
    End Function


#End Region
#Region " xLogout() |  1 Connection / Synchronisation"
    Public Function PCIF_xLogout() As String
        Return lorvitorChr(PCIF_CMD.LOGOUT)
    End Function


    Public Function PCIF_xLogout_Response(ByVal resultString As String) As Byte
        Return lorvitorAsc(Mid(resultString, 2, 1))
    End Function
#End Region
#End Region



#Region " 5 Configuration"
#Region " xSendConfigFile() |  5 Configuration"
    ''' <summary>
    ''' Only the result code at character 2 is read from this response.
    ''' </summary>
    Public Function PCIF_xSendConfigFile_Response(ByVal resultString As String) As Byte
        Return lorvitorAsc(Mid(resultString, 2, 1))
    End Function
#End Region
#End Region

#Region "6 Monitoring by polling / States and lists"

#Region " xGetStructure() | 6 Monitoring by polling / States and lists"
    Public Function PCIF_xGetStructure(ByVal size As Byte, ByVal recordNumber As Integer,
                                       ByVal structureType As Byte, ByVal onlyChanged As Byte) As String

        ' size, structureType and onlyChanged go out as raw single characters through lorvitorChr,
        ' with recordNumber between them as a Make2 field.
        Return lorvitorChr(PCIF_CMD.GET_STRUCTURE) & lorvitorChr(size) & Make2(recordNumber) &
            lorvitorChr(structureType) & lorvitorChr(onlyChanged)
    End Function


    Public Function PCIF_xGetStructure_Response(ByVal resultString As String, ByRef whichStructure As Byte,
                                                ByRef onlyChanged As Byte, ByRef isCompressed As Byte,
                                                ByRef structureData As String) As Byte
        Dim result As Byte
        whichStructure = 0
        structureData = ""
        onlyChanged = 0
        isCompressed = 0

        ' On success, character 3 is whichStructure, 4 is onlyChanged and 5 is isCompressed. All
        ' characters from 6 on are returned unchanged as structureData, whether compressed or not.
        result = lorvitorAsc(Mid(resultString, 2, 1))
        If result <> lorvitorAsc(PCIF_Response_Failed) Then
            whichStructure = lorvitorAsc(Mid(resultString, 3, 1))
            onlyChanged = lorvitorAsc(Mid(resultString, 4, 1))
            isCompressed = lorvitorAsc(Mid(resultString, 5, 1))
            structureData = Microsoft.VisualBasic.Right(resultString, Len(resultString) - 5)
        End If

        Return result
    End Function

#End Region

#End Region

    ''' <summary>
    ''' The command character is followed only by unitNo as a Make2 field.
    ''' </summary>
    Public Function PCIF_xGetInputValuesFromUnit(ByVal unitNo As Short) As String
        Return lorvitorChr(PCIF_CMD.GET_INPUT_VALUE_FROM_UNIT) & Make2(unitNo)

    End Function

#Region " 14 Data transfer - log"

    Public Function PCIF_xGetLog(ByVal whichLog As Byte, ByVal startDateTime As Integer, ByVal endDateTime As Integer, ByVal filterText As String,
                                 ByVal sorted As Boolean, ByVal getWithSeparator As Boolean) As String
        ' Two Make4 timestamps are followed by CHR3-separated fields, with the booleans sent as
        ' BoolTo01 text. A CHR3 inside filterText would read as an extra field separator.
        Return lorvitorChr(PCIF_CMD.GET_LOG) & lorvitorChr(whichLog) &
             Make4(startDateTime) & Make4(endDateTime) & CHR3 & filterText & CHR3 & BoolTo01(sorted) & CHR3 & BoolTo01(getWithSeparator)
    End Function

    Public Function PCIF_xLogMessage(ByVal resultString As String, ByRef whichLog As Byte, ByRef logEntryNumber As Integer,
                        ByRef dateTime As Integer, ByRef logText As String, ByRef rawLogText As String, ByRef byUserName As String) As Byte
        whichLog = 0
        logEntryNumber = 0
        dateTime = 0
        logText = ""
        rawLogText = ""
        byUserName = ""

        Dim result As Byte
        result = lorvitorAsc(Mid(resultString, 2, 1))
        If result <> lorvitorAsc(PCIF_Response_Failed) Then
            ' Layout: 3 whichLog, 4-5 logEntryNumber, 6-9 dateTime, and the text from character 10
            ' on.
            whichLog = lorvitorAsc(Mid(resultString, 3, 1))
            logEntryNumber = Dec2(Mid(resultString, 4, 2))
            dateTime = Dec4(Mid(resultString, 6, 4))
            logText = Microsoft.VisualBasic.Right(resultString, Len(resultString) - 9)

            ' With a CHR9 in the text, it holds display text, raw text and user name. Pieces 2 and
            ' 3 are taken before logText is overwritten with piece 1, because the split works on
            ' logText itself.
            If InStr(logText, CHR9) > 0 Then
                rawLogText = GetLocation(2, logText, CHR9)
                byUserName = GetLocation(3, logText, CHR9)
                logText = GetLocation(1, logText, CHR9)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same prefix as PCIF_xGetLog, extended with four more CHR3-separated fields: getFast,
    ''' getFromUserArchive, getOnlyFromAreaIDs and getOnlyWithUserName.
    ''' </summary>
    Public Function PCIF_xGetLogAll(ByVal whichLog As Byte, ByVal startDateTime As Integer, ByVal endDateTime As Integer, ByVal filterText As String,
                                    ByVal sorted As Boolean, ByVal getWithSeparator As Boolean, ByVal getFast As Byte, ByVal getFromUserArchive As Byte,
                                    ByVal getOnlyFromAreaIDs As String, ByVal getOnlyWithUserName As String) As String
        ' Command 150 is above 127, so its character comes from Encoding.Default. getFast and
        ' getFromUserArchive are Bytes joined with &, so they are sent as decimal text (12 becomes
        ' "12"), not as raw bytes the way lorvitorChr sends them.
        Return lorvitorChr(PCIF_CMD.GET_LOG_ALL) & lorvitorChr(whichLog) &
             Make4(startDateTime) & Make4(endDateTime) & CHR3 & filterText & CHR3 & BoolTo01(sorted) & CHR3 & BoolTo01(getWithSeparator) & CHR3 & getFast & CHR3 & getFromUserArchive & CHR3 & getOnlyFromAreaIDs & CHR3 &
             getOnlyWithUserName
    End Function


    Public Function PCIF_xLogMessagesAll(ByVal resultString As String, ByRef whichLog As Byte,
                                        ByRef logs As String) As Byte
        whichLog = 0
        logs = ""

        Dim result As Byte
        result = lorvitorAsc(Mid(resultString, 2, 1))
        ' Everything after character 3 is returned unsplit as one string in logs; splitting it
        ' into entries is left to the caller.
        If result <> lorvitorAsc(PCIF_Response_Failed) Then
            whichLog = lorvitorAsc(Mid(resultString, 3, 1))
            logs = Microsoft.VisualBasic.Right(resultString, Len(resultString) - 3)
        End If
        Return result
    End Function
#End Region

#Region "15 Data transfer - Status"
    ''' <summary>
    ''' The first and last area of the range are sent as two Make2 fields after the command
    ''' character.
    ''' </summary>
    Public Function PCIF_xGetAreaStates(ByVal startArea As Short, ByVal endArea As Short) As String
        Return lorvitorChr(PCIF_CMD.GET_AREA_STATE) & Make2(startArea) &
            Make2(endArea)
    End Function

    Public Function PCIF_xAreaState_Response(ByVal resultString As String, ByRef areaID As Short,
                                             ByRef newState As Byte, ByRef tempTime As Short,
                                             ByRef byUserID As Integer, ByRef byUserName As String,
                                             ByRef allowedTargeAreaStates As String,
                                             ByRef timeOfStateChange As Integer,
                                             ByRef isInAccessTime As Byte, ByRef isDisarmedState As Byte) As Byte
        Dim ueResp As String
        Dim result As Byte

        ' byUserID, byUserName, allowedTargeAreaStates and isDisarmedState are not reset here.
        ' They keep the caller's values on a failed result or when the tail after character 7 is
        ' empty.
        areaID = 0
        newState = 0
        tempTime = 0
        timeOfStateChange = 0
        isInAccessTime = 0

        result = lorvitorAsc(Mid(resultString, 2, 1))
        ' This compares with Asc instead of lorvitorAsc; both give 2 for CHR2.
        If result <> Asc(PCIF_Response_Failed) Then
            ' Layout: 3-4 areaID, 5 newState and 6-7 tempTime. From character 8 comes a
            ' CHR3-separated tail of user ID, user name, allowed target states, time of change,
            ' access-time flag and disarmed flag.
            areaID = Dec2(Mid(resultString, 3, 2))
            newState = lorvitorAsc(Mid(resultString, 5, 1))
            tempTime = Dec2(Mid(resultString, 6, 2))
            ueResp = Microsoft.VisualBasic.Right(resultString, Len(resultString) - 7)
            If Len(ueResp) > 0 Then
                byUserID = CInt(Val(GetLocation(1, ueResp, CHR3)))
                byUserName = GetLocation(2, ueResp, CHR3)
                allowedTargeAreaStates = GetLocation(3, ueResp, CHR3)
                timeOfStateChange = myCInt(GetLocation(4, ueResp, CHR3))
                isInAccessTime = myCByte(GetLocation(5, ueResp, CHR3))
                isDisarmedState = myCByte(GetLocation(6, ueResp, CHR3))
            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' areaID and temporaryTime go out as Make2 fields around the single newState byte;
    ''' PCIF_xSetArea_Response reads the reply.
    ''' </summary>
    Public Function PCIF_xSetArea(ByVal areaID As Short, ByVal newState As Byte, ByVal temporaryTime As Short) As String
        Return lorvitorChr(PCIF_CMD.SET_AREA_STATE) & Make2(areaID) & lorvitorChr(newState) & Make2(temporaryTime)
    End Function

    Public Function PCIF_xSetArea_Response(ByVal resultString As String, ByRef areaID As Short, ByRef setAreaResponse As Integer, ByRef openInputList As String, ByRef areaList As String) As Byte
        Dim result As Byte

        ' areaList is not reset, so it keeps the caller's value unless the response carries a "%"
        ' part.
        areaID = 0
        setAreaResponse = 0
        openInputList = ""
        result = lorvitorAsc(Mid(resultString, 2, 1))
        If result <> lorvitorAsc(PCIF_Response_Failed) Then
            areaID = Dec2(Mid(resultString, 3, 2))
            ' setAreaResponse is compared bit by bit against the Set_Area_Response_ codes, for
            ' example 16 for open inputs. The text from character 7 on holds the open inputs.
            setAreaResponse = Dec2(Mid(resultString, 5, 2))
            openInputList = Microsoft.VisualBasic.Right(resultString, Len(resultString) - 6)
            ' have open inputs
            If InStr(openInputList, "%") > 0 Then
                areaList = Lorvitor.GetLocation(2, openInputList, "%")
                openInputList = Lorvitor.GetLocation(1, openInputList, "%")
            End If
        End If
        Return result
    End Function
#End Region

#Region "16 Data transfer - User"

    Public Function PCIF_mxChangeUser(ByVal userID As Integer, ByVal newUserCode As String, ByVal newAutoCode As String, ByVal newUserProfile As Short,
                                      ByVal newLanguage As Byte, ByVal validityStart As Integer, ByVal validityEnd As Integer, ByVal newName As String,
                                      ByVal useDuress As Byte, ByVal useScrambledCode As Byte, ByVal plusAreas As String, ByVal codeOnce As Byte,
                                      ByVal info As String,
                                      ByVal rawCode As String, ByVal allowUpdateOnSIMScodes As Byte, ByVal newAutoCodeRaw As String,
                                      ByVal newLoginName As String,
                                      ByVal newPassword As String, ByVal configuration As Byte, ByVal userNameFilterText As String) As String
        ' Splitting the whole string on CHR3 gives the command character as piece 1 and userID as
        ' piece 2. Numbers are joined as decimal text, so userID 42 becomes "42". The wire order
        ' differs from the parameter order: useDuress and useScrambledCode come before newName.
        Return lorvitorChr(PCIF_CMD.CHANGE_USER) & CHR3 & userID & CHR3 & newUserCode & CHR3 & newAutoCode & CHR3 & newUserProfile & CHR3 & newLanguage & CHR3 & validityStart & CHR3 & validityEnd & CHR3 & useDuress & CHR3 & useScrambledCode & CHR3 & newName & CHR3 & plusAreas & CHR3 & codeOnce & CHR3 &
                info & CHR3 & rawCode & CHR3 &
                allowUpdateOnSIMScodes & CHR3 & newAutoCodeRaw & CHR3 &
                newLoginName & CHR3 & newPassword & CHR3 & configuration & CHR3 & userNameFilterText

    End Function

#End Region

#End Region

End Class
