' Tracks whether the event-manager tables cached on the PC side still match the controller's, and
' decodes raw trigger and action records into typed structures with readable descriptions. The
' four fAsk functions resize each cached table to its controller count, find the first entry whose
' version is stale and request it. Whenever they do, they clear EVENT_MANAGER_DATA_ON_DATE, so the
' next EventManagerHandleSubscription call that finds every version matching sees a false-to-true
' change and raises event_Manager_On_Date. All of this runs only while
' NEO240EN_EVENT_SUBSCRIPTION_ACTIVE is set, and a subscription lapses at
' NEO240EN_EVENT_SUBSCRIPTION_TIMEOUT. The decoders pick a type from the first character of the
' trimmed trigger code, or from the first two action bytes, and return Nothing for any other type
' or for data that is too short.
Imports System.IO.Ports
Imports System.Text

Partial Public Class NEO240EN


#Region "Events managment"



    'PRIVATE SUPPORT VARIABLE USED

    Private NEO240EN_EVENT_SUBSCRIPTION_TIMEOUT As Date


    ''' <summary>
    ''' Runs the subscription check in three steps: it stops when no subscription is active, ends
    ''' the subscription once NEO240EN_EVENT_SUBSCRIPTION_TIMEOUT is reached, and otherwise compares
    ''' the version arrays to find whether the cached data is up to date.
    ''' </summary>
    Private Sub EventManagerHandleSubscription()
        Dim i, l As UShort
        Dim allInfoUpdated As Boolean
        l = 1
        'do nothing if subscription is not active
        If Not NEO240EN_EVENT_SUBSCRIPTION_ACTIVE Then Exit Sub

        'disable events checking if subscription has been active for much time
        If Date.Now >= NEO240EN_EVENT_SUBSCRIPTION_TIMEOUT Then
            ' Clearing both flags on timeout means a later subscription starts as "not on date",
            ' so its first full match raises the event again.
            NEO240EN_EVENT_SUBSCRIPTION_ACTIVE = False
            EVENT_MANAGER_DATA_ON_DATE = False
            Exit Sub
        End If
        'check data versions: I suppose everything is up to date
        allInfoUpdated = True
        ' Versions are compared from EVENTS_STATUS up to INSTALLED_EVENTS, so every table in
        ' that range must match the controller before the data counts as up to date.
        For i = NEO_DATA_VERSIONS.EVENTS_STATUS To NEO_DATA_VERSIONS.INSTALLED_EVENTS
            'if a value is different stop checking
            If NEO240EN_DATA_VERSION_IN_DLL(i) <> NEO240EN_DATA_VERSION_IN_NEO(i) Then
                ' One mismatch is enough to call the data stale, so the loop stops at the first
                ' differing table.
                allInfoUpdated = False
                Exit For
            End If
        Next
        'if all info are updated and DL was not updated then update and
        'raise event because is the first time all info was updated
        If EVENT_MANAGER_DATA_ON_DATE <> allInfoUpdated Then
            ' The flag is stored on every change in either direction, but work is done only on the
            ' false-to-true change, so the event fires once per change and not on every call while
            ' the data stays current.
            EVENT_MANAGER_DATA_ON_DATE = allInfoUpdated
            If allInfoUpdated = True Then
                ' GPIO usage is refreshed before the event is raised, so handlers of
                ' event_Manager_On_Date already see the updated usage.
                Call UpdateGPIOUsageByEventManager()
                RaiseEvent event_Manager_On_Date()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True when a request for trigger entries was sent. It returns False when the
    ''' subscription is inactive, because Exit Function returns the default value.
    ''' </summary>
    Private Function fAskMissingTriggersInfo() As Boolean
        Dim mustUpdate As Boolean
        Dim i As UShort
        mustUpdate = False
        'do nothing if subscription is not active
        If Not NEO240EN_EVENT_SUBSCRIPTION_ACTIVE Then Exit Function
        ' With no triggers on the controller, the cached array is dropped and the table's DLL
        ' version is set to the controller's, so EventManagerHandleSubscription counts this table
        ' as current without any request.
        If neo.events.tCount = 0 Then
            mustUpdate = False
            neo.events.tInstalled = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_TRIGGERS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_TRIGGERS)
        Else
            ' Resizes the cache to the controller count while keeping existing entries. Added
            ' slots hold default values, so their dataVer differs unless the controller version
            ' equals that default, and they are requested. Extra trailing entries are dropped when
            ' the count shrinks.
            ReDim Preserve neo.events.tInstalled(neo.events.tCount - 1)
            ' Index i is 1-based and the entry read is i - 1. Example: with tCount = 3, entries 0
            ' and 1 current and entry 2 stale, the loop exits with i = 3.
            For i = 1 To neo.events.tCount
                If neo.events.tInstalled(i - 1).dataVer = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_TRIGGERS) Then
                Else
                    ' The empty Then branch means only a mismatch does anything; the first stale
                    ' entry ends the scan.
                    mustUpdate = True
                    Exit For
                End If
            Next
        End If
        If mustUpdate Then
            ' Passes the 1-based position of the first stale entry. When every entry matches,
            ' nothing is requested and this table's DLL version is left as it is.
            foGetInstalledTriggers(i)
            ' Marks the data as not on date, so EventManagerHandleSubscription can see a new
            ' false-to-true change once the controller's answers bring the versions into line.
            EVENT_MANAGER_DATA_ON_DATE = False
        End If

        Return mustUpdate
    End Function
    ''' <summary>
    ''' Same scheme as fAskMissingTriggersInfo, applied to the installed-conditions table, its
    ''' cCount and cInstalled, and foGetInstalledConditions.
    ''' </summary>
    Private Function fAskMissingConditionsInfo() As Boolean
        Dim mustUpdate As Boolean
        Dim i As UShort
        mustUpdate = False
        'do nothing if subscription is not active
        If Not NEO240EN_EVENT_SUBSCRIPTION_ACTIVE Then Exit Function
        ' An empty condition table is treated as current at once by copying the controller's
        ' version into the DLL array.
        If neo.events.cCount = 0 Then
            mustUpdate = False
            neo.events.cInstalled = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_CONDITIONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_CONDITIONS)
        Else
            ReDim Preserve neo.events.cInstalled(neo.events.cCount - 1)
            ' The scan is 1-based; the request at foGetInstalledConditions receives the position
            ' of the first condition whose dataVer differs.
            For i = 1 To neo.events.cCount
                If neo.events.cInstalled(i - 1).dataVer = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_CONDITIONS) Then
                Else
                    mustUpdate = True
                    Exit For
                End If
            Next
        End If
        If mustUpdate Then
            foGetInstalledConditions(i)
            EVENT_MANAGER_DATA_ON_DATE = False
        End If

        Return mustUpdate
    End Function
    ''' <summary>
    ''' Same scheme as the trigger and condition checks, applied to the installed-actions table, its
    ''' aCount and aInstalled, and foGetInstalledActions.
    ''' </summary>
    Private Function fAskMissingActionsInfo() As Boolean
        Dim mustUpdate As Boolean
        Dim i As UShort
        mustUpdate = False
        'do nothing if subscription is not active
        If Not NEO240EN_EVENT_SUBSCRIPTION_ACTIVE Then Exit Function
        ' With no actions, the cache is cleared and the actions version is marked as matching.
        If neo.events.aCount = 0 Then
            mustUpdate = False
            neo.events.aInstalled = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_ACTIONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_ACTIONS)
        Else
            ReDim Preserve neo.events.aInstalled(neo.events.aCount - 1)
            ' The loop stops at the first stale action and leaves i on its 1-based position for
            ' foGetInstalledActions.
            For i = 1 To neo.events.aCount
                If neo.events.aInstalled(i - 1).dataVer = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_ACTIONS) Then
                Else
                    mustUpdate = True
                    Exit For
                End If
            Next
        End If
        If mustUpdate Then
            foGetInstalledActions(i)
            EVENT_MANAGER_DATA_ON_DATE = False
        End If

        Return mustUpdate
    End Function
    ''' <summary>
    ''' Same scheme again for the installed-events table, using eCount, eInstalled and
    ''' foGetInstalledEvents.
    ''' </summary>
    Private Function fAskMissingEventsInfo() As Boolean
        Dim mustUpdate As Boolean
        Dim i As UShort
        mustUpdate = False
        'do nothing if subscription is not active
        If Not NEO240EN_EVENT_SUBSCRIPTION_ACTIVE Then Exit Function
        ' An empty event table needs no request, and its version is copied so that the range check
        ' in EventManagerHandleSubscription can pass.
        If neo.events.eCount = 0 Then
            mustUpdate = False
            neo.events.eInstalled = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_EVENTS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_EVENTS)
        Else
            ReDim Preserve neo.events.eInstalled(neo.events.eCount - 1)
            ' Finds the first event entry whose dataVer is behind the controller's; i holds its
            ' 1-based position when the loop exits early.
            For i = 1 To neo.events.eCount
                If neo.events.eInstalled(i - 1).dataVer = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_EVENTS) Then
                Else
                    mustUpdate = True
                    Exit For
                End If
            Next
        End If
        If mustUpdate Then
            foGetInstalledEvents(i)
            EVENT_MANAGER_DATA_ON_DATE = False
        End If

        Return mustUpdate
    End Function

#End Region

#Region "Events data manipulation"


    ''' <summary>
    ''' Equals the largest value a UInt16 can hold.
    ''' </summary>
    Public Const COBRANET_BUNDLE_MAX_VALUE As Integer = 65535

#Region "TRIGGER DECODER"
    ''' <summary>
    ''' Builds a sT_Trigger_GPIO from a code whose first character is TRIGGER_TYPE_GPIO and whose
    ''' characters 1–2 are decimal digits. The trimmed code needs at least three characters, or
    ''' Substring or the Byte conversion throws to the caller.
    ''' </summary>
    Private Shared Function fDecodeTriggerGPIO(ByVal trig As sT_TRIGGER) As Object
        Dim gpioNum As Byte
        Dim gpioECI As Boolean
        Dim ss As String
        Dim tri As New sT_Trigger_GPIO
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_GPIO
                gpioNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                ' Numbers below TRIGGER_GPIO_ECI_OFFSET are plain GPIO lines. The offset value
                ' itself is the general ECI trigger, and higher numbers are ECI triggers counted
                ' from 20.
                If gpioNum < TRIGGER_GPIO_ECI_OFFSET Then
                    ss = "GPIO trigger with " + "index " + gpioNum.ToString
                ElseIf gpioNum = TRIGGER_GPIO_ECI_OFFSET Then
                    ss = "GPIO-ECI General"
                Else
                    ss = "GPIO-ECI trigger with index " + (gpioNum - 20).ToString
                End If
                tri.id = trig.id
                tri.code = trig.code
                tri.name = trig.name
                tri.desc = trig.desc
                tri.info = ss
                ' Every number at or above the offset, including the general one, is stored with
                ' 20 subtracted and eci set to True. Example: digits "25" give gpioNum 5 with eci
                ' True when the offset is at most 25.
                If gpioNum >= TRIGGER_GPIO_ECI_OFFSET Then
                    tri.gpioNum = CType(gpioNum - 20, Byte)
                    gpioECI = True
                Else
                    tri.gpioNum = gpioNum
                    gpioECI = False
                End If
                tri.eci = gpioECI
                Return tri
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Builds a UDP command trigger. The command bytes come from trig.data, and the digits in the
    ''' code are parsed but not stored.
    ''' </summary>
    Private Shared Function fDecodeTriggerCommandUDP(ByVal trig As sT_TRIGGER) As Object
        Dim id, codeNum As Byte
        Dim ss As String
        Dim isText As Boolean
        Dim txtCmd As String
        Dim tri As New sT_Trigger_COMMAND_UDP
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_UDP
                ' A UDP trigger without a command payload cannot be described, so it is rejected.
                If trig.data Is Nothing Then Return Nothing

                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)

                ss = "UDP command trigger"
                ' Only payloads that fCheckValidTextByteArray accepts are decoded as ASCII. Any
                ' other payload keeps its raw bytes in cmd_bin and gets a placeholder text.
                If fCheckValidTextByteArray(trig.data) Then
                    isText = True
                    txtCmd = Encoding.ASCII.GetString(trig.data)
                Else
                    isText = False
                    txtCmd = "<Not text command>"
                End If
                ss += ": " + txtCmd
                tri.id = trig.id
                tri.code = trig.code
                tri.name = trig.name
                tri.desc = trig.desc
                tri.info = ss
                tri.cmd_bin = trig.data
                tri.cmd_text = txtCmd
                tri.is_text_cmd = isText
                Return tri
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Handles both RS485 code characters. The PA and VA variants differ only in the description
    ''' and the portVA flag.
    ''' </summary>
    Private Shared Function fDecodeTriggerCommandRS485(ByVal trig As sT_TRIGGER) As Object
        Dim id, codeNum As Byte
        Dim ss As String
        Dim isText As Boolean
        Dim txtCmd As String
        Dim portVA As Boolean
        Dim tri As New sT_Trigger_COMMAND_RS485
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_RS485_PA, TRIGGER_TYPE_RS485_VA
                If trig.data Is Nothing Then Return Nothing

                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)

                ' The code character is read a second time to tell the VA port from the PA port
                ' within the shared Case.
                If CChar(trig.code.Trim.Substring(0, 1)) = TRIGGER_TYPE_RS485_VA Then
                    ss = "RS485 (VA port) command trigger"
                    portVA = True
                Else
                    ss = "RS485 (PA port) command trigger"
                    portVA = False
                End If
                If fCheckValidTextByteArray(trig.data) Then
                    isText = True
                    txtCmd = Encoding.ASCII.GetString(trig.data)
                Else
                    isText = False
                    txtCmd = "<Not text command>"
                End If
                ss += ": " + txtCmd
                tri.id = trig.id
                tri.code = trig.code
                tri.name = trig.name
                tri.desc = trig.desc
                tri.info = ss
                tri.cmd_bin = trig.data
                tri.cmd_text = txtCmd
                tri.is_text_cmd = isText
                tri.portVA = portVA
                Return tri
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Two code forms lead to an event trigger. The simple form takes the event number from the
    ''' code digits, and the advanced form takes the event number and activation from the first two
    ''' data bytes.
    ''' </summary>
    Private Shared Function fDecodeTriggerEvent(ByVal trig As sT_TRIGGER) As Object
        Dim eventId As Byte
        Dim id, codeNum As Byte
        Dim ss As String
        Dim activ As TRIGGER_ACTIVATION_TYPES
        Dim tri As New sT_Trigger_EVENT
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_EVENT
                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                eventId = codeNum
                ' The simple form has no activation byte and is fixed to EVENT_OFF, so it always
                ' reads as "ends".
                activ = TRIGGER_ACTIVATION_TYPES.EVENT_OFF
            Case TRIGGER_TYPE_EVENT_ADV
                If trig.data Is Nothing Then Return Nothing
                If trig.data.Length < 2 Then Return Nothing

                id = trig.id
                eventId = trig.data(0)
                ' Example: data {7, value of EVENT_ON} gives "Trigger when event 7 starts". An
                ' activation value outside the four named ones leaves just "Trigger when event 7".
                activ = CType(trig.data(1), TRIGGER_ACTIVATION_TYPES)
            Case Else
                Return Nothing
        End Select

        ss = "Trigger when event " + eventId.ToString
        If activ = TRIGGER_ACTIVATION_TYPES.EVENT_OFF Then
            ss += " ends"
        ElseIf activ = TRIGGER_ACTIVATION_TYPES.EVENT_ON Then
            ss += " starts"
        ElseIf activ = TRIGGER_ACTIVATION_TYPES.LEVEL_ON Then
            ss += " is active"
        ElseIf activ = TRIGGER_ACTIVATION_TYPES.LEVEL_OFF Then
            ss += " is inactive"
        End If
        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        tri.eventId = eventId
        tri.activation = activ
        Return tri
    End Function
    ''' <summary>
    ''' Condition triggers carry only the condition index, parsed from code characters 1–2. No data
    ''' bytes are read.
    ''' </summary>
    Private Shared Function fDecodeTriggerCondition(ByVal trig As sT_TRIGGER) As Object
        Dim condId As Byte
        Dim id, codeNum As Byte
        Dim ss As String
        Dim tri As New sT_Trigger_CONDITION
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_CONDITION
                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                condId = codeNum
            Case Else
                Return Nothing
        End Select

        ss = "Condition trigger with index " + condId.ToString

        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        tri.condId = condId
        Return tri
    End Function
    ''' <summary>
    ''' Input-level triggers need two data bytes: the input number, where 0 means any input, and a
    ''' level byte that is stored negated.
    ''' </summary>
    Private Shared Function fDecodeTriggerInput(ByVal trig As sT_TRIGGER) As Object
        Dim id, codeNum As Byte
        Dim ss As String
        Dim input As Byte
        Dim level As SByte
        Dim tri As New sT_Trigger_INPUT
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_INPUT
                If trig.data Is Nothing Then Return Nothing
                If trig.data.Length < 2 Then Return Nothing

                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                input = trig.data(0)
                ' CSByte accepts 0–127, so level ends up between -127 and 0; a byte above 127
                ' raises an overflow to the caller. Example: data {3, 20} gives "Trigger when
                ' input #3 has level -20 dB or higher".
                level = -1 * CSByte(trig.data(1))
            Case Else
                Return Nothing
        End Select
        If input = 0 Then
            ss = "Trigger when any input"
        Else
            ss = "Trigger when input #" + input.ToString
        End If
        ss = ss + " has level " + level.ToString + " dB or higher"

        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        tri.inputNum = input
        tri.level = level
        Return tri
    End Function
    ''' <summary>
    ''' Time triggers need six data bytes, holding the start hour, minute and second followed by the
    ''' finish hour, minute and second.
    ''' </summary>
    Private Shared Function fDecodeTriggerTime(ByVal trig As sT_TRIGGER) As Object
        Dim id, codeNum As Byte
        Dim startH, startM, startS As Byte
        Dim finishH, finishM, finishS As Byte
        Dim ss As String
        Dim tri As New sT_Trigger_TIME
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_TIME
                If trig.data Is Nothing Then Return Nothing
                If trig.data.Length < 6 Then Return Nothing

                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                startH = trig.data(0)
                startM = trig.data(1)
                startS = trig.data(2)
                finishH = trig.data(3)
                finishM = trig.data(4)
                finishS = trig.data(5)
            Case Else
                Return Nothing
        End Select

        ' Equal start and finish describe a single moment instead of a period. Example:
        ' {8,0,0,8,0,0} gives "Time single trigger, at 08:00:00". D2 pads each part to two digits.
        If startH = finishH And startM = finishM And startS = finishS Then
            ss = "Time single trigger, at " + _
                    startH.ToString("D2") + ":" + startM.ToString("D2") + ":" + startS.ToString("D2")
        Else
            ss = "Time period trigger, starts at " + _
                    startH.ToString("D2") + ":" + startM.ToString("D2") + ":" + startS.ToString("D2") + _
                 ", finishes at " + _
                    finishH.ToString("D2") + ":" + finishM.ToString("D2") + ":" + finishS.ToString("D2")
        End If

        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        tri.startH = startH
        tri.startM = startM
        tri.startS = startS
        tri.finishH = finishH
        tri.finishM = finishM
        tri.finishS = finishS
        Return tri
    End Function
    ''' <summary>
    ''' Date triggers select a layout with data(0). Each layout checks its own minimum length, and
    ''' only the fields that layout uses are filled; the rest stay 0.
    ''' </summary>
    Private Shared Function fDecodeTriggerDate(trig As sT_TRIGGER) As Object
        Dim day(), id, codeNum As Byte
        Dim startY, startM, startD As Int32
        Dim finishY, finishM, finishD As Int32
        Dim ss As String, ss1, ss2, ss3 As String
        Dim h1 As Byte
        Dim i1 As Int32
        Dim subT As Byte
        Dim tri As New sT_Trigger_DATE
        ' day stays Nothing except for the day-of-the-week layout, so dow is Nothing for single
        ' and period triggers.
        day = Nothing
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_DATE
                If trig.data Is Nothing Then Return Nothing
                If trig.data.Length <= 0 Then Return Nothing

                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                subT = trig.data(0)
                Select Case subT
                    Case TRIGGER_DATE_TYPE.DATE_SINGLE
                        If trig.data.Length < 4 Then Return Nothing

                        ' A year byte is an offset from 2000, and 0 means any year. A month or day
                        ' of 0 also prints as "Any". Example: year 0, month 3, day 0 gives
                        ' "03/Any/Any".
                        i1 = trig.data(1)
                        If i1 > 0 Then
                            startY = 2000 + i1
                        Else
                            startY = 0
                        End If
                        startM = trig.data(2)
                        startD = trig.data(3)

                        finishY = 0
                        finishM = 0
                        finishD = 0

                        If startY = 0 Then ss1 = "Any" Else ss1 = startY.ToString
                        If startM = 0 Then ss2 = "Any" Else ss2 = startM.ToString("D2")
                        If startD = 0 Then ss3 = "Any" Else ss3 = startD.ToString("D2")
                        ' The text is written month/day/year, while the bytes are ordered year,
                        ' month, day.
                        ss = "Date single trigger, at " & ss2 + "/" + ss3 + "/" + ss1
                    Case TRIGGER_DATE_TYPE.DATE_PERIOD
                        ' A period needs seven bytes: the subtype plus year, month and day for
                        ' both start and finish, each decoded with the same "0 means Any" rule.
                        If trig.data.Length < 7 Then Return Nothing

                        i1 = trig.data(1)
                        If i1 > 0 Then
                            startY = 2000 + i1
                        Else
                            startY = 0
                        End If
                        startM = trig.data(2)
                        startD = trig.data(3)
                        i1 = trig.data(4)
                        If i1 > 0 Then
                            finishY = 2000 + i1
                        Else
                            finishY = 0
                        End If
                        finishM = trig.data(5)
                        finishD = trig.data(6)

                        If startY = 0 Then ss1 = "Any" Else ss1 = startY.ToString
                        If startM = 0 Then ss2 = "Any" Else ss2 = startM.ToString("D2")
                        If startD = 0 Then ss3 = "Any" Else ss3 = startD.ToString("D2")
                        ss = "Date period trigger, from " & ss2 + "/" + ss3 + "/" + ss1
                        If finishY = 0 Then ss1 = "Any" Else ss1 = finishY.ToString
                        If finishM = 0 Then ss2 = "Any" Else ss2 = finishM.ToString("D2")
                        If finishD = 0 Then ss3 = "Any" Else ss3 = finishD.ToString("D2")
                        ss += " to " & ss2 + "/" + ss3 + "/" + ss1
                    Case TRIGGER_DATE_TYPE.DAY_OF_THE_WEEK
                        ' Day numbers start at data(2), and data(1) is not read in this layout.
                        ' day gets Length - 2 elements.
                        ReDim day(trig.data.Length - 3)
                        Array.Copy(trig.data, 2, day, 0, trig.data.Length - 2)

                        ss = "Date day-of-the-week trigger, on "
                        For h1 = 0 To day.Length - 1
                            ' A comma goes before each middle name and " or " before the last one.
                            ' Example: days {1,3,5} give "on Monday, Wednesday or Friday". A
                            ' single day gets no separator.
                            If h1 > 0 And h1 < day.Length - 1 Then ss += ", "
                            If h1 = day.Length - 1 And day.Length > 1 Then ss += " or "
                            Select Case day(h1)
                                Case 0
                                    ss2 = "Sunday"
                                Case 1
                                    ss2 = "Monday"
                                Case 2
                                    ss2 = "Tuesday"
                                Case 3
                                    ss2 = "Wednesday"
                                Case 4
                                    ss2 = "Thursday"
                                Case 5
                                    ss2 = "Friday"
                                Case 6
                                    ss2 = "Saturday"
                                ' Numbers outside 0–6 add an empty name but still get their
                                ' separator.
                                Case Else
                                    ss2 = ""
                            End Select
                            ss += ss2
                        Next
                    Case Else
                        Return Nothing
                End Select
            Case Else
                Return Nothing
        End Select

        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        tri.subType = subT
        tri.startY = startY
        tri.startM = startM
        tri.startD = startD
        tri.finishY = finishY
        tri.finishM = finishM
        tri.finishD = finishD
        tri.dow = day
        Return tri
    End Function
    ''' <summary>
    ''' ACSI triggers need at least three data bytes, holding the device type, address and button; 0
    ''' in any of them means any.
    ''' </summary>
    Private Shared Function fDecodeTriggerAcsi(ByVal trig As sT_TRIGGER) As Object
        Dim bt, addrNum, buttonNum As Byte
        Dim ss As String
        Dim ba() As Byte = Nothing
        Dim typeCode, codeNum As Byte
        Dim type, addr, button As String
        Dim tri As New sT_Trigger_ACSI
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_ACSI, TRIGGER_TYPE_ACSI_VA
                If trig.data Is Nothing Then Return Nothing
                If trig.data.Length <= 2 Then Return Nothing

                bt = trig.id
                addrNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                typeCode = trig.data(0)
                ' The address parsed from the code digits is overwritten here, so the description
                ' uses data(1).
                addrNum = trig.data(1)
                buttonNum = trig.data(2)
            Case Else
                Return Nothing
        End Select

        ' Type codes 1 and 2 have fixed names. Any other non-zero code is shown as "Unknown" with
        ' its number. Example: {0,0,4} gives "type=<any>, addr=<any>, button=4".
        If typeCode = 0 Then
            type = "<any>"
        ElseIf typeCode = 1 Then
            type = "MPS8Z"
        ElseIf typeCode = 2 Then
            type = "VAP1"
        Else
            type = "Unknown, code=" + typeCode.ToString
        End If
        If addrNum = 0 Then
            addr = "<any>"
        Else
            addr = addrNum.ToString
        End If
        If buttonNum = 0 Then
            button = "<any>"
        Else
            button = buttonNum.ToString
        End If
        ss = "ACSI trigger with type=" + type + ", addr=" + addr + ", button=" + button

        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        ' The stored fields are the raw data bytes, not the display strings.
        tri.type = trig.data(0)
        tri.addr = trig.data(1)
        tri.button = trig.data(2)
        Return tri
    End Function
    ''' <summary>
    ''' SYS triggers take a system status type from data(0) and an activation from data(1). Both
    ''' bytes are converted straight to their enums.
    ''' </summary>
    Private Shared Function fDecodeTriggerSYS(ByVal trig As sT_TRIGGER) As Object
        Dim sq() As Byte = Nothing
        Dim id, codeNum As Byte
        Dim type As TRIGGER_SYS_TYPES
        Dim act As TRIGGER_ACTIVATION_TYPES
        Dim typeS, actS As String
        Dim ss As String
        Dim tri As New sT_Trigger_SYS
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_SYS
                If trig.data Is Nothing Then Return Nothing
                If trig.data.Length < 2 Then Return Nothing

                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                type = trig.data(0)
                act = trig.data(1)
            Case Else
                Return Nothing
        End Select

        ' Each label starts as "unknown" and is replaced only by a matching enum value, so
        ' unrecognised bytes still produce a description.
        typeS = "unknown"
        If type = TRIGGER_SYS_TYPES.PA Then typeS = "PA Status"
        If type = TRIGGER_SYS_TYPES.VA Then typeS = "VA Status"
        If type = TRIGGER_SYS_TYPES.FLT Then typeS = "FLT Status"
        If type = TRIGGER_SYS_TYPES.DIS Then typeS = "DIS Status"
        actS = "unknown"
        If act = TRIGGER_ACTIVATION_TYPES.LEVEL_ON Then actS = "is ON"
        If act = TRIGGER_ACTIVATION_TYPES.LEVEL_OFF Then actS = "is OFF"
        If act = TRIGGER_ACTIVATION_TYPES.EVENT_ON Then actS = "enters ON"
        If act = TRIGGER_ACTIVATION_TYPES.EVENT_OFF Then actS = "enters OFF"
        ss = "SYS trigger with " + typeS + " when " + actS

        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        tri.type = type
        tri.act = act
        Return tri
    End Function
    ''' <summary>
    ''' ECI triggers read a 16-bit ECI number from the first two data bytes, with the high byte
    ''' first.
    ''' </summary>
    Private Shared Function fDecodeTriggerECI(ByVal trig As sT_TRIGGER) As Object
        Dim sq() As Byte = Nothing
        Dim end16(1) As Byte
        Dim eci As UInt16
        Dim id, codeNum As Byte
        Dim ss As String
        Dim tri As New sT_Trigger_ECI
        Select Case CChar(trig.code.Trim.Substring(0, 1))
            Case TRIGGER_TYPE_ECI
                If trig.data Is Nothing Then Return Nothing
                If trig.data.Length < 2 Then Return Nothing

                id = trig.id
                codeNum = CType(trig.code.Trim.Substring(1, 2), Byte)
                Array.Copy(trig.data, end16, 2)
                ' BitConverter uses the host's byte order. Reversing the pair makes data(0) the
                ' high byte on a little-endian host. Example: {1, 2} gives 258.
                Array.Reverse(end16)
                eci = BitConverter.ToUInt16(end16, 0)
            Case Else
                Return Nothing
        End Select

        ss = "Trigger ECI #" + eci.ToString


        tri.id = trig.id
        tri.code = trig.code
        tri.name = trig.name
        tri.desc = trig.desc
        tri.info = ss
        tri.eciNum = eci
        Return tri
    End Function

#End Region
#Region "ACTION DECODER"
    ''' <summary>
    ''' Routes a raw action to its type-specific decoder. The first two bytes of act.action hold the
    ''' action code with the high byte first, and the record must be at least four bytes long.
    ''' </summary>
    Friend Shared Function fDecodeAction(ByVal act As sT_ACTION) As Object
        ' Any runtime error in this function or the decoders it calls jumps to fERR, so failures
        ' come back as Nothing and are not raised.
        On Error GoTo fERR
        'dochessi if invalid data 
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 4 Then Return Nothing

        'find action type for data choose
        Dim codeBytes(1) As Byte
        Dim endCode As UInt16
        Dim act2 As sT_ACTION
        act2 = act
        Array.Copy(act.action, codeBytes, 2)
        Array.Reverse(codeBytes)
        ' Example: bytes starting {0, 5} give endCode 5 on a little-endian host.
        endCode = BitConverter.ToUInt16(codeBytes, 0)
        Dim sq() As Byte
        ' The decoder receives act2, whose action field points to a fresh copy of the bytes, so
        ' the caller's byte array is not altered by it.
        ReDim sq(act.action.Length - 1)
        Array.Copy(act.action, sq, act.action.Length)
        act2.action = sq
        Select Case endCode
            Case ACTION_SET_ROUTE
                Return fDecodeActionRoute(act2)
            Case ACTION_SET_VOLUME
                Return fDecodeActionVolume(act2)
            Case ACTION_SET_VOLUME_INCR
                Return fDecodeActionVolumeIncr(act2)
            Case ACTION_SET_MUTE
                Return fDecodeActionMute(act2)
            Case ACTION_SEND_UDP_CMD
                Return fDecodeActionCommandUDP(act2)
            ' Both RS485 port codes go to the same decoder.
            Case ACTION_SEND_RS485_PA_CMD, ACTION_SEND_RS485_VA_CMD
                Return fDecodeActionCommandRS485(act2)
            Case ACTION_SET_GPIO
                Return fDecodeActionGPIO(act2)
            Case ACTION_PLAY_MSG
                Return fDecodeActionPlayMsg(act2)
            Case ACTION_DELAY
                Return fDecodeActionDelay(act2)
            Case ACTION_UNDO_CHANGES
                Return fDecodeActionUndo(act2)
            Case ACTION_ENTER_EMG
                Return fDecodeActionEnterEMG(act2)
            Case ACTION_EXIT_EMG
                Return fDecodeActionExitEMG(act2)
            Case ACTION_EXECUTE_OTHER_ACTIONS
                Return fDecodeActionExecuteOtherActions(act2)
            Case ACTION_EVAC_ZONE
                Return fDecodeActionEvacZone(act2)
            Case ACTION_ALERT_ZONE
                Return fDecodeActionAlertZone(act2)
            Case ACTION_SET_ZONE_EMG
                Return fDecodeActionSetZoneEMG(act2)
        End Select
' Codes that match no Case fall through the Select to this label and also return Nothing.
fERR:
        Return Nothing
    End Function

#End Region

#End Region

End Class
