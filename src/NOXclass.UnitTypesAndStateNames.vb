' Turns unit-type codes and input states into display text, and dumps a range of array elements as
' text lines. GetStringFromStruct walks part of a one-dimensional array and uses reflection to
' read each element's public fields. It writes one "index:[field]=value" line per field, after a
' leading [Number] line, and a bracketed name list can limit which fields appear.
' UnitTypeText2Number and UnitTypeNumber2SmallName translate between three-character unit names
' and the Unit_Type_ constants, returning 255 or "?" for anything they do not list. InputStateName
' picks a text for an Input_State_ value from a per-language table. The functions share no state
' and can be called in any order.
Imports System.Text
Imports System.Reflection
Partial Public Class NOXclass
    ''' <summary>
    ''' Builds a text dump of whichStruct(startOfStruct..endOfStruct), one vbCrLf-terminated line
    ''' per reported value. fieldList is either empty, meaning every public field, or a run of
    ''' bracketed field names such as "[NAME][STATE]". whichStruct must be one-dimensional, because
    ''' each element is read with a single index. Its elements must not be Nothing, since GetType is
    ''' called on each of them.
    ''' </summary>
    Public Function GetStringFromStruct(ByVal whichStruct As Array, ByVal startOfStruct As Integer, ByVal endOfStruct As Integer, ByVal fieldList As String) As String
        Dim allFields() As FieldInfo
        Dim aField As FieldInfo
        Dim addStr As New StringBuilder
        Dim loopA As Integer
        Dim loopF As Integer
        Dim fieldValue As Object
        Dim valueText As String
        ' Uppercasing here, together with UCase(aField.Name) in the test below, makes field
        ' selection case-insensitive: "[name]" in the list selects a field declared as Name.
        fieldList = UCase(fieldList)
        ' An endOfStruct of -1 means "through the last element". For example, an array with UBound
        ' 4 gives loopF = 4.
        If endOfStruct = -1 Then
            loopF = UBound(whichStruct)
        Else
            loopF = endOfStruct
            ' Any other end index is clamped to the upper bound, so endOfStruct = 10 on an array
            ' with UBound 4 still stops at 4. startOfStruct is not clamped: an index outside the
            ' array makes Array.GetValue throw.
            If loopF > UBound(whichStruct) Then loopF = UBound(whichStruct)
        End If
        ' If startOfStruct is greater than loopF, the loop body never runs and the function
        ' returns an empty string.
        For loopA = startOfStruct To loopF
            ' Every element gets this [Number] line, whatever fieldList holds, and the index
            ' serves as both prefix and value. Element 3 first yields "3:[Number]=3".
            addStr.Append(CStr(loopA) & ":[Number]=" & CStr(loopA) & vbCrLf)
            ' Type.GetFields without binding flags lists only public fields, not properties or
            ' private fields. The output order of the field lines follows the order this call
            ' returns.
            allFields = whichStruct.GetValue(loopA).GetType.GetFields
            For Each aField In allFields
                ' Wrapping the name in brackets prevents partial matches. A list of "[STATEX]"
                ' does not select a field named State, because "[STATE]" is not a substring of it,
                ' while "[A][STATE]" does select it.
                If Len(fieldList) = 0 OrElse InStr(fieldList, "[" & UCase(aField.Name) & "]") > 0 Then
                    ' The element is fetched again by index. FieldInfo.GetValue reads the field
                    ' from that element object.
                    fieldValue = aField.GetValue(whichStruct.GetValue(loopA))
                    ' A field whose value is Nothing produces no line at all. An element can
                    ' therefore contribute fewer lines than it has selected fields, but it always
                    ' keeps its [Number] line.
                    If (Not IsNothing(fieldValue)) Then
                        ' The characters lorvitorChr gives for &HA and &HD are removed because each
                        ' field is written as one vbCrLf-terminated line; a value with embedded
                        ' line breaks would otherwise spill onto lines that carry no
                        ' "index:[field]=" prefix.
                        valueText = Replace(fieldValue.ToString, lorvitorChr(&HA), "")
                        valueText = Replace(valueText, lorvitorChr(&HD), "")
                        ' The line carries the element index as prefix and the field name as
                        ' declared, not uppercased. A field Name holding "Door 1" on element 3
                        ' gives "3:[Name]=Door 1".
                        addStr.Append(CStr(loopA) & ":[" & aField.Name & "]=" & valueText & vbCrLf)
                    End If
                End If
            Next
        Next
        ' Each appended line ends in vbCrLf, so a non-empty result always ends with a line break.
        Return addStr.ToString
    End Function
    ''' <summary>
    ''' Maps a unit-type name to its Unit_Type_ constant. The name must equal one of the case labels
    ''' exactly, with no trimming, so " CPU" or "CPU " fall through to Case Else. Cases are tested
    ''' top to bottom, and the first matching label returns.
    ''' </summary>
    Public Function UnitTypeText2Number(ByVal was As String) As Byte
        ' The Return value is converted to Byte, the function's result type.
        Select Case was
            Case "CPU"
                Return Unit_Type_CPU   'Zentrale Unit
            Case "PSU"
                Return Unit_Type_PSU   'Netzteil
            Case "CPA"
                Return Unit_Type_CPA   'Zentralen Überwachungsteil (NOZ, ESA) ???
            Case "CRD"
                Return Unit_Type_CRD   '12 ROUT ohne Relais
            Case "IN4"
                Return Unit_Type_IN4   '4 EINGÄNGE +5V
            Case "RE4"
                Return Unit_Type_RE4   '4 Relais
            Case "KPD"
                Return Unit_Type_KPD   'Eingabegerät wie 1L, 2L
            Case "PRT"
                Return Unit_Type_PRT   'drucken nur durch Prot. V7.2 für OS/2 (Drucker)
            Case "DCF"
                Return Unit_Type_DCF   'BasisUhr, Zeitball, POC DCF77 (alt keine Kennung)
            Case "IO1"
                Return Unit_Type_IO1   'CPA, IO32, POC-RUN vom 30.08.96
            Case "MIO"
                Return Unit_Type_MIO   'AL IO32 (M8) oder AxIO32 (M8) - (M6) 32 R : (S8/M6) 32 E
            Case "RXM"
                Return Unit_Type_RXM   'AL IO32R
            Case "S8P"
                Return Unit_Type_S8P   'M6 oder M8
            Case "M31"
                Return Unit_Type_M31   'Meldergruppe
            Case "PMG"
                Return Unit_Type_PMG   'Power management
            Case "THS"
                Return Unit_Type_THS   'BoxRate (Thomson Modem)
            Case "TPA"
                Return Unit_Type_TPA   ' RTC (Thomson Modem)
            Case "NTF"
                Return Unit_Type_NTF
            Case "CRA"
                Return Unit_Type_CRA
            Case "CRB"
                Return Unit_Type_CRB
            Case "CRC"
                Return Unit_Type_CRC   '12 Relais, 2 Eingänge ? Mag Port
            Case "CRE"
                Return Unit_Type_CRE
            Case "9P3"
                Return Unit_Type_9P3
            Case "9CE"
                Return Unit_Type_9CE
            Case "9CW"
                Return Unit_Type_9CW
            Case "9MP"
                Return Unit_Type_9MP
            Case "9P1"
                Return Unit_Type_9P1
            Case "CRF"
                Return Unit_Type_CRF
            Case "ATU"
                Return Unit_Type_ATU
            Case "ACT"
                Return Unit_Type_ACT
            Case "CRG"
                Return Unit_Type_CRG
            Case "CRH"
                Return Unit_Type_CRH
            Case "CMA"
                Return Unit_Type_CMA
            Case "CMB"
                Return Unit_Type_CMB   ' Memoery log
            Case "CMC"
                Return Unit_Type_CMC   ' Memoery log
            Case "CMD"
                Return Unit_Type_CMD   ' Memoery log
            Case "CME"
                Return Unit_Type_CME   ' Memoery log
            Case "CMF"
                Return Unit_Type_CMF   ' Memoery log
            Case "CMG"
                Return Unit_Type_CMG   ' Memoery log
            Case "CMH"
                Return Unit_Type_CMH   ' Memoery log
            Case "IO4"
                Return Unit_Type_IO4
            Case "ABI"
                Return Unit_Type_ABI
            Case "THT"
                Return Unit_Type_THT
            Case "IFT"
                Return Unit_Type_IFT
            Case "CRI"
                Return Unit_Type_CRI
            Case "CMI"
                Return Unit_Type_CMI
            Case "ESP"
                Return Unit_Type_ESP
            Case "CRU"
                Return Unit_Type_CRU
            Case "TIO"
                Return Unit_Type_TIO
            Case "RXP"
                Return Unit_Type_RXP
            Case "O32"
                Return Unit_Type_O32
            Case "PAM"
                Return Unit_Type_PAM
            Case "PAP"
                Return Unit_Type_PAP
            Case "PA4"
                Return Unit_Type_PA4
            Case "CMJ"
                Return Unit_Type_CMJ
            Case "CML"
                Return Unit_Type_CML
            Case "CPC"
                Return Unit_Type_CPC
            Case "K10"
                Return Unit_Type_K10
            Case "SMB"
                Return Unit_Type_SMB
            Case "PAF"
                Return Unit_Type_PAF
            Case "UPE"
                Return Unit_Type_UPE
            Case "CPL"
                Return Unit_Type_CPL
            Case "ADI"
                Return Unit_Type_ADI
            Case "CLC"
                Return Unit_Type_CLC
            Case "CMU"
                Return Unit_Type_CMU
            Case "SIA"
                Return Unit_Type_SIA
            Case "PS5"
                Return Unit_Type_PS5
            Case "UP4"
                Return Unit_Type_UP4
            Case "S8C"
                Return Unit_Type_S8C
            Case "UP2"
                Return Unit_Type_UP2
            Case "IR1"
                Return Unit_Type_IR1
            Case "IOZ"
                Return Unit_Type_IOZ
            Case "IOS"
                Return Unit_Type_IOS
            Case "CCT"
                Return Unit_Type_CCT
            Case "GM7"
                Return Unit_Type_GM7
            Case "AN1"
                Return Unit_Type_AN1
            Case "SNM"
                Return Unit_Type_SNM
            Case "CPT"
                Return Unit_Type_CPT
            Case "MOD"
                Return Unit_Type_MOD
            Case "WNR"
                Return Unit_Type_WNR
            Case "VIP"
                Return Unit_Type_VIP
            Case "CAB"
                Return Unit_Type_CAB
            Case "IPP"
                Return Unit_Type_IPP
            Case "IPS"
                Return Unit_Type_IPS
            Case "LSN"
                Return Unit_Type_LSN
            Case "RPT"
                Return Unit_Type_RPT
            Case "IR3"
                Return Unit_Type_IR3
            Case "NX1"
                Return Unit_Type_NX1
            Case "CMO"
                Return Unit_Type_CMO
            Case "PMX"
                Return Unit_Type_PMX
            Case "PS1"
                Return Unit_Type_PS1
            Case "IPS"
                Return Unit_Type_IPS
            Case "I16"
                Return Unit_Type_I16
            ' Any text not listed, including an empty string or Nothing, yields 255. Callers can
            ' test for 255 to detect a name this function does not know.
            Case Else
                Return 255
        End Select
    End Function
    ''' <summary>
    ''' Maps a Unit_Type_ constant back to its three-character name, covering the names
    ''' UnitTypeText2Number accepts. Select Case tests the constants in order, so if two constants
    ''' shared a value, the earlier case would win. AusnahmeTextFuerTIO only matters for the TIO
    ''' type, as applied after the Select.
    ''' </summary>
    Public Function UnitTypeNumber2SmallName(ByVal typ As Byte, ByVal AusnahmeTextFuerTIO As String) As String
        Dim retvar As String
        ' retvar is set exactly once here, because Case Else covers every value not listed above.
        Select Case typ
            Case Unit_Type_CPU
                retvar = "CPU"      'Zentrale Unit 
            Case Unit_Type_PSU
                retvar = "PSU"      'Netzteil 
            Case Unit_Type_CPA
                retvar = "CPA"      'Zentralen Überwachungsteil (NOZ, ESA) ??? 
            Case Unit_Type_CRD
                retvar = "CRD"      '12 ROUT ohne Relais 
            Case Unit_Type_IN4
                retvar = "IN4"      '4 EINGÄNGE +5V 
            Case Unit_Type_RE4
                retvar = "RE4"      '4 Relais 
            Case Unit_Type_KPD
                retvar = "KPD"      'Eingabegerät wie 1L, 2L 
            Case Unit_Type_PRT
                retvar = "PRT"      'drucken nur durch Prot. V7.2 für OS/2 (Drucker) 
            Case Unit_Type_DCF
                retvar = "DCF"      'BasisUhr, Zeitball, POC DCF77 (alt keine Kennung) 
            Case Unit_Type_IO1
                retvar = "IO1"      'CPA, IO32, POC-RUN vom 30.08.96 
            Case Unit_Type_MIO
                retvar = "MIO"      'AL IO32 (M8) oder AxIO32 (M8) - (M6) 32 R : (S8/M6) 32 E 
            Case Unit_Type_RXM
                retvar = "RXM"      'AL IO32R 
            Case Unit_Type_S8P
                retvar = "S8P"      'M6 oder M8 
            Case Unit_Type_M31
                retvar = "M31"      'Meldergruppe 
            Case Unit_Type_PMG
                retvar = "PMG"      'Power management 
            Case Unit_Type_THS
                retvar = "THS"      'BoxRate (Thomson Modem) 
            Case Unit_Type_TPA
                retvar = "TPA"      ' RTC (Thomson Modem) 
            Case Unit_Type_NTF
                retvar = "NTF"      'Netzteil DC 0100/2100
            Case Unit_Type_CRB
                retvar = "CRB"
            Case Unit_Type_CRC
                retvar = "CRC"      '12 Relais, 2 Eingänge ? Mag Port 
            Case Unit_Type_CRA
                retvar = "CRA"      'Mag Port 
            Case Unit_Type_CRE
                retvar = "CRE"      'TT-Board
            Case Unit_Type_9P3
                retvar = "9P3"
            Case Unit_Type_9CE
                retvar = "9CE"
            Case Unit_Type_9CW
                retvar = "9CW"
            Case Unit_Type_9MP
                retvar = "9MP"
            Case Unit_Type_9P1
                retvar = "9P1"
            Case Unit_Type_CRF
                retvar = "CRF"      'LorvitorNet & LorvitorNet2
            Case Unit_Type_ATU
                retvar = "ATU"      'NONOX
            Case Unit_Type_ACT
                retvar = "ACT"      'NONOX
            Case Unit_Type_CRG
                retvar = "CRG"      'NONOX
            Case Unit_Type_CRH
                retvar = "CRH"      '12 Relais, 2 Eingänge ? Mag Port 
            Case Unit_Type_CMA
                retvar = "CMA"
            Case Unit_Type_CMB
                retvar = "CMB"      ' Memoery log 
            Case Unit_Type_CMC
                retvar = "CMC"      ' Memoery log 
            Case Unit_Type_CMD
                retvar = "CMD"      ' Memoery log 
            Case Unit_Type_CME
                retvar = "CME"      ' Memoery log 
            Case Unit_Type_CMF
                retvar = "CMF"      ' Memoery log 
            Case Unit_Type_CMG
                retvar = "CMG"      ' Memoery log 
            Case Unit_Type_CMH
                retvar = "CMH"      ' Memoery log 
            Case Unit_Type_IO4
                retvar = "IO4"      'Output Relay unit
            Case Unit_Type_ABI
                retvar = "ABI"      'ADI board with BIn/Bout and 24V
            Case Unit_Type_THT
                retvar = "THT"      'Temperatur-Humidity Unit
            Case Unit_Type_IFT
                retvar = "IFT"
            Case Unit_Type_CRI
                retvar = "CRI"      'IP board
            Case Unit_Type_CMI
                retvar = "CMI"      'MiniM1 board Shelter-Unit
            Case Unit_Type_ESP
                retvar = "ESP"
            Case Unit_Type_CRU
                retvar = "CRU"
            Case Unit_Type_TIO
                retvar = "TIO"      ' TransactionalInputOutput Unit
            Case Unit_Type_RXP
                retvar = "RXP"      ' Repeater
            Case Unit_Type_O32
                retvar = "O32"      ' ComResArray
            Case Unit_Type_PAM
                retvar = "PAM"      ' MimoModule
            Case Unit_Type_PAP
                retvar = "PAP"      ' PowerAdapterModule
            Case Unit_Type_PA4
                retvar = "PA4"
            Case Unit_Type_CMJ
                retvar = "CMJ"
            Case Unit_Type_CML
                retvar = "CML"
            Case Unit_Type_CPC
                retvar = "CPC"
            Case Unit_Type_K10
                retvar = "K10"      '  Karten subunit für die Unit_Type_CPC
            Case Unit_Type_SMB
                retvar = "SMB"
            Case Unit_Type_PAF
                retvar = "PAF"
            Case Unit_Type_UPE
                retvar = "UPE"
            Case Unit_Type_CPL
                retvar = "CPL"
            Case Unit_Type_CLC
                retvar = "CLC"
            Case Unit_Type_ADI
                retvar = "ADI"
            Case Unit_Type_CMU
                retvar = "CMU"
            Case Unit_Type_SIA
                retvar = "SIA"      'SIA Alarm unit
            Case Unit_Type_PS5
                retvar = "PS5"
            Case Unit_Type_UP4
                retvar = "UP4"
            Case Unit_Type_S8C
                retvar = "S8C"
            Case Unit_Type_UP2
                retvar = "UP2"
            Case Unit_Type_IOZ
                retvar = "IOZ"
            Case Unit_Type_IR1
                retvar = "IR1"
            Case Unit_Type_IOS
                retvar = "IOS"
            Case Unit_Type_CCT
                retvar = "CCT"
            Case Unit_Type_GM7
                retvar = "GM7"
            Case Unit_Type_AN1
                retvar = "AN1"
            Case Unit_Type_SNM
                retvar = "SNM"
            Case Unit_Type_CPT
                retvar = "CPT"
            Case Unit_Type_MOD
                retvar = "MOD"      'Für Redundante CPU mit Modbus
            Case Unit_Type_WNR
                retvar = "WNR"
            Case Unit_Type_VIP
                retvar = "VIP"
            Case Unit_Type_CAB
                retvar = "CAB"
            Case Unit_Type_IPP
                retvar = "IPP"      'Internet printing ?
            Case Unit_Type_IPS
                retvar = "IPS"      'ServerIPI.exe ?
            Case Unit_Type_LSN
                retvar = "LSN"
            Case Unit_Type_RPT
                retvar = "RPT"
            Case Unit_Type_IR3
                retvar = "IR3"
            Case Unit_Type_NX1
                retvar = "NX1"
            Case Unit_Type_CMO
                retvar = "CMO"
            Case Unit_Type_PMX
                retvar = "PMX"
            Case Unit_Type_PS1
                retvar = "PS1"
            Case Unit_Type_I16
                retvar = "I16"
            ' A type number not listed yields "?" rather than an empty string, so callers always
            ' get printable text.
            Case Else
                retvar = "?"
        End Select
        ' The override applies only after the lookup has produced "TIO", and only when the
        ' override text is non-empty. With typ = Unit_Type_TIO and AusnahmeTextFuerTIO = "XYZ",
        ' the result is "XYZ". For every other type the parameter is ignored, and an empty string
        ' or Nothing leaves "TIO", because Len of Nothing is 0.
        If Len(AusnahmeTextFuerTIO) > 0 AndAlso retvar = "TIO" Then retvar = AusnahmeTextFuerTIO
        Return retvar
    End Function

    ''' <summary>
    ''' Returns the display text for an input state in the language chosen by the language byte.
    ''' Each language case holds the same six Input_State_ constants with its own wording. A state
    ''' value outside those six returns "?" in every language.
    ''' </summary>
    Public Function InputStateName(ByVal language As Byte, ByVal state As Byte) As String
        ' Only the language numbers with a case below have their own texts. Every other value,
        ' including 0, 6, 8 and anything above 13, lands in Case Else.
        Select Case language
            ' Language 1 returns the same English texts as the Case Else fallback. Changing a word
            ' in one of them leaves the other unchanged.
            Case 1
                Select Case state
                    Case Input_State_Close
                        Return "closed"
                    Case Input_State_Open
                        Return "open"
                    Case Input_State_SabOpen
                        Return "sab open"
                    Case Input_State_SabClose
                        Return "sab closed"
                    Case Input_State_Open2
                        Return "open 2"
                    Case Input_State_Unknown
                        Return "unknown"
                    Case Else
                        Return "?"
                End Select
            ' For language 2 the texts start with a capital letter, unlike the lowercase texts of
            ' language 1.
            Case 2
                Select Case state
                    Case Input_State_Close
                        Return "Zu"
                    Case Input_State_Open
                        Return "Offen"
                    Case Input_State_SabOpen
                        Return "Sabo Offen"
                    Case Input_State_SabClose
                        Return "Sabo Zu"
                    Case Input_State_Open2
                        Return "Offen 2"
                    Case Input_State_Unknown
                        Return "Unbekannt"
                    Case Else
                        Return "?"
                End Select
            Case 3
                Select Case state
                    Case Input_State_Close
                        Return "fermé"
                    Case Input_State_Open
                        Return "ouvert"
                    Case Input_State_SabOpen
                        Return "sabo ouvert"
                    Case Input_State_SabClose
                        Return "sabo fermé"
                    Case Input_State_Open2
                        Return "ouvert 2"
                    Case Input_State_Unknown
                        Return "inconnu"
                    Case Else
                        Return "?"
                End Select
            Case 4
                Select Case state
                    Case Input_State_Close
                        Return "chiuso"
                    Case Input_State_Open
                        Return "aperto"
                    Case Input_State_SabOpen
                        Return "sabotaggio aperto"
                    Case Input_State_SabClose
                        Return "sabotaggio chiuso"
                    Case Input_State_Open2
                        Return "aperto 2"
                    Case Input_State_Unknown
                        Return "non definito"
                    Case Else
                        Return "?"
                End Select
            Case 5
                Select Case state
                    Case Input_State_Close
                        Return "inchisa"
                    Case Input_State_Open
                        Return "deschisa"
                    Case Input_State_SabOpen
                        Return "sab. deschis"
                    Case Input_State_SabClose
                        Return "sab. inchis"
                    Case Input_State_Open2
                        Return "deschisa 2"
                    Case Input_State_Unknown
                        Return "nedefinit"
                    Case Else
                        Return "?"
                End Select
            ' Languages 7 and 10 return the same word for Input_State_Close but differ for the
            ' other states.
            Case 7
                Select Case state
                    Case Input_State_Close
                        Return "lukket"
                    Case Input_State_Open
                        Return "åben"
                    Case Input_State_SabOpen
                        Return "sabo åben"
                    Case Input_State_SabClose
                        Return "sabo kort."
                    Case Input_State_Open2
                        Return "åben 2"
                    Case Input_State_Unknown
                        Return "ukendt"
                    Case Else
                        Return "?"
                End Select
            ' This case lists Input_State_Unknown before Input_State_Open2. The result is still
            ' the same as in the other languages, because each state value matches only its own
            ' case.
            Case 9
                Select Case state
                    Case Input_State_Close
                        Return "stängt"
                    Case Input_State_Open
                        Return "öppen"
                    Case Input_State_SabOpen
                        Return "sabo öppen"
                    Case Input_State_SabClose
                        Return "sabo kort."
                    Case Input_State_Unknown
                        Return "okänd"
                    Case Input_State_Open2
                        Return "öppen 2"
                    Case Else
                        Return "?"
                End Select
            Case 10
                Select Case state
                    Case Input_State_Close
                        Return "lukket"
                    Case Input_State_Open
                        Return "åpen"
                    Case Input_State_SabOpen
                        Return "sab-åpen"
                    Case Input_State_SabClose
                        Return "sab-kort."
                    Case Input_State_Open2
                        Return "åpen 2"
                    Case Input_State_Unknown
                        Return "ukjent"
                    Case Else
                        Return "?"
                End Select
            Case 11
                Select Case state
                    Case Input_State_Close
                        Return "Gesloten"
                    Case Input_State_Open
                        Return "Open"
                    Case Input_State_SabOpen
                        Return "Sab-Open"
                    Case Input_State_SabClose
                        Return "Sab-Gesl."
                    Case Input_State_Open2
                        Return "Open 2"
                    Case Input_State_Unknown
                        Return "Onbekende"
                    Case Else
                        Return "?"
                End Select
            Case 12
                Select Case state
                    Case Input_State_Close
                        ' Chr maps values above 127 through the current ANSI code page. The
                        ' character inserted into this word therefore depends on the machine's
                        ' system locale.
                        Return "Zaklju" & Chr(232) & "an"
                    Case Input_State_Open
                        Return "Otvorena"
                    Case Input_State_SabOpen
                        Return "Otvorena sab."
                    Case Input_State_SabClose
                        Return "Kratkospojena sab."
                    Case Input_State_Open2
                        Return "Otvorena 2"
                    Case Input_State_Unknown
                        Return "Nepoznat"
                    Case Else
                        Return "?"
                End Select
            Case 13
                Select Case state
                    Case Input_State_Close
                        Return "Zárt"
                    Case Input_State_Open
                        Return "Nyitott"
                    Case Input_State_SabOpen
                        Return "Szab-nyitott"
                    Case Input_State_SabClose
                        Return "Szab-rövid"
                    Case Input_State_Open2
                        Return "Nyitott 2"
                    Case Input_State_Unknown
                        Return "Ismeretlen"
                    Case Else
                        Return "?"
                End Select
            ' The fallback repeats language 1's English texts, so an unsupported language number
            ' still gives readable text instead of "?".
            Case Else
                Select Case state
                    Case Input_State_Close
                        Return "closed"
                    Case Input_State_Open
                        Return "open"
                    Case Input_State_SabOpen
                        Return "sab open"
                    Case Input_State_SabClose
                        Return "sab closed"
                    Case Input_State_Open2
                        Return "open 2"
                    Case Input_State_Unknown
                        Return "unknown"
                    ' As in every language table, a state byte that matches none of the six
                    ' constants returns "?".
                    Case Else
                        Return "?"
                End Select
        End Select
    End Function

End Class
