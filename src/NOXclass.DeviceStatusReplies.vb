' Builds outgoing request strings and parses the matching reply strings for a command protocol
' used to query and configure units, buses, power supplies, sensors and gateways. Each builder
' starts with a command code from lorvitorChr(PCIF_CMD...) and appends its fields at fixed widths
' or with Chr(3), Chr(2) or tab separators. Each parser returns the result code read from the
' reply's second character and hands the decoded fields back through ByRef parameters. Most
' parsers first reset their outputs and skip decoding when the code equals PCIF_Response_Failed,
' so callers should check the returned code before using the outputs. Option Strict Off allows
' reply text to be converted to Boolean and numeric outputs at run time.
Option Strict Off
Option Explicit On

Imports System.math
Imports System.IO
Imports REX = Rebex

Partial Public Class NOXclass
    Implements INOXClass

 
    ''' <summary>
    ''' The reply's first character is never read on its own; the result code at position 2 is
    ''' decoded with lorvitorAsc and returned unchanged.
    ''' </summary>
    Public Function PCIF_xUpdateVariables_Response(ByVal resultString As String) As Byte
      Return lorvitorAsc((Mid(resultString, 2, 1)))
    End Function
    Public Function PCIF_xGetAutoCRDcodes(ByVal unitNo As Short) As String
      Return lorvitorChr(PCIF_CMD.GET_AUTO_CRD_CODE) & Make2(unitNo)
    End Function
    Public Function PCIF_xAutoCRDcode(ByVal resultString As String, ByRef unitNo As Short, ByRef cardCode As String, ByRef rawCode As String, ByRef siteCode As Integer) As Byte
    Dim i As Integer

      ' All outputs are reset before decoding, so on a failed reply the caller gets 0 and empty
      ' strings rather than whatever it passed in.
      unitNo = 0
      cardCode = ""
      rawCode = ""
      siteCode = 0

      PCIF_xAutoCRDcode = lorvitorAsc((Mid(resultString, 2, 1)))
      If PCIF_xAutoCRDcode = Asc(PCIF_Response_Failed) Then
      Else
        ' The unit number takes characters 3 and 4 through Dec2, and everything after character 4
        ' is the card payload; Right raises ArgumentException if the reply is shorter than 4
        ' characters.
        unitNo = Dec2(Mid(resultString, 3, 2))
        cardCode = Right(resultString, Len(resultString) - 4)
        i = InStr(cardCode, Chr(3))
        ' Without a Chr(3) in the payload, the whole tail becomes cardCode, and rawCode and
        ' siteCode keep their reset values "" and 0.
        If i <= 0 Then
        Else
          rawCode = GetLocation(2, cardCode, Chr(3))
          siteCode = Val(GetLocation(3, cardCode, Chr(3)))
          ' cardCode is overwritten last because the two lines above still read the full payload
          ' from it. For a payload "A" & Chr(3) & "B" & Chr(3) & "12", the calls give rawCode "B"
          ' and siteCode 12 first, then cardCode "A".
          cardCode = GetLocation(1, cardCode, Chr(3))
        End If
      End If
    End Function

    Public Function PCIF_xGetBusInfo (byval busNo as Byte) As String
    ' The bus number goes out as a single lorvitorChr character, not as a Make2 pair like the unit
    ' numbers in the other requests.
    Return lorvitorChr(PCIF_CMD.GET_BUS_INFO) & lorvitorChr(busNo)
    End Function
    Public Function PCIF_xBusInfo (ByVal resultString as String, ByRef busNo as Byte, ByRef unitAddress as String, ByRef unitType as String, ByRef unitVersion as Short, ByRef configOk as Byte, ByRef unitNumber as Short) As Byte
      busNo = 0
      unitAddress = ""
      unitType = ""
      unitVersion = 0
      configOk = 0
      unitNumber = 0

      ' The reply has a fixed-width layout: bus at 3, address at 4 to 15, type at 16 to 20,
      ' version at 21 and 22, config flag at 23, and unit number at 24 and 25.
      PCIF_xBusInfo = lorvitorAsc((Mid(resultString, 2, 1)))
      If PCIF_xBusInfo = Asc(PCIF_Response_Failed) Then
      Else
        busNo = lorvitorAsc((Mid(resultString, 3, 1)))
        ' Trim removes the padding that fills the fixed-width address and type slots.
        unitAddress = Trim(Mid(resultString, 4, 12))
        unitType = Trim(Mid(resultString, 16, 5))
        unitVersion = Dec2(Mid(resultString, 21, 2))
        configOk = lorvitorAsc((Mid(resultString, 23, 1)))
        unitNumber = Dec2(Mid(resultString, 24, 2))
      End If
    End Function
    Public Function PCIF_xGetFormulaOperatorStates(ByVal unitNo As Short, ByVal outputNumberOfRe4 As Byte, ByVal formula As String, ByVal mmIno As Integer, ByVal oPno As Integer, _
                                                   ByVal areaSlaveSet As Integer, ByVal emailTriggerNumber As Integer, ByVal cmOledNo As Integer) As String

      ' Numbers are joined with & as plain decimal text, not through Make2 or lorvitorChr. For
      ' unit 5 and output 2 the message continues Chr(255), Chr(3), "5", Chr(3), "2", Chr(3) and
      ' then the formula. A Chr(3) inside the formula would look the same as a separator.
      PCIF_xGetFormulaOperatorStates = lorvitorChr(PCIF_CMD.GET_FORMULA_OPERATOR_STATE) & Chr(255) & Chr(3) & unitNo & Chr(3) & outputNumberOfRe4 & Chr(3) & formula & Chr(3) & mmIno & Chr(3) & _
                                       oPno & Chr(3) & areaSlaveSet & Chr(3) & emailTriggerNumber & Chr(3) & cmOledNo

    End Function
    Public Function PCIF_xGetFormulaOperatorStates_Response(ByVal resultString As String, ByRef result As Byte, ByRef formulaResultString As String) As Byte
      result = 0
      formulaResultString = ""

      PCIF_xGetFormulaOperatorStates_Response = lorvitorAsc((Mid(resultString, 2, 1)))
      ' On success the byte at position 3 goes into result and the text from position 4 onward
      ' goes into formulaResultString; for a 10-character reply, Right(…, 7) takes characters 4 to
      ' 10.
      If PCIF_xGetFormulaOperatorStates_Response <> Asc(PCIF_Response_Failed) Then
        result = lorvitorAsc((Mid(resultString, 3, 1)))
        formulaResultString = Right(resultString, Len(resultString) - 3)
      End If

    End Function
    Public Function PCIF_xChangeConfig_OutputOnFormula(ByVal unitNo As Short, ByVal outputNumberOfRe4 As Byte, ByVal newFormula As String) As String
    ' The subtype character 1 selects the on-formula variant. The blink variant below has the same
    ' layout with subtype 2.
    PCIF_xChangeConfig_OutputOnFormula = lorvitorChr(PCIF_CMD.CHANGE_CONFIG) & lorvitorChr(1) & Make2(unitNo) & lorvitorChr(outputNumberOfRe4) & newFormula
    End Function
    Public Function PCIF_xChangeConfig_OutputBlinkFormula(ByVal unitNo As Short, ByVal outputNumberOfRe4 As Byte, ByVal newFormula As String) As String
    PCIF_xChangeConfig_OutputBlinkFormula = lorvitorChr(PCIF_CMD.CHANGE_CONFIG) & lorvitorChr(2) & Make2(unitNo) & lorvitorChr(outputNumberOfRe4) & newFormula
    End Function
    Public Function PCIF_xChangeConfig_Response(ByVal resultString As String, ByRef type As Byte) As Byte
    type = 0
    PCIF_xChangeConfig_Response = lorvitorAsc((Mid(resultString, 2, 1)))
    If PCIF_xChangeConfig_Response = Asc(PCIF_Response_Failed) Then
    Else
      ' Only character 3 is decoded; anything after it in the reply is ignored.
      type = lorvitorAsc((Mid(resultString, 3, 1)))
    End If
    End Function
    Public Function PCIF_xChangeConfigRecord(ByVal filename As String, ByVal recordNumber As Integer, ByVal xmlData As String) As String
    ' The record number is sent as decimal text between two Chr(3) separators, and the XML text
    ' runs to the end of the message.
    PCIF_xChangeConfigRecord = lorvitorChr(PCIF_CMD.CHANGE_CONFIG_RECORD) & filename & Chr(3) & recordNumber & Chr(3) & xmlData
    End Function
    Public Function PCIF_xChangeConfigRecord_Response(ByVal resultString As String) As Byte
      PCIF_xChangeConfigRecord_Response = lorvitorAsc((Mid(resultString, 2, 1)))
    End Function
    Public Function PCIF_xReInitUnit(ByVal unitNo As Short) As String
      PCIF_xReInitUnit = lorvitorChr(PCIF_CMD.RE_INIT_UNIT) & Make2(unitNo)
    End Function
    Public Function PCIF_xReInitUnit_Response(ByVal resultString As String) As Byte
      PCIF_xReInitUnit_Response = lorvitorAsc((Mid(resultString, 2, 1)))
    End Function
    Public Function PCIF_xGetPSUstatus(ByVal unitNo As Short) As String
      PCIF_xGetPSUstatus = lorvitorChr(PCIF_CMD.GET_PSU_STATUS) & Make2(unitNo)
    End Function
    Public Function PCIF_xPSUstatus(ByVal resultString As String, ByRef unitNo As Short, ByRef akkuSpannung As String, ByRef psUstrom As String, ByRef psUtemp As String, ByRef psUac As String, ByRef psUstrom2 As String, ByRef psUstrom3 As String) As Byte
    Dim workingString As String

      ' There is no check against PCIF_Response_Failed here, and the outputs are not reset, so all
      ' fields are parsed whatever the code. The reply must be at least 4 characters long or Right
      ' raises ArgumentException.
      PCIF_xPSUstatus = lorvitorAsc((Mid(resultString, 2, 1)))
      unitNo = Dec2(Mid(resultString, 3, 2))
      ' After the 4-character header, six Chr(3)-separated positions are read in order into the
      ' six outputs.
      workingString = Right(resultString, Len(resultString) - 4)
      akkuSpannung = GetLocation(1, workingString, Chr(3))
      psUstrom = GetLocation(2, workingString, Chr(3))
      psUtemp = GetLocation(3, workingString, Chr(3))
      psUac = GetLocation(4, workingString, Chr(3))
      psUstrom2 = GetLocation(5, workingString, Chr(3))
      psUstrom3 = GetLocation(6, workingString, Chr(3))

    End Function
    Public Function PCIF_xPSUDatabase(ByVal resultString As String, ByRef unitNo As Short, ByRef whichDb As Byte, ByRef dBdata As String, ByRef an10Vvalue As Single, ByRef an110Vvalue As Single, _
                                      ByRef einheit As String, ByRef einheitenFormat As String) As Byte
    Dim workingString As String

      unitNo = 0
      whichDb = 0
      dBdata = ""

      PCIF_xPSUDatabase = lorvitorAsc((Mid(resultString, 2, 1)))
      If PCIF_xPSUDatabase = Asc(PCIF_Response_Failed) Then
      Else
        ' The database selector is the single character at position 5, and everything after it is
        ' the database body.
        unitNo = Dec2(Mid(resultString, 3, 2))
        whichDb = lorvitorAsc((Mid(resultString, 5, 1)))
        dBdata = Right(resultString, Len(resultString) - 5)
        ' Only selectors 9 and 1 carry a trailing tab-separated part after a fixed 2381-character
        ' block. For a 2400-character body, workingString is the last 19 characters and dBdata is
        ' cut to the first 2381. A body shorter than 2381 characters makes Right raise
        ' ArgumentException. For other selectors the four value outputs are never assigned, and
        ' they are also not reset at the top.
        If whichDb = 9 Or whichDb = 1 Then
          workingString = Right(dBdata, Len(dBdata) - 2381)
          ' GetLocation position 1 of the tail is skipped, and positions 2 to 5 are read.
          an10Vvalue = Val(GetLocation(2, workingString, vbTab))
          an110Vvalue = Val(GetLocation(3, workingString, vbTab))
          einheit = GetLocation(4, workingString, vbTab)
          einheitenFormat = GetLocation(5, workingString, vbTab)
          dBdata = Left(dBdata, 2381)
        End If
      End If
    End Function
    Public Function PCIF_xSetTPAactive(ByVal unitNo As Short, ByVal userID As Integer) As String
      ' Make2(0) is a fixed filler after the unit number. userID follows as decimal text with no
      ' separator, so it runs to the end of the message.
      PCIF_xSetTPAactive = lorvitorChr(PCIF_CMD.SET_TPA_ACTIVE) & Make2(unitNo) & Make2(0) & userID

    End Function
    Public Function PCIF_xGetPS5Bstatus(ByVal unitNo As Short) As String
      PCIF_xGetPS5Bstatus = lorvitorChr(PCIF_CMD.GET_PS5B_STATUS) & Make2(unitNo)
    End Function
    Public Function PCIF_xPS5Bstatus(ByVal resultString As String, ByRef unitNo As Short, ByRef akkuSpannung As String, ByRef akkuEndLadeSpannung As String, ByRef ps5Temp As String, _
                                    ByRef ps5Strom1mA As String, ByRef psUstrom2mA As String, ByRef psUstrom3mA As String, ByRef gesamtStromMa As String, ByRef akkuStrom As String, ByRef akkuTemperatur As String, ByRef sensor1 As String, _
                                    ByRef sensor2 As String, ByRef chargeUsoll As String, ByRef accuTestImA As String, ByRef accuTestDropU As String, ByRef accuTestTime As String, ByRef errorNoInU As Boolean, _
                                    ByRef errorWrongInU As Boolean, ByRef errorFaultyOut1F As Boolean, ByRef errorFaultyOut2F As Boolean, ByRef errorFaultyOut3F As Boolean, ByRef errorHighOutI As Boolean, ByRef errorHighPcbTemp As Boolean, _
                                    ByRef errorFaultyChargeU As Boolean, ByRef errorFaultyS1 As Boolean, ByRef errorNoAccu As Boolean, ByRef errorFaultyAccuF As Boolean, ByRef errorFaultyAccu As Boolean, ByRef errorFaultyAccuOl As Boolean, _
                                    ByRef errorEmptyAccu As Boolean, ByRef errorExtTempSensor As Boolean, ByRef errorNoCommAlarm1 As Boolean, ByRef errorNoCommAlarm2 As Boolean, ByRef errorOutU As Boolean, ByRef alarm1Zustand As Boolean, _
                                    ByRef alarm2Zustand As Boolean, ByRef errorFaultyOut1Fet As Boolean, ByRef errorFaultyOut2Fet As Boolean, ByRef errorFaultyOut3Fet As Boolean, ByRef errorNoCommElSi As Boolean, ByRef errorExtTemp As Boolean, _
                                    ByRef belastungstestAktiv As Boolean, ByRef led1State As Boolean, ByRef led2State As Boolean, ByRef led3State As Boolean, ByRef led4State As Boolean, ByRef errorOutput As Boolean, ByRef inputOpenState As Byte, _
                                    ByRef batteryType As String, ByRef akkuLaufzeit As String, ByRef gesamtStromMa24H As Integer) As Byte
    Dim workingString As String

      ' Like the PSU parser, this reads all 50 positions without a failure check and without
      ' resetting outputs, and it needs a reply of at least 4 characters.
      PCIF_xPS5Bstatus = lorvitorAsc((Mid(resultString, 2, 1)))
      unitNo = Dec2(Mid(resultString, 3, 2))
      workingString = Right(resultString, Len(resultString) - 4)
      akkuSpannung = GetLocation(1, workingString, Chr(3))
      akkuEndLadeSpannung = GetLocation(2, workingString, Chr(3))
      ps5Temp = GetLocation(3, workingString, Chr(3))
      ps5Strom1mA = GetLocation(4, workingString, Chr(3))
      psUstrom2mA = GetLocation(5, workingString, Chr(3))
      psUstrom3mA = GetLocation(6, workingString, Chr(3))
      gesamtStromMa = GetLocation(7, workingString, Chr(3))
      akkuStrom = GetLocation(8, workingString, Chr(3))
      akkuTemperatur = GetLocation(9, workingString, Chr(3))
      sensor1 = GetLocation(10, workingString, Chr(3))
      sensor2 = GetLocation(11, workingString, Chr(3))
      chargeUsoll = GetLocation(12, workingString, Chr(3))
      accuTestImA = GetLocation(13, workingString, Chr(3))
      accuTestDropU = GetLocation(14, workingString, Chr(3))
      accuTestTime = GetLocation(15, workingString, Chr(3))
      ' With Option Strict Off, positions 16 to 46 become Booleans through a run-time conversion.
      ' "True", "False" and numeric text work, with any nonzero number giving True. Other text,
      ' including an empty field, raises InvalidCastException.
      errorNoInU = GetLocation(16, workingString, Chr(3))
      errorWrongInU = GetLocation(17, workingString, Chr(3))
      errorFaultyOut1F = GetLocation(18, workingString, Chr(3))
      errorFaultyOut2F = GetLocation(19, workingString, Chr(3))
      errorFaultyOut3F = GetLocation(20, workingString, Chr(3))
      errorHighOutI = GetLocation(21, workingString, Chr(3))
      errorHighPcbTemp = GetLocation(22, workingString, Chr(3))
      errorFaultyChargeU = GetLocation(23, workingString, Chr(3))
      errorFaultyS1 = GetLocation(24, workingString, Chr(3))
      errorNoAccu = GetLocation(25, workingString, Chr(3))
      errorFaultyAccuF = GetLocation(26, workingString, Chr(3))
      errorFaultyAccu = GetLocation(27, workingString, Chr(3))
      errorFaultyAccuOl = GetLocation(28, workingString, Chr(3))
      errorEmptyAccu = GetLocation(29, workingString, Chr(3))
      errorExtTempSensor = GetLocation(30, workingString, Chr(3))
      errorNoCommAlarm1 = GetLocation(31, workingString, Chr(3))
      errorNoCommAlarm2 = GetLocation(32, workingString, Chr(3))
      errorOutU = GetLocation(33, workingString, Chr(3))
      alarm1Zustand = GetLocation(34, workingString, Chr(3))
      alarm2Zustand = GetLocation(35, workingString, Chr(3))
      errorFaultyOut1Fet = GetLocation(36, workingString, Chr(3))
      errorFaultyOut2Fet = GetLocation(37, workingString, Chr(3))
      errorFaultyOut3Fet = GetLocation(38, workingString, Chr(3))
      errorNoCommElSi = GetLocation(39, workingString, Chr(3))
      errorExtTemp = GetLocation(40, workingString, Chr(3))
      belastungstestAktiv = GetLocation(41, workingString, Chr(3))
      led1State = GetLocation(42, workingString, Chr(3))
      led2State = GetLocation(43, workingString, Chr(3))
      led3State = GetLocation(44, workingString, Chr(3))
      led4State = GetLocation(45, workingString, Chr(3))
      errorOutput = GetLocation(46, workingString, Chr(3))
      ' Val returns a Double, and the implicit narrowing to Byte rounds it: "3" gives 3, while a
      ' value above 255 raises OverflowException.
      inputOpenState = Val(GetLocation(47, workingString, Chr(3)))

      ' Positions 48 to 50 come after the flag block. Only the 24-hour total current is turned
      ' into a number; the other two stay as text.
      batteryType = GetLocation(48, workingString, Chr(3))
      akkuLaufzeit = GetLocation(49, workingString, Chr(3))
      gesamtStromMa24H = Val(GetLocation(50, workingString, Chr(3)))

    End Function
    Public Function PCIF_xGetSensorValue(ByVal unitNo As Short) As String
      PCIF_xGetSensorValue = lorvitorChr(PCIF_CMD.GET_SENSOR_VALUE) & Make2(unitNo)
    End Function
    Public Function PCIF_xSensorValue(ByVal resultString As String, ByRef unitNo As Short, ByRef sensorValue1 As Byte, ByRef sensorValue2 As Byte, ByRef sensorStrom As Byte) As Byte

      unitNo = 0
      sensorValue1 = 0
      sensorValue2 = 0
      sensorStrom = 0

      ' Decoding is skipped on failure, so the reset zeros above are what the caller sees.
      PCIF_xSensorValue = lorvitorAsc((Mid(resultString, 2, 1)))
      If PCIF_xSensorValue = Asc(PCIF_Response_Failed) Then
      Else
        unitNo = Dec2(Mid(resultString, 3, 2))
        ' Three single-character values sit at 5, 6 and 7, each decoded with lorvitorAsc.
        sensorValue1 = lorvitorAsc((Mid(resultString, 5, 1)))
        sensorValue2 = lorvitorAsc((Mid(resultString, 6, 1)))
        sensorStrom = lorvitorAsc((Mid(resultString, 7, 1)))
      End If
    End Function
    Public Function PCIF_xCounterOrRingValueChanged(ByVal resultString As String, ByRef ringChanged As Boolean, ByRef ringID As Short, ByRef usersInRing As Integer, ByRef ringUserList As String, _
                                                    ByRef counterChanged As Boolean, ByRef counterID As Short, ByRef counterNewValue As Integer, ByRef counterUserList As String, ByRef userNameAdded As String, _
                                                    ByRef userNameRemoved As String) As Byte

      ringChanged = False
      ringID = 0
      usersInRing = 0
      ringUserList = ""

      counterChanged = False
      counterID = 0
      counterNewValue = 0
      counterUserList = ""

      userNameAdded = ""
      userNameRemoved = ""

      PCIF_xCounterOrRingValueChanged = lorvitorAsc((Mid(resultString, 2, 1)))
      If PCIF_xCounterOrRingValueChanged = Asc(PCIF_Response_Failed) Then
      Else
        ' GetLocation runs on the whole reply, not on a tail, so position 1 holds the header
        ' characters and the data starts at position 2. The Boolean at position 2 is converted at
        ' run time like the other flags.
        ringChanged = GetLocation(2, resultString, Chr(3))

        ringID = Val(GetLocation(3, resultString, Chr(3)))
        usersInRing = Val(GetLocation(4, resultString, Chr(3)))
        ringUserList = GetLocation(5, resultString, Chr(3))

        ' Positions 6 to 9 mirror the ring block at 2 to 5: a changed flag, an ID, a number and a
        ' user list.
        counterChanged = GetLocation(6, resultString, Chr(3))
        counterID = Val(GetLocation(7, resultString, Chr(3)))
        counterNewValue = Val(GetLocation(8, resultString, Chr(3)))
        counterUserList = GetLocation(9, resultString, Chr(3))

        ' The last two positions carry the added and removed user names, and each stays "" when
        ' its field is empty.
        userNameAdded = GetLocation(10, resultString, Chr(3))
        userNameRemoved = GetLocation(11, resultString, Chr(3))

      End If
    End Function

    ''' <summary>
    ''' addDelete is encoded with plain Chr rather than lorvitorChr, so the raw character code is
    ''' sent; the three strings follow, separated by Chr(3).
    ''' </summary>
    Public Function PCIF_xIphoneDeviceID(ByVal addDelete As Byte, ByVal deviceID As String, ByVal deviceName As String, ByVal appName As String) As String
    '//Starts a new PCIF_ Command

      PCIF_xIphoneDeviceID = lorvitorChr(PCIF_CMD.IPHONE_DEVICE_ID) & Chr(addDelete) & Chr(3) & deviceID & Chr(3) & deviceName & Chr(3) & appName
    End Function

    '****************************************************************************
    '************************** END IPHONE ENHANCEMENTS *************************
    '****************************************************************************

    Public Function PCIF_xGetNX1status(ByVal unitNo As Short) As String
      ' The request is the command character followed by the Make2-encoded unit number, the same
      ' layout as the PSU and PS5B status requests.
      PCIF_xGetNX1status = lorvitorChr(PCIF_CMD.GET_NX1_STATUS) & Make2(unitNo)
    End Function
    Public Function PCIF_xNX1status(ByVal resultString As String, ByRef unitNo As Short, ByRef akkuVoltage As String, ByRef akkuCurrentI As String, ByRef totalCurrentI As String, ByRef busVoltage As String, ByRef sensorValue As String, _
                                    ByRef saboState As Boolean, ByRef extSaboState As Boolean, ByRef aCfail As Boolean, ByRef akkuExists As Boolean, ByRef akkuOverload As Boolean, ByRef state5V As Boolean, ByRef currentHigh As Boolean, _
                                    ByRef busUstate As Boolean, ByRef led1State As Boolean, ByRef led2State As Boolean, ByRef led3State As Boolean, ByRef inputStates As String, ByRef outputStates As String, ByRef pcBtemp As String, ByRef firmwareVersion As Byte, _
                                    ByRef akkuLaufzeit As String, ByRef gesamtStromMa24H As Integer) As Byte
    Dim workingString As String
      '//Returns response from unit

      PCIF_xNX1status = lorvitorAsc((Mid(resultString, 2, 1)))
      ' No failure check is made here either. After the 4-character header, 22 Chr(3) positions
      ' are read, and a reply shorter than 4 characters raises ArgumentException at Right.
      unitNo = Dec2(Mid(resultString, 3, 2))
      workingString = Right(resultString, Len(resultString) - 4)
      akkuVoltage = GetLocation(1, workingString, Chr(3))
      akkuCurrentI = GetLocation(2, workingString, Chr(3))
      totalCurrentI = GetLocation(3, workingString, Chr(3))
      busVoltage = GetLocation(4, workingString, Chr(3))
      sensorValue = GetLocation(5, workingString, Chr(3))
      ' Positions 6 to 16 are converted implicitly to Boolean, so each must hold Boolean or
      ' numeric text.
      saboState = GetLocation(6, workingString, Chr(3))
      extSaboState = GetLocation(7, workingString, Chr(3))
      aCfail = GetLocation(8, workingString, Chr(3))
      akkuExists = GetLocation(9, workingString, Chr(3))
      akkuOverload = GetLocation(10, workingString, Chr(3))
      state5V = GetLocation(11, workingString, Chr(3))
      currentHigh = GetLocation(12, workingString, Chr(3))
      busUstate = GetLocation(13, workingString, Chr(3))
      led1State = GetLocation(14, workingString, Chr(3))
      led2State = GetLocation(15, workingString, Chr(3))
      led3State = GetLocation(16, workingString, Chr(3))
      ' Input and output states stay as raw text and are not split further here.
      inputStates = GetLocation(17, workingString, Chr(3))
      outputStates = GetLocation(18, workingString, Chr(3))

      pcBtemp = GetLocation(19, workingString, Chr(3))
      ' The firmware version goes from Double to Byte through Val, so values above 255 raise
      ' OverflowException.
      firmwareVersion = Val(GetLocation(20, workingString, Chr(3)))
      akkuLaufzeit = GetLocation(21, workingString, Chr(3))
      gesamtStromMa24H = Val(GetLocation(22, workingString, Chr(3)))

    End Function
    Public Function PCIF_xGetDebugOptions(ByVal configOnly As Boolean) As String
      ' The flag is sent as the literal digit character "1" or "0", not through lorvitorChr like
      ' the command code.
      PCIF_xGetDebugOptions = lorvitorChr(PCIF_CMD.GET_DEBUG_OPTION) & CChar(IIf(configOnly, "1"c, "0"c))
        'Return cmd with configonly flag set if needed
    End Function
    Public Function PCIF_xSetDebugOptions(ByVal options As String) As String
      PCIF_xSetDebugOptions = lorvitorChr(PCIF_CMD.SET_DEBUG_OPTION) & options
    End Function
    Public Function PCIF_xGetDebugOptionsResponse(ByVal receivedString As String, ByRef options As String) As Byte
      ' Everything from position 3 onward is returned as the options string, whatever the result
      ' code.
      options = Mid(receivedString, 3)
      PCIF_xGetDebugOptionsResponse = lorvitorAsc((Mid(receivedString, 2, 1)))
    End Function
    Public Function PCIF_xSetDebugOptionsResponse(ByVal receivedString As String) As Byte
      PCIF_xSetDebugOptionsResponse = lorvitorAsc((Mid(receivedString, 2, 1)))
    End Function

    '*****************************************************************************************************************
    'START of Messages for Personal Security
    '*****************************************************************************************************************
    Public Function PCIF_xPMGS_AlarmAcknowledged(ByVal resultString As String, ByRef alarmId As Short, ByRef ackAlarmResponse As Byte) As Byte
      'Parse the PCIF_ command response.
      alarmId = 0
      ackAlarmResponse = 0

      PCIF_xPMGS_AlarmAcknowledged = lorvitorAsc((Mid(resultString, 2, 1)))
      ' VB names are case-insensitive, so alarmID on the next line is the alarmId parameter. The
      ' ID comes from characters 3 and 4 via Dec2, and the acknowledge code is the character at
      ' position 5.
      If PCIF_xPMGS_AlarmAcknowledged <> Asc(PCIF_Response_Failed) Then
        alarmID = Dec2(Mid(resultString, 3, 2))
        ackAlarmResponse = lorvitorAsc((Mid(resultString, 5, 1)))
      End If
    End Function


  Public Function PCIF_xLSNCmd(ByVal gatewayAddress As Integer, ByVal cmd As Byte, ByVal para As String) As String
    ' The gateway address uses the three-character Make3 encoding. cmd goes through plain Chr, and
    ' para is appended unchanged.
    PCIF_xLSNCmd = lorvitorChr(PCIF_CMD.LSN_CMD) & Make3(gatewayAddress) & Chr(cmd) & para
  End Function

  'parse LSN response
  Public Function PCIF_xLSNResponse(ByVal receivedString As String, ByRef gatewayAddress As Integer, ByRef cmd As Byte, ByRef para As String) As Byte
    ' The reply mirrors the request: characters 3 to 5 are decoded by Dec3 and character 6 is the
    ' command. Outputs are not reset and the result code is not checked.
    gatewayAddress = Dec3(Mid(receivedString, 3, 3))
    cmd = lorvitorAsc(Mid(receivedString, 6, 1))

    ' A 6-character reply ends at the command character, so para becomes "".
    If Len(receivedString) > 6 Then
      para = Mid(receivedString, 7)
    Else
      para = ""
    End If

    PCIF_xLSNResponse = lorvitorAsc((Mid(receivedString, 2, 1)))
  End Function

  Public Function PCIF_xPMXCmd(ByVal accessPointID As Byte, ByVal cmd As PMX_CMD, ByVal data As String) As String
    ' accessPointID and cmd are joined with & as decimal text, for example "3" and "12", separated
    ' by Chr(2). The response parser reads them back with Val.
    PCIF_xPMXCmd = lorvitorChr(PCIF_CMD.PMX_CMD) & accessPointID & Chr(2) & cmd & Chr(2) & data
  End Function

  Public Function PCIF_xPMXResponse(ByVal receivedString As String, ByRef accessPointID As Byte, ByRef cmd As PMX_CMD, ByRef para As String) As Byte
    Dim workingString As String
    Dim workingValues() As String

    workingString = Mid(receivedString, 3)
    ' The text from position 3 is split on Chr(2), and the first three parts are expected to be
    ' access point, command and data.
    workingValues = Split(workingString, Chr(2))

    ' The PMX response code is a digit character read with Val, not the lorvitorAsc code used
    ' elsewhere. A non-digit gives 0.
    PCIF_xPMXResponse = Val(Mid(receivedString, 2, 1))

    ' Val gives a Double that is narrowed implicitly to Byte and to the enum, so an access point
    ' ID above 255 raises OverflowException.
    accessPointID = Val(workingValues(0))
    cmd = Val(workingValues(1))
    para = workingValues(2)

    'ap id, command, data = 3 values if length = less, throw an exception.
  End Function

  Public Function PCIF_xXMLfileChanged(ByVal resultString As String, ByRef fileNameXML As String) As Byte
    '//Parse the PCIF_response. The first character is the response value, and after that the name of the XML file that was changed

    PCIF_xXMLfileChanged = lorvitorAsc((Mid(resultString, 2, 1)))
    '//Get filename which was changed
    fileNameXML = Mid(resultString, 3)
  End Function


  Public Function PCIF_xCustomCommandRequest(ByVal customCommandData As String) As String
    ' The custom payload is appended unchanged after the command character, with no separator or
    ' length field.
    PCIF_xCustomCommandRequest = lorvitorChr(PCIF_CMD.CUSTOM_COMMAND_REQUEST) & customCommandData
  End Function


  Public Function PCIF_xCustomCommandResponse(ByVal receivedString As String, ByRef customCommandData As String) As Byte
    customCommandData = Mid(receivedString, 3)

    ' As in the PMX parser, the code is read with Val, so a non-digit character at position 2
    ' gives 0.
    PCIF_xCustomCommandResponse = Val(Mid(receivedString, 2, 1))
  End Function

  Public Function PCIF_xGetCMOstatusRequest(ByVal unitNumber As Short, ByVal requestType As Byte) As String
    ' Command code 235 is passed straight to lorvitorChr. The unit number and request type follow
    ' as decimal text separated by a tab; unit 12 with type 3 gives "12", a tab, then "3".
    PCIF_xGetCMOstatusRequest = lorvitorChr(235) & unitNumber & vbTab & requestType
  End Function

  Public Function PCIF_xGetCMOstatusResponse(ByVal receivedString As String, ByRef unitNumber As Short, ByRef inputStateHousing As Byte, ByRef inputStateP2 As Byte, _
                                             ByRef inputStateP6 As Byte, ByRef inputStateP7 As Byte, ByRef stateReader1 As Byte, ByRef stateReader2 As Byte, _
                                             ByRef stateReader1Sabo As Byte, ByRef stateReader2Sabo As Byte, ByRef outputStateOC As Byte, ByRef outputStateRelays As Byte, _
                                             ByRef pairingStateReader1 As Byte, ByRef pairingStateReader2 As Byte) As Byte
    ' Laid out like the request: from character 3 the unit number and then the twelve states, all
    ' decimal text separated by tabs. A failed reply leaves everything at 0.
    Dim workingString As String = Mid(receivedString, 3)
    unitNumber = 0 : inputStateHousing = 0 : inputStateP2 = 0 : inputStateP6 = 0 : inputStateP7 = 0
    stateReader1 = 0 : stateReader2 = 0 : stateReader1Sabo = 0 : stateReader2Sabo = 0
    outputStateOC = 0 : outputStateRelays = 0 : pairingStateReader1 = 0 : pairingStateReader2 = 0

    PCIF_xGetCMOstatusResponse = lorvitorAsc((Mid(receivedString, 2, 1)))
    If PCIF_xGetCMOstatusResponse <> Asc(PCIF_Response_Failed) Then
      ' Tab positions 1 to 13 are read in fixed order, and each value is converted by myCShort or
      ' myCByte.
      unitNumber = myCShort(GetLocation(1, workingString, vbTab))
      inputStateHousing = myCByte(GetLocation(2, workingString, vbTab))
      inputStateP2 = myCByte(GetLocation(3, workingString, vbTab))
      inputStateP6 = myCByte(GetLocation(4, workingString, vbTab))
      inputStateP7 = myCByte(GetLocation(5, workingString, vbTab))
      stateReader1 = myCByte(GetLocation(6, workingString, vbTab))
      stateReader2 = myCByte(GetLocation(7, workingString, vbTab))
      stateReader1Sabo = myCByte(GetLocation(8, workingString, vbTab))
      stateReader2Sabo = myCByte(GetLocation(9, workingString, vbTab))
      outputStateOC = myCByte(GetLocation(10, workingString, vbTab))
      outputStateRelays = myCByte(GetLocation(11, workingString, vbTab))
      pairingStateReader1 = myCByte(GetLocation(12, workingString, vbTab))
      pairingStateReader2 = myCByte(GetLocation(13, workingString, vbTab))
    End If
  End Function

End Class
