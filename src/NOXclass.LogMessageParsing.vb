' Splits one free-text event-log message, written in one of nine panel languages, into a user
' name, an area name, an area state, a login flag and a login location, all handed back through
' ByRef parameters. A Select on the language code runs a fixed chain of prefix tests and marker
' searches for that language. Later steps in a case overwrite values set by earlier ones, so the
' order of the blocks decides which result wins. After the Select, shared clean-up steps tidy the
' user name and area state whatever the language. Apart from the IsNumber check, the method works
' only on its parameters and locals and keeps nothing between calls.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports EvreFen.ServerLicense

Partial Public Class NOXclass
    Inherits System.Object
    Implements INOXClass, System.IDisposable

    ''' <summary>
    ''' Only userName, areaName and areaState are cleared on entry. isLoginMessage and locationName
    ''' are only ever assigned, never reset, so a caller that reuses its variables keeps the
    ''' previous values when a message is not a login. Handled language codes are 1, 2, 3, 4, 5, 7,
    ''' 8, 9 and 11; any other code skips all parsing, and only the shared clean-up after the Select
    ''' runs. Every handled case calls StartsWith on fullLogMessage, so it needs a real string
    ''' there.
    ''' </summary>
    Public Sub LogMessageExtractInformation(ByVal fullLogMessage As String,
                                         ByVal forWhichLanguage As Byte,
                                         ByRef userName As String,
                                         ByRef areaName As String,
                                         ByRef areaState As String,
                                         ByRef isLoginMessage As Boolean,
                                         ByRef locationName As String)
        ' Holds whichever marker text is being searched for at the moment. In the arm-error chains
        ' it ends as the matched reason phrase, but only that phrase's position is used
        ' afterwards.
        Dim firstIdentifier As String = ""
        ' Used only in the area-state blocks, as the "by user" marker whose last occurrence ends
        ' the state text.
        Dim secondIdentifier As String = ""
        ' Used only in the area-state blocks, as the "changed to" marker that separates the area
        ' name from the new state.
        Dim thirdIdentifier As String = ""
        ' Raised by any recognised message prefix; when set, the generic "by user" step pulls the
        ' user name from the end of the message.
        Dim messageRelevant As Boolean
        ' A reusable 1-based position. Depending on the step it holds a prefix length, the
        ' position of a marker, or a position inside areaName or userName. No step relies on the
        ' value left by a previous step.
        Dim nPosAreaName As Integer
        ' A second reusable 1-based position: the start of an arm-error reason phrase, the last
        ' "by" marker, or the last opening parenthesis.
        Dim indexInAreaTable As Integer
        ' Position of the last "(" in userName, used only by the final numeric-suffix strip.
        Dim tempIndex As Integer
        ' Set by "acknowledged"-type prefixes; after the Select it causes the last word of the
        ' user name to be dropped.
        Dim acknowledged As Boolean
        ' Holds the bracket content while the final step tests whether it is a dash-separated
        ' number.
        Dim tempString As String
        ' Reset so that a message matching no rule returns empty strings, for example an empty
        ' message, where every prefix test and InStr call fails.
        userName = ""
        areaName = ""
        areaState = ""
        ' Each case is an independent run of If blocks with no ElseIf, so one message can satisfy
        ' several tests. The last assignment to an output wins.
        Select Case forWhichLanguage
            ' English rules. Markers used: " by " for the acting user, " changed to " for a state
            ' change, " in area " for an area name before a parenthesis, and " from user " for
            ' warnings.
            Case 1 'English
                ' Login messages raise both flags. The location lies between a fixed-length prefix
                ' and the first " by ".
                If fullLogMessage.StartsWith("login ") Then
                    isLoginMessage = True
                    messageRelevant = True
                    firstIdentifier = " by "
                    ' InStr finds the first " by ", so a user name containing " by " does not
                    ' shorten the location. The user step later uses the last occurrence instead.
                    nPosAreaName = InStr(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        ' Only the length of "Login at " (9) matters, so the case of the letters
                        ' makes no difference. Example "login at PC1 by Bob": " by " is at 13, so
                        ' Mid(s, 10, 13-9-1=3) gives "PC1".
                        locationName = Mid(fullLogMessage, Len("Login at ") + 1, nPosAreaName - Len("Login at ") - 1)
                    End If
                End If
                ' Marks area messages as relevant so the user is read. Area name and state are
                ' parsed by a later block with the same prefix.
                If fullLogMessage.StartsWith("area ") Then
                    messageRelevant = True
                End If
                ' Acknowledgement messages also strip a trailing word from the user name after the
                ' Select.
                If fullLogMessage.StartsWith("acknowledged ") Then
                    messageRelevant = True
                    acknowledged = True
                End If
                ' These prefix tests only raise messageRelevant. Overlapping prefixes, such as "PC
                ' Interface " and "PC Interface", simply set the same flag twice.
                If fullLogMessage.StartsWith("PC Interface ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("user '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("warning deactivated") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("specialday") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("timeprofile") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Area groups") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' For arm-error messages the area name sits between the fixed prefix and the first
                ' reason phrase found. nPosAreaName is set to the prefix length, 11, so the name
                ' starts at position 12.
                If fullLogMessage.StartsWith("arm-errors ") Then
                    messageRelevant = True
                    nPosAreaName = Len("arm-errors ")
                    ' The reason phrases are tried in turn until one is found. Only where it
                    ' starts matters, so when one phrase begins with another (for example "no
                    ' access" and "no access in slave-area") either match gives the same cut.
                    firstIdentifier = "no access"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "no access in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active alarms"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active alarms in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active detect.(slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "in blocktime (slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Area not in target state"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active detectors"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    ' The name ends two characters before the phrase, which drops the separating
                    ' space. Example "arm-errors area Hall no access": the phrase is at 22, so
                    ' Mid(s, 12, 22-11-2=9) gives "area Hall". If no phrase is found, areaName
                    ' stays empty.
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Removes the leading area keyword, turning "area Hall" into "Hall".
                    If areaName.StartsWith("area ") Then
                        areaName = Mid(areaName, Len("area ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("new user ") Then
                    messageRelevant = True
                End If
                ' Any recognised message takes its user from the text after the last " by ".
                ' InStrRev is used so that earlier " by " words, such as one inside a location,
                ' are skipped.
                If messageRelevant Then
                    firstIdentifier = " by "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        ' The count Len - pos - Len(marker) + 2 is one more than the text after
                        ' the marker, so the marker's trailing space is included and Trim removes
                        ' it. Example "login at PC1 by Bob" (length 19, marker at 13): Right(s,
                        ' 19-13-4+2=4) gives " Bob", trimmed to "Bob".
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Simulated-input messages carry the user after " user: " at the very end. This
                ' runs whether or not messageRelevant is set and overwrites any earlier user name.
                If fullLogMessage.StartsWith("Simulated input state change: Input ") Then
                    firstIdentifier = " user: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    ' Starting at pos + Len(marker) lands exactly on the first character after the
                    ' marker, so no Trim is needed here.
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' A state change needs both " changed to " and, anywhere in the message, a " by ".
                ' The name lies before the first marker; the state lies between it and the last "
                ' by ".
                If fullLogMessage.StartsWith("area ") Then
                    secondIdentifier = " by "
                    thirdIdentifier = " changed to "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            ' Starting Mid at Len("area ") = 5 instead of 6 takes in the prefix's
                            ' trailing space, which Trim removes. Example "area Hall changed to
                            ' armed by Bob": " changed to " is at 10, so Mid(s, 5, 5) gives "
                            ' Hall", which becomes "Hall".
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("area "), _
                                                nPosAreaName - Len("area ")))
                            ' Continuing that example: the last " by " is at 27, so Mid(s,
                            ' 10+12=22, 27-10-12=5) gives "armed".
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' "warning deactivated..." also begins with "warning ", so the generic step may
                ' already have set a user. When " from user " is present, the text after its last
                ' occurrence replaces that value.
                If fullLogMessage.StartsWith("warning ") Then
                    firstIdentifier = " from user "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every English message regardless of prefix and overrides any area name
                ' set earlier. The area lies between " in area " and the last "(" in the message;
                ' with no "(" the earlier value is kept.
                nPosAreaName = InStr(fullLogMessage, " in area ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        ' Example "alarm in area Hall by Bob (3)": the marker is at 6 and "(" at
                        ' 27, so Mid(s, 15, 12) gives "Hall by Bob ".
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" in area "), _
                                       indexInAreaTable - nPosAreaName - Len(" in area "))
                        ' The embedded " by " is searched within the extracted name, not within
                        ' the whole message.
                        nPosAreaName = InStr(areaName, " by ")
                        If nPosAreaName > 0 Then
                            ' Left with the marker position keeps the space before "by", so the
                            ' example above yields "Hall " with a trailing space that is not
                            ' trimmed here.
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' French rules follow the same pattern with the markers " par ", " modifié dans ", "
            ' dans section ", " par utilisateur " and " Utilisateurs: ".
            Case 3 'French
                If fullLogMessage.StartsWith("Login ") Then
                    isLoginMessage = True
                    messageRelevant = True
                    firstIdentifier = " par "
                    nPosAreaName = InStr(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        ' "Login à " is 8 characters. Example "Login à PC1 par Bob": " par " is at
                        ' 12, so Mid(s, 9, 12-8-1=3) gives "PC1".
                        locationName = Mid(fullLogMessage, Len("Login à ") + 1, nPosAreaName - Len("Login à ") - 1)
                    End If
                End If
                ' French area messages start with "Sections "; the state change for them is parsed
                ' further down.
                If fullLogMessage.StartsWith("Sections ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Quittancé ") Then
                    messageRelevant = True
                    acknowledged = True
                End If
                If fullLogMessage.StartsWith("Utilisateurs '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Avertissement détecteur désactivé") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Jour  spécial") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("profil temps") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Area groups") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Prefix length 20 puts the area name's first character at position 21. Example
                ' "Erreurs d'armements Sections Hall Pas d'accès": the phrase is at 35, so Mid(s,
                ' 21, 13) gives "Sections Hall".
                If fullLogMessage.StartsWith("Erreurs d'armements ") Then
                    messageRelevant = True
                    nPosAreaName = Len("Erreurs d'armements ")
                    ' The French reason phrases are tried in order and the first one present ends
                    ' the area name. Some entries are English phrases, which match only if the
                    ' message contains that exact English text.
                    firstIdentifier = "Pas d'accès"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "pas d'accès dans partion esclave"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Alarmes actives"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Alarmes actives dans partion esclave"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "détec.actifs(esclave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "hors temps accès(esc)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Entretien en attente"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Area not in target state"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Détecteurs actifs"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Removing "Sections " (9 characters) from "Sections Hall" leaves "Hall".
                    If areaName.StartsWith("Sections ") Then
                        areaName = Mid(areaName, Len("Sections ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("Nouvel utilisateur ") Then
                    messageRelevant = True
                End If
                ' Generic user step for French: the text after the last " par ", with the marker's
                ' trailing space trimmed away.
                If messageRelevant Then
                    firstIdentifier = " par "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Same name/state split as the other languages, using " modifié dans " for the
                ' change and the last " par " as the end of the state.
                If fullLogMessage.StartsWith("Sections ") Then
                    secondIdentifier = " par "
                    thirdIdentifier = " modifié dans "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            ' Starting at Len("Sections ") = 9 includes the space after the
                            ' keyword; Trim removes it.
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("Sections "), _
                                                nPosAreaName - Len("Sections ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' The user follows " Utilisateurs: " at the end of simulated-detector messages and
                ' overwrites any earlier user value.
                If fullLogMessage.StartsWith("Etat du détecteur simulé: détecteur ") Then
                    firstIdentifier = " Utilisateurs: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' When " par utilisateur " is present it replaces the user from the generic step.
                ' The generic step would otherwise have read "utilisateur ..." after the last "
                ' par ".
                If fullLogMessage.StartsWith("Avertissement ") Then
                    firstIdentifier = " par utilisateur "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every French message: the area lies between " dans section " and the
                ' last "(", cut before any embedded " par ", keeping the space before it.
                nPosAreaName = InStr(fullLogMessage, " dans section ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" dans section "), _
                                       indexInAreaTable - nPosAreaName - Len(" dans section "))
                        nPosAreaName = InStr(areaName, " par ")
                        If nPosAreaName > 0 Then
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' Italian rules use the markers " da ", " modificato in ", " in sezione ", " da utente
            ' " and " utenti: ".
            Case 4 'Italian
                If fullLogMessage.StartsWith("login ") Then
                    isLoginMessage = True
                    messageRelevant = True
                    firstIdentifier = " da "
                    nPosAreaName = InStr(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        ' "login su " is 9 characters. Example "login su PC1 da Bob": " da " is at
                        ' 13, so Mid(s, 10, 3) gives "PC1".
                        locationName = Mid(fullLogMessage, Len("login su ") + 1, nPosAreaName - Len("login su ") - 1)
                    End If
                End If
                If fullLogMessage.StartsWith("sezione ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Ripristinato ") Then
                    messageRelevant = True
                    acknowledged = True
                End If
                If fullLogMessage.StartsWith("utenti '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("giorno di chiusura") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("profilo di tempo") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Gruppi sezioni") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Prefix length 21, so the area name starts at position 22 and ends two characters
                ' before the first reason phrase found.
                If fullLogMessage.StartsWith("errore d'inserimento ") Then
                    messageRelevant = True
                    nPosAreaName = Len("errore d'inserimento ")
                    ' Phrases are tried in order; only the first match's position is used to end
                    ' the area name.
                    firstIdentifier = "accesso negato"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "accesso sezione slave negato"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "allarmi attivi"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "allarmi attivi nella sezione slave"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "rivelatori attivi (Slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Fuori tempo d'accesso (Slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "avvertimenti attivi"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Sezione non nello stato previsto"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "avvertimenti attivi in sezione slave"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "rivelatori attivi"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Drops the leading "sezione " (8 characters) from the extracted name.
                    If areaName.StartsWith("sezione ") Then
                        areaName = Mid(areaName, Len("sezione ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("nuovo utente ") Then
                    messageRelevant = True
                End If
                ' Generic Italian user step: the text after the last " da ".
                If messageRelevant Then
                    firstIdentifier = " da "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' The name lies before " modificato in "; the state runs from after that marker up
                ' to the last " da ".
                If fullLogMessage.StartsWith("sezione ") Then
                    secondIdentifier = " da "
                    thirdIdentifier = " modificato in "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("sezione "), _
                                                nPosAreaName - Len("sezione ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' The user follows the last " utenti: " and overwrites any earlier value.
                If fullLogMessage.StartsWith("Simulazione cambiam. di stato ingresso: Ingresso ") Then
                    firstIdentifier = " utenti: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' For messages starting "avvertimento ", the text after the last " da utente "
                ' replaces any earlier user value.
                If fullLogMessage.StartsWith("avvertimento ") Then
                    firstIdentifier = " da utente "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every Italian message: the area lies between " in sezione " and the
                ' last "(", cut before an embedded " da ", keeping the space before it.
                nPosAreaName = InStr(fullLogMessage, " in sezione ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" in sezione "), _
                                       indexInAreaTable - nPosAreaName - Len(" in sezione "))
                        nPosAreaName = InStr(areaName, " da ")
                        If nPosAreaName > 0 Then
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' German rules use the markers " durch ", " geändert in ", " in Bereich ", " durch
            ' Benutzer " and " Benutzer: ". German also treats any message containing " angemeldet
            ' bei " as relevant.
            Case 2 'German
                If fullLogMessage.StartsWith("Login ") Then
                    isLoginMessage = True
                    messageRelevant = True
                    firstIdentifier = " durch "
                    nPosAreaName = InStr(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        ' "Login bei " is 10 characters. Example "Login bei PC1 durch Bob": "
                        ' durch " is at 14, so Mid(s, 11, 14-10-1=3) gives "PC1".
                        locationName = Mid(fullLogMessage, Len("Login bei ") + 1, nPosAreaName - Len("Login bei ") - 1)
                    End If
                End If
                If fullLogMessage.StartsWith("Bereich ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Quittierung ") Then
                    messageRelevant = True
                    acknowledged = True
                End If
                If fullLogMessage.StartsWith("Benutzer '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Warnung Deaktivierter") Then
                    messageRelevant = True
                End If
                ' This one test searches anywhere in the message rather than at its start. The
                ' same phrase is used after the Select as a last resort for the user name in every
                ' language.
                If InStr(fullLogMessage, " angemeldet bei ") > 0 Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Zu-Tag") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Zeitprofil") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Bereichsgruppen") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Prefix "Schaltfehler " is 13 characters, so the area name starts at position 14.
                If fullLogMessage.StartsWith("Schaltfehler ") Then
                    messageRelevant = True
                    nPosAreaName = Len("Schaltfehler ")
                    ' Reason phrases are tried in this order. Where a longer phrase begins with a
                    ' shorter one tried earlier, both start at the same place, so the cut is the
                    ' same.
                    firstIdentifier = "Keine Berechtigung"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Keine Berechtigung in Slavebereich"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "anstehende Alarme"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "anstehende Alarme in Slave-Bereich"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Aktive Melder (Slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "in Sperrzeit (Slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "anstehende Warnungen"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Sicherungsbereich nicht in Zielzustand"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Aktive Warnungen in Slavebereich"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Aktive Melder"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Strips the leading "Bereich " (8 characters) so only the area's own name
                    ' remains.
                    If areaName.StartsWith("Bereich ") Then
                        areaName = Mid(areaName, Len("Bereich ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("Neuer Benutzer ") Then
                    messageRelevant = True
                End If
                ' Generic German user step: the text after the last " durch ". For "... durch
                ' Benutzer Max" this gives "Benutzer Max" until the "Warnung " block refines it.
                If messageRelevant Then
                    firstIdentifier = " durch "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' The name lies before " geändert in "; the state runs from after it to the last "
                ' durch ", and both are trimmed.
                If fullLogMessage.StartsWith("Bereich ") Then
                    secondIdentifier = " durch "
                    thirdIdentifier = " geändert in "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("Bereich "), _
                                                nPosAreaName - Len("Bereich ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' The user follows the last " Benutzer: " and overwrites any earlier value.
                If fullLogMessage.StartsWith("Eingangszustandsänderung simuliert: Eingang ") Then
                    firstIdentifier = " Benutzer: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' Example "Warnung Deaktivierter Melder durch Benutzer Max": the generic step
                ' gives "Benutzer Max", and this block replaces it with the text after " durch
                ' Benutzer ", "Max".
                If fullLogMessage.StartsWith("Warnung ") Then
                    firstIdentifier = " durch Benutzer "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every German message and overrides earlier area names.
                nPosAreaName = InStr(fullLogMessage, " in Bereich ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        ' Example "Alarm in Bereich Halle durch Max (12)": the marker is at 6 and
                        ' "(" at 34, so Mid(s, 18, 16) gives "Halle durch Max ".
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" in Bereich "), _
                                       indexInAreaTable - nPosAreaName - Len(" in Bereich "))
                        nPosAreaName = InStr(areaName, " durch ")
                        If nPosAreaName > 0 Then
                            ' " durch " is at 6 inside that text, so Left(.., 6) leaves "Halle "
                            ' with its trailing space.
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' Danish rules use the markers " af ", " ændret til ", " i område ", " af bruger " and
            ' " bruger: ".
            Case 7 'Danish
                If fullLogMessage.StartsWith("logind ") Then
                    isLoginMessage = True
                    messageRelevant = True
                    firstIdentifier = " af "
                    nPosAreaName = InStr(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        ' "logind ved " is 11 characters. Example "logind ved PC1 af Bob": " af "
                        ' is at 15, so Mid(s, 12, 15-11-1=3) gives "PC1".
                        locationName = Mid(fullLogMessage, Len("logind ved ") + 1, nPosAreaName - Len("logind ved ") - 1)
                    End If
                End If
                If fullLogMessage.StartsWith("område ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("kvitteret ") Then
                    messageRelevant = True
                    acknowledged = True

                End If
                If fullLogMessage.StartsWith("bruger '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("varsling udkoblet") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("specialdage") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("tidsprofil") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Area groups") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Prefix "koblingsfejl " is 13 characters, so the area name starts at position 14.
                If fullLogMessage.StartsWith("koblingsfejl ") Then
                    messageRelevant = True
                    nPosAreaName = Len("koblingsfejl ")
                    ' Danish and English reason phrases are mixed in this chain; the first found
                    ' ends the area name.
                    firstIdentifier = "ingen adgang"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "ingen adgang i slave-område"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktive alarmer"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktive alarmer i slave-områder"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktiv detekt.(slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "i sperretid (slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Area not in target state"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktive detektorer"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Drops the leading "område " from the extracted name.
                    If areaName.StartsWith("område ") Then
                        areaName = Mid(areaName, Len("område ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("ny bruger ") Then
                    messageRelevant = True
                End If
                ' Generic Danish user step: the text after the last " af ", trimmed.
                If messageRelevant Then
                    firstIdentifier = " af "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' The name lies before " ændret til "; the state runs from after it to the last "
                ' af ".
                If fullLogMessage.StartsWith("område ") Then
                    secondIdentifier = " af "
                    thirdIdentifier = " ændret til "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("område "), _
                                                nPosAreaName - Len("område ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' The user follows the last " bruger: " and overwrites any earlier value.
                If fullLogMessage.StartsWith("Simuleret indgangs skift: Indgang ") Then
                    firstIdentifier = " bruger: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' With " af bruger " present, the name after it replaces the generic result, which
                ' would otherwise start with "bruger ".
                If fullLogMessage.StartsWith("varsling ") Then
                    firstIdentifier = " af bruger "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every Danish message: the area lies between " i område " and the last
                ' "(", cut before an embedded " af ", keeping the space before it.
                nPosAreaName = InStr(fullLogMessage, " i område ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" i område "), _
                                       indexInAreaTable - nPosAreaName - Len(" i område "))
                        nPosAreaName = InStr(areaName, " af ")
                        If nPosAreaName > 0 Then
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' Romanian rules use the markers " de catre ", " schimbata in ", " in partitia ", " de
            ' la utilizator " and " utilizator: ". Login messages here raise the flags but never
            ' set locationName.
            Case 5 'Romanian
                If fullLogMessage.StartsWith("conectat ") Then
                    isLoginMessage = True
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("partitie ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("recunoscut ") Then
                    messageRelevant = True
                    acknowledged = True

                End If
                If fullLogMessage.StartsWith("PC Interface ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("utilizator '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("atentionare detector dezactivat") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("zi libera") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("profil de timp") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Area groups") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Prefix "erori de armare " is 16 characters, so the area name starts at position
                ' 17.
                If fullLogMessage.StartsWith("erori de armare ") Then
                    messageRelevant = True
                    nPosAreaName = Len("erori de armare ")
                    ' Romanian and English reason phrases are tried in order; the first one
                    ' present ends the area name.
                    firstIdentifier = "accesul nu este permis"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "accesul nu este permis in partitia secundara"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "alarme active"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "alarme active in partitia secundara"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "detector activ (slave)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "in fereastra de timp interzisa"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Area not in target state"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "detectori activi"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Drops the leading "partitie " (9 characters) from the extracted name.
                    If areaName.StartsWith("partitie ") Then
                        areaName = Mid(areaName, Len("partitie ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("utilizator nou ") Then
                    messageRelevant = True
                End If
                ' Generic Romanian user step: the text after the last " de catre ", with the
                ' marker's trailing space trimmed away.
                If messageRelevant Then
                    firstIdentifier = " de catre "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' The name lies before " schimbata in "; the state runs from after it to the last
                ' " de catre ".
                If fullLogMessage.StartsWith("partitie ") Then
                    secondIdentifier = " de catre "
                    thirdIdentifier = " schimbata in "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("partitie "), _
                                                nPosAreaName - Len("partitie ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' Romanian uses the English simulated-input prefix but the Romanian " utilizator:
                ' " marker for the user that follows.
                If fullLogMessage.StartsWith("Simulated input state change: Input ") Then
                    firstIdentifier = " utilizator: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' With " de la utilizator " present, the text after its last occurrence replaces
                ' any earlier user value.
                If fullLogMessage.StartsWith("atentionare ") Then
                    firstIdentifier = " de la utilizator "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every Romanian message: the area lies between " in partitia " and the
                ' last "(", cut before an embedded " de catre ".
                nPosAreaName = InStr(fullLogMessage, " in partitia ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" in partitia "), _
                                       indexInAreaTable - nPosAreaName - Len(" in partitia "))
                        nPosAreaName = InStr(areaName, " de catre ")
                        If nPosAreaName > 0 Then
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' Portuguese rules use the markers " por ", " alterada para ", " na área ", " do
            ' utilizador " and " Utilizadores: ". Some prefixes, such as "arm-errors ", "user '"
            ' and "warning deactivated", are the English ones. Login here sets no location.
            Case 8 'Portuguese
                If fullLogMessage.StartsWith("Login ") Then
                    isLoginMessage = True
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Área ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Reconhecido ") Then
                    messageRelevant = True
                    acknowledged = True

                End If
                If fullLogMessage.StartsWith("PC Interface ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("user '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("warning deactivated") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Dia especial") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Perfil de hora") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Area groups") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Uses the English prefix (11 characters), so the area name starts at position 12;
                ' the reason phrases that follow are mostly Portuguese.
                If fullLogMessage.StartsWith("arm-errors ") Then
                    messageRelevant = True
                    nPosAreaName = Len("arm-errors ")
                    firstIdentifier = "Sem acesso"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Sem acesso na area-escrava"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Alarmes activos"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Alarmes activos na area-escrava"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Detector activo(escravo)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "No tempo bloqueio (escravo)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Area not in target state"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Detectores activos"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Drops the leading "Área " from the extracted name.
                    If areaName.StartsWith("Área ") Then
                        areaName = Mid(areaName, Len("Área ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("Novo utilizador ") Then
                    messageRelevant = True
                End If
                ' Generic Portuguese user step: the text after the last " por ".
                If messageRelevant Then
                    firstIdentifier = " por "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' The name lies before " alterada para "; the state runs from after it to the last
                ' " por ".
                If fullLogMessage.StartsWith("Área ") Then
                    secondIdentifier = " por "
                    thirdIdentifier = " alterada para "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("Área "), _
                                                nPosAreaName - Len("Área ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' The user follows the last " Utilizadores: " and overwrites any earlier value.
                If fullLogMessage.StartsWith("Simulação de alteração do estado entrada: Entrada ") Then
                    firstIdentifier = " Utilizadores: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' With " do utilizador " present, the text after its last occurrence replaces any
                ' earlier user value.
                If fullLogMessage.StartsWith("Aviso ") Then
                    firstIdentifier = " do utilizador "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every Portuguese message: the area lies between " na área " and the
                ' last "(", cut before an embedded " por ".
                nPosAreaName = InStr(fullLogMessage, " na área ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" na área "), _
                                       indexInAreaTable - nPosAreaName - Len(" na área "))
                        nPosAreaName = InStr(areaName, " por ")
                        If nPosAreaName > 0 Then
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' Dutch rules use the markers " door ", " verandert in ", " in gebied ", " door
            ' gebruiker " and " gebruiker: ".
            Case 11 'Dutch
                If fullLogMessage.StartsWith("login ") Then
                    isLoginMessage = True
                    messageRelevant = True
                    firstIdentifier = " door "
                    nPosAreaName = InStr(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        ' "login at " is 9 characters. Example "login at PC1 door Jan": " door "
                        ' is at 13, so Mid(s, 10, 3) gives "PC1".
                        locationName = Mid(fullLogMessage, Len("login at ") + 1, nPosAreaName - Len("login at ") - 1)
                    End If
                End If
                If fullLogMessage.StartsWith("Gebied ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("bevestigd ") Then
                    messageRelevant = True
                    acknowledged = True

                End If
                If fullLogMessage.StartsWith("gebruiker '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("waarschuwingen gedeactiveerde") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("speciale dag") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("tijdprofiel") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Area groups") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Prefix "inschakel-errors " is 17 characters, so the area name starts at position
                ' 18.
                If fullLogMessage.StartsWith("inschakel-errors ") Then
                    messageRelevant = True
                    nPosAreaName = Len("inschakel-errors ")
                    ' Reason phrases are tried in order; the first one present sets where the area
                    ' name ends.
                    firstIdentifier = "geen toegang"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "geen toegang in deelgebied"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "actieve alarmen"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "actieve alarmen°in deelgebied"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "act. ing.(deelgeb.)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "in bloktijd(deelgeb.)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "actieve waarschuwingen"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Area not in target state"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "actieve ingangen"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Drops the leading "Gebied " (7 characters) from the extracted name.
                    If areaName.StartsWith("Gebied ") Then
                        areaName = Mid(areaName, Len("Gebied ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("nieuwe gebruiker ") Then
                    messageRelevant = True
                End If
                ' Generic Dutch user step: the text after the last " door ".
                If messageRelevant Then
                    firstIdentifier = " door "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' The name lies before " verandert in "; the state runs from after it to the last
                ' " door ".
                If fullLogMessage.StartsWith("Gebied ") Then
                    secondIdentifier = " door "
                    thirdIdentifier = " verandert in "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("Gebied "), _
                                                nPosAreaName - Len("Gebied ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' The user follows the last " gebruiker: " and overwrites any earlier value.
                If fullLogMessage.StartsWith("Gesimuleerde ingangsstatus verandert: Ingang ") Then
                    firstIdentifier = " gebruiker: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' With " door gebruiker " present, its trailing name replaces the generic result,
                ' which would otherwise begin with "gebruiker ".
                If fullLogMessage.StartsWith("waarschuwing ") Then
                    firstIdentifier = " door gebruiker "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every Dutch message: the area lies between " in gebied " and the last
                ' "(", cut before an embedded " door ".
                nPosAreaName = InStr(fullLogMessage, " in gebied ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" in gebied "), _
                                       indexInAreaTable - nPosAreaName - Len(" in gebied "))
                        nPosAreaName = InStr(areaName, " door ")
                        If nPosAreaName > 0 Then
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
            ' Swedish rules use the markers " av ", " ändrad till ", " i område ", " av användare
            ' " and " användare: ". Login sets the flags but no location.
            Case 9 'Swedish
                If fullLogMessage.StartsWith("login ") Then
                    isLoginMessage = True
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("område ") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("kvitterad ") Then
                    messageRelevant = True
                    acknowledged = True
                End If
                If fullLogMessage.StartsWith("användare '") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("varning urkopplad") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("specialdagar") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("tidsprofil") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("Area groups") Then
                    messageRelevant = True
                End If
                If fullLogMessage.StartsWith("PC Interface") Then
                    messageRelevant = True
                End If
                ' Prefix "tillkop.fel " is 12 characters, so the area name starts at position 13.
                If fullLogMessage.StartsWith("tillkop.fel ") Then
                    messageRelevant = True
                    nPosAreaName = Len("tillkop.fel ")
                    ' Swedish and English reason phrases are tried in order; the first found ends
                    ' the area name.
                    firstIdentifier = "ingen inträde"
                    indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "inget inträde i slav-område"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktiva larm"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktiva larm i slav-område"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktiv detekt.(slav)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "i spärrtid (slav)"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktiva varningar"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "Area not in target state"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "active warnings in slave-area"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable = 0 Then
                        firstIdentifier = "aktiva detektorer"
                        indexInAreaTable = InStr(fullLogMessage, firstIdentifier)
                    End If
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, nPosAreaName + 1, indexInAreaTable - nPosAreaName - 2)
                    End If
                    ' Drops the leading "område " from the extracted name.
                    If areaName.StartsWith("område ") Then
                        areaName = Mid(areaName, Len("område ") + 1)
                    End If
                End If
                If fullLogMessage.StartsWith("ny användare ") Then
                    messageRelevant = True
                End If
                ' Generic Swedish user step: the text after the last " av ". For "varning
                ' urkopplad ... av användare Eva" it gives "användare Eva" until the "varning "
                ' block refines it.
                If messageRelevant Then
                    firstIdentifier = " av "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' The name lies before " ändrad till "; the state runs from after it to the last "
                ' av ".
                If fullLogMessage.StartsWith("område ") Then
                    secondIdentifier = " av "
                    thirdIdentifier = " ändrad till "
                    nPosAreaName = InStr(fullLogMessage, thirdIdentifier)
                    If nPosAreaName > 0 Then
                        indexInAreaTable = InStrRev(fullLogMessage, secondIdentifier)
                        If indexInAreaTable > 0 Then
                            areaName = Trim(Mid(fullLogMessage, _
                                                Len("område "), _
                                                nPosAreaName - Len("område ")))
                            areaState = Trim(Mid(fullLogMessage, _
                                                 nPosAreaName + Len(thirdIdentifier), _
                                                 indexInAreaTable - nPosAreaName - Len(thirdIdentifier)))
                        End If
                    End If
                End If
                ' The user follows the last " användare: " and overwrites any earlier value.
                If fullLogMessage.StartsWith("Simulerad ändring av ingångsstatus: Ingång ") Then
                    firstIdentifier = " användare: "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    userName = Mid(fullLogMessage, nPosAreaName + Len(firstIdentifier))
                End If
                ' With " av användare " present, the trailing name, "Eva" in the example, replaces
                ' the generic result.
                If fullLogMessage.StartsWith("varning ") Then
                    firstIdentifier = " av användare "
                    nPosAreaName = InStrRev(fullLogMessage, firstIdentifier)
                    If nPosAreaName > 0 Then
                        userName = Trim(Right(fullLogMessage, Len(fullLogMessage) _
                                                              - nPosAreaName _
                                                              - Len(firstIdentifier) + 2))
                    End If
                End If
                ' Runs for every Swedish message: the area lies between " i område " and the last
                ' "(", cut before an embedded " av ", keeping the space before it.
                nPosAreaName = InStr(fullLogMessage, " i område ")
                If nPosAreaName > 0 Then
                    indexInAreaTable = InStrRev(fullLogMessage, "(")
                    If indexInAreaTable > 0 Then
                        areaName = Mid(fullLogMessage, _
                                       nPosAreaName + Len(" i område "), _
                                       indexInAreaTable - nPosAreaName - Len(" i område "))
                        nPosAreaName = InStr(areaName, " av ")
                        If nPosAreaName > 0 Then
                            areaName = Left(areaName, nPosAreaName)
                        End If
                    End If
                End If
        End Select

        ' For acknowledgements, everything after the last space of the user name is dropped. "Bob
        ' X" has its last space at 4, so Left gives "Bob " and Trim gives "Bob". A one-word name
        ' has no space and is kept.
        If acknowledged Then
            If userName <> "" Then
                nPosAreaName = InStrRev(userName, " ")
                If nPosAreaName > 0 Then
                    userName = Trim(Left(userName, nPosAreaName))
                End If
            End If
        End If
        ' A user name that starts with "[I" and ends with "]" is cleared entirely.
        If Left(userName, 2) = "[I" And Right(userName, 1) = "]" Then
            userName = ""
        End If
        ' Fallback for any language: if no user was found, the text before " angemeldet bei " is
        ' taken. "Bob angemeldet bei PC1" has the marker at 4, so the user is "Bob".
        If userName = "" Then
            nPosAreaName = InStr(fullLogMessage, " angemeldet bei ")
            If nPosAreaName > 0 Then
                userName = Left(fullLogMessage, nPosAreaName - 1)
            End If
        End If
        ' The name "Slaveoperation", ignoring surrounding spaces, is not reported as a user.
        If Trim(userName) = "Slaveoperation" Then
            userName = ""
        End If
        ' Any parenthesised tail is cut from the state and the rest trimmed: "armed (2)" has "("
        ' at 7, so Left 6 and Trim give "armed".
        If InStr(areaState, "(") > 0 Then
            areaState = Trim(Left(areaState, InStr(areaState, "(") - 1))
        End If
        ' Any exception from this final step is caught and ignored, so userName keeps whatever
        ' value it had when the failure happened.
        Try
            If userName.EndsWith(")") Then
                tempIndex = InStrRev(userName, "(")
                ' Requiring the "(" past position 1 keeps a name that consists only of a bracket.
                If tempIndex > 1 Then
                    ' For "Bob (12-34)" the "(" is at 5, so this yields "12-34)" and the next step
                    ' drops the ")".
                    tempString = Mid(userName, tempIndex + 1)
                    tempString = Left(tempString, Len(tempString) - 1)
                    ' Only bracket content containing a dash is considered; removing the dashes
                    ' turns "12-34" into "1234" for the IsNumber test.
                    If InStr(tempString, "-") > 0 Then
                        tempString = Replace(tempString, "-", "")
                        If IsNumber(tempString) Then
                            ' Left with the "(" position minus one keeps the space before the
                            ' bracket, so "Bob (12-34)" becomes "Bob " and is not trimmed again.
                            userName = Left(userName, tempIndex - 1)
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
        End Try
    End Sub
End Class
