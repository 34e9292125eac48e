' Holds the event manager's GPIO bookkeeping and the start of UDP file reads from the device's
' storage. The GPIO checks and updaters read the event configuration returned by
' foGetWorkingNeoObject, decode each installed action or trigger, and work out which pins are
' driven by actions, which are watched by triggers and which are free.
' UpdateGPIOUsageByEventManager writes that usage into neo.ioPins when Online and into
' neo_off.ioPins otherwise. A file read fills the shared transfer state th and sends the start
' command. It then starts a timer whose ticks run OnTimedEvent_tmrUDPFile until the transfer ends,
' times out or sees th.aborted.
Imports NAudio

Partial Public Class NEO240EN

    '*********************************************
    'EVENT HANDLING
    '*********************************************

    '*********************************************
    'NEO PRIVATE DATAS
    '*********************************************

#Region "Event usage checks"

    ''' <summary>
    ''' Returns False when a set-GPIO action would drive a pin that an installed trigger watches, or
    ''' that another installed action already uses with the opposite direction. Actions of any other
    ''' kind pass unchecked. Action words are big-endian, so each 2-byte copy is reversed before
    ''' BitConverter reads it. When editingActId is nonzero, the installed action with that id is
    ''' left out of the scan so its old form does not clash with its replacement.
    ''' </summary>
    Private Function fCheckValidActionWithGPIO(ByVal action() As Byte, Optional ByVal editingActId As UInt16 = 0) As Boolean
        ' Usage codes kept per pin index in gpioUsage. A pin only reaches GPIO_CONFLICT after two
        ' installed actions have disagreed on its direction.
        Const GPIO_NOT_USED As Byte = 0
        Const GPIO_OUTPUT As Byte = 1
        Const GPIO_INPUT_ACTIVE_LOW As Byte = 2 'There aren't any more active level
        Const GPIO_CONFLICT As Byte = 3

        Dim actionCode As UInt16
        Dim wordBytes() As Byte
        Dim gpioUsage() As Byte
        Dim gpioTriggerPresent() As Boolean
        Dim neoWork As sNEO240EN_NEO_CONFIG
        Dim pinGPIO As UInt16
        Dim actionArraySize As UInt16
        ' Both arrays have 41 slots, pin indices 0 to 40. Pins parsed outside that range are
        ' ignored.
        ReDim gpioUsage(40)
        ReDim gpioTriggerPresent(40)

        ReDim wordBytes(1)

        '------------------------------------------
        neoWork = foGetWorkingNeoObject()
        ' Not binds looser than =, so this reads "editing and no events". An edit with nothing
        ' else installed cannot clash with anything.
        If Not editingActId = 0 And neoWork.events.aCount = 0 Then
            Return True
        End If
        If Not editingActId = 0 And neoWork.events.aInstalled Is Nothing Then
            Return True
        End If

        '------------------------------------------
        Array.Copy(action, 0, wordBytes, 0, 2) 'action code
        Array.Reverse(wordBytes)
        ' The first big-endian word of the action is its action code.
        actionCode = BitConverter.ToUInt16(wordBytes, 0)

        If Not actionCode = ACTION_SET_GPIO Then
            Return True
        End If

        '------------------------------------------
        For indice As Byte = 0 To gpioUsage.Length - 1
            gpioUsage(indice) = 0
            gpioTriggerPresent(indice) = False
        Next

        If Not neoWork.events.aInstalled Is Nothing Then
            For Each p As sT_ACTION In neoWork.events.aInstalled
                If p.action Is Nothing Then
                Else
                    ' An action shorter than 8 bytes has no room for the code, pin ID, pin value
                    ' and at least one item word, so it is skipped.
                    If p.action.Length >= 8 Then
                        If Not p.id = editingActId Then  'in sede di edit non deve essere considerata la sua vecchia versione in quanto deve essere cancellata
                            Array.Copy(p.action, 0, wordBytes, 0, 2) 'action code
                            Array.Reverse(wordBytes)
                            actionCode = BitConverter.ToUInt16(wordBytes, 0)
                            actionArraySize = actionArraySize + 2 '2 byte per actionid
                            If actionCode = ACTION_SET_GPIO Then 'Esegui azione IO

                                Array.Copy(p.action, 2, wordBytes, 0, 2) 'pin ID
                                Array.Reverse(wordBytes)
                                Dim destinationCode As UInt16 = BitConverter.ToUInt16(wordBytes, 0)
                                Array.Copy(p.action, 4, wordBytes, 0, 2) 'pin value
                                Array.Reverse(wordBytes)
                                Dim pinValue As UInt16 = BitConverter.ToUInt16(wordBytes, 0)
                                ' Only the index bits of the pin value word decide direction.
                                ' Index 0 records the action's pins as GPIO_INPUT_ACTIVE_LOW (2),
                                ' and any other index records them as GPIO_OUTPUT (1).
                                pinGPIO = pinValue And ACTION_ITEM_INDEX_MASK 'for do not take care about 0xD or 0xA
                                Dim actionGpioUsage As Byte
                                If pinGPIO = 0 Then
                                    actionGpioUsage = GPIO_INPUT_ACTIVE_LOW
                                Else
                                    actionGpioUsage = GPIO_OUTPUT
                                End If

                                ' Each 2-byte word from offset 6 to the end is one item. Its index
                                ' bits give the pin and its type bits say whether the item is a
                                ' GPIO.
                                For index As UInt16 = 6 To CUInt(p.action.Length - 1) Step 2
                                    Array.Copy(p.action, index, wordBytes, 0, 2) ' GPIO BITMASK 
                                    Array.Reverse(wordBytes)
                                    pinValue = BitConverter.ToUInt16(wordBytes, 0)
                                    pinGPIO = pinValue And ACTION_ITEM_INDEX_MASK 'for do not take care about 0xD or 0xA
                                    pinValue = pinValue And ACTION_ITEM_TYPE_MASK 'for take care only 0xD or 0xA

                                    ' pinGPIO is unsigned, so this test reduces to pinGPIO < 20.
                                    ' Items for indices 20 to 40 are never recorded as used by
                                    ' installed actions.
                                    If (pinGPIO >= 0 And pinGPIO < 20 And pinGPIO <= 30) Then

                                        If pinValue = ACTION_ITEM_TYPE_GPIO And pinGPIO < gpioUsage.Length Then 'GPIO 0xD
                                            ' The first action to touch a pin sets its direction.
                                            ' A later action with the other direction marks it
                                            ' GPIO_CONFLICT. Because 3 equals neither 1 nor 2, any
                                            ' new action naming that pin is then rejected.
                                            If gpioUsage(pinGPIO) = GPIO_NOT_USED Then
                                                gpioUsage(pinGPIO) = actionGpioUsage
                                            ElseIf Not gpioUsage(pinGPIO) = actionGpioUsage Then
                                                gpioUsage(pinGPIO) = GPIO_CONFLICT
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        End If

        '------------------------------------------
        If Not neoWork.events.tInstalled Is Nothing Then
            For Each p As sT_TRIGGER In neoWork.events.tInstalled
                ' GPIO trigger codes are the TRIGGER_TYPE_GPIO character followed by two decimal
                ' digits, the same "D2" form built elsewhere here. For example, the type character
                ' plus "07" marks pin 7.
                If p.code(0) = TRIGGER_TYPE_GPIO Then
                    pinGPIO = CUShort(p.code.Substring(1, 2))
                    If pinGPIO < gpioTriggerPresent.Length Then gpioTriggerPresent(pinGPIO) = True
                End If
            Next
        End If

        ' The new action is decoded in the same way as the installed ones, so its direction is
        ' compared with theirs on equal terms.
        Array.Copy(action, 2, wordBytes, 0, 2) 'pin ID
        Array.Reverse(wordBytes)
        Dim destination As UInt16 = BitConverter.ToUInt16(wordBytes, 0)
        Array.Copy(action, 4, wordBytes, 0, 2) 'pin value
        Array.Reverse(wordBytes)
        Dim value As UInt16 = BitConverter.ToUInt16(wordBytes, 0)
        pinGPIO = value And ACTION_ITEM_INDEX_MASK 'for do not take care about 0xD or 0xA
        value = value And ACTION_ITEM_TYPE_MASK

        Dim newGpioUsage As Byte
        If pinGPIO = 0 Then
            newGpioUsage = GPIO_INPUT_ACTIVE_LOW
        Else
            newGpioUsage = GPIO_OUTPUT
        End If

        ' Only GPIO-type items of the new action are checked. Items of any other type, or with an
        ' index of 41 or more, never cause a rejection.
        For index As UInt16 = 6 To action.Length - 1 Step 2
            Array.Copy(action, index, wordBytes, 0, 2) ' GPIO BITMASK 
            Array.Reverse(wordBytes)
            value = BitConverter.ToUInt16(wordBytes, 0)
            pinGPIO = value And ACTION_ITEM_INDEX_MASK 'for do not take care about 0xD or 0xA
            value = value And ACTION_ITEM_TYPE_MASK 'for take care only 0xD or 0xA

            'Trigger has been added to GPIO
            If value = ACTION_ITEM_TYPE_GPIO And (pinGPIO < gpioUsage.Length) Then  'GPIO & not isolated GPIO

                ' A pin watched by any trigger cannot be driven by a set-GPIO action, whatever its
                ' direction.
                If gpioTriggerPresent(pinGPIO) Then
                    Return False
                End If

                ' Example: an installed action with a nonzero pin-value index drives pin 5 as
                ' output (1). A new action whose index bits are 0 wants pin 5 as input (2), so 1
                ' <> 2 and the result is False.
                If gpioUsage(pinGPIO) <> GPIO_NOT_USED And gpioUsage(pinGPIO) <> newGpioUsage Then
                    Return False
                End If
            End If
        Next

        '------------------------------------------
        Return True
    End Function

    ''' <summary>
    ''' verify if there is at least one event in the working configuration that plays message "msgId"
    ''' </summary>
    ''' <param name="msgId"></param>
    Friend Function fCheckMessageInUseByEvents(ByVal msgId As String) As Boolean
        ' Returns True on the first installed action that decodes to a play-message action with an
        ' equal msgId. It returns False when none match or nothing is installed.
        Dim neoWork As sNEO240EN_NEO_CONFIG
        Dim playMsgAction As sT_Action_Play_Msg

        playMsgAction = New sT_Action_Play_Msg

        neoWork = foGetWorkingNeoObject()

        If Not neoWork.events.aInstalled Is Nothing Then
            For Each action As sT_ACTION In neoWork.events.aInstalled
                ' fDecodeAction is called once to test the decoded type and again to take the
                ' value. A fresh sT_Action_Play_Msg only supplies the type to compare with.
                If fDecodeAction(action).GetType.Equals(playMsgAction.GetType) Then
                    playMsgAction = fDecodeAction(action)
                    If playMsgAction.msgId = msgId Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function

    '''''''''''''''''''''''''''''
    ''' <summary>
    ''' verify if there is at least one event in "neoObj" that use GPIO "gpioNum"
    ''' </summary>
    ''' <param name="gpioNum"></param>
    Private Function fCheckGpioInUseByEvents(ByVal gpioNum As Byte) As Boolean
        ' Looks for gpioNum first among GPIO trigger codes, then among the gpio lists of decoded
        ' GPIO actions. The first hit returns True.
        Dim action As sT_ACTION
        Dim newAction As sT_Action_GPIO
        Dim v As Byte
        Dim neoWork As sNEO240EN_NEO_CONFIG
        Dim triggerCode As String
        Dim trigger As sT_TRIGGER

        newAction = New sT_Action_GPIO

        neoWork = foGetWorkingNeoObject()

        ' Only pins 1 to 14 are considered. Any other number reports "not in use" without looking
        ' at the configuration.
        If gpioNum < 1 Or gpioNum > 14 Then Return False
        ' For example, gpioNum 3 gives the type character followed by "03", which must equal a
        ' trigger code exactly.
        triggerCode = TRIGGER_TYPE_GPIO & gpioNum.ToString("D2")

        If Not neoWork.events.tInstalled Is Nothing Then
            For Each trigger In neoWork.events.tInstalled
                If trigger.code = triggerCode Then
                    Return True
                End If
            Next
        End If


        If Not neoWork.events.aInstalled Is Nothing Then
            For Each action In neoWork.events.aInstalled
                If fDecodeAction(action).GetType.Equals(newAction.GetType) Then
                    newAction = fDecodeAction(action)
                    If Not newAction.gpio Is Nothing Then
                        For Each v In newAction.gpio
                            ' Here the listed value is compared with gpioNum as given.
                            ' UpdateGPIOUsageByEventManager instead subtracts
                            ' ACTION_ITEM_GPIO_PIN_OFFSET before comparing.
                            If v = gpioNum Then
                                Return True
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts an exported events file only if it exists, has at least a 12-byte header, carries
    ''' EM_MAGIC_NUMBER as its second word, and has each of its four record counts at or below
    ''' AUDIO_RECORDS_MAX_COUNT. Any runtime error jumps to exit_with_failure and gives False.
    ''' </summary>
    Private Function CheckValidExportedEventsFile(ByVal filename) As Boolean
        On Error GoTo exit_with_failure

        If Not System.IO.File.Exists(filename) Then
            Return False
        End If

        Dim Buffer() As Byte
        Dim progressivo As Integer
        Dim EventNr As UInt16
        Dim version As UInt16

        Dim num_aud As UInt16
        Dim num_msg As UInt16
        Dim num_ram As UInt16
        Dim num_flash As UInt16

        Buffer = System.IO.File.ReadAllBytes(filename)

        If Buffer.Length < 12 Then
            Return False
        End If

        'reverse all
        progressivo = 0
        ' The header is six big-endian 16-bit words. Swapping the bytes of pairs at offsets 0, 2,
        ' 4, 6, 8 and 10 lets BitConverter read them on a little-endian host. The loop stops once
        ' progressivo reaches 12.
        Do
            Array.Reverse(Buffer, progressivo, 2)
            progressivo = progressivo + 2
        Loop While progressivo <= 11

        progressivo = 0

        EventNr = BitConverter.ToUInt16(Buffer, progressivo)
        progressivo = progressivo + 2
        version = BitConverter.ToUInt16(Buffer, progressivo)
        progressivo = progressivo + 2
        num_aud = BitConverter.ToUInt16(Buffer, progressivo)
        progressivo = progressivo + 2
        num_msg = BitConverter.ToUInt16(Buffer, progressivo)
        progressivo = progressivo + 2
        num_ram = BitConverter.ToUInt16(Buffer, progressivo)
        progressivo = progressivo + 2
        num_flash = BitConverter.ToUInt16(Buffer, progressivo)

        Buffer = Nothing

        ' The magic number sits in the second word. The first word, EventNr, is read but plays no
        ' part in the decision.
        If Not version = EM_MAGIC_NUMBER Then Return False

        If num_aud > AUDIO_RECORDS_MAX_COUNT Then Return False
        If num_msg > AUDIO_RECORDS_MAX_COUNT Then Return False
        If num_ram > AUDIO_RECORDS_MAX_COUNT Then Return False
        If num_flash > AUDIO_RECORDS_MAX_COUNT Then Return False

        Return True

exit_with_failure:
        Buffer = Nothing
        Return False

    End Function

    ''' <summary>
    ''' checkif events manager organization has add if a trigger or activartion are present for every pin GPIO
    ''' </summary>
    ''' <remarks>
    ''' -pinGpio value 30-38 are considered OV channels only for QTA014 HW
    ''' -Actually only 1 trigger can be assigned to a GPIO
    ''' </remarks>
    Private Sub UpdateGPIOUsageByEventManager()

        ' Refreshes every pin slot by calling the overload with each offset plus index: GPIO
        ' indices 1 to 14, ECI indices 0 to 8 and override indices 1 to 8. The overload ignores
        ' any resulting value outside its own ranges.
        Dim p As Byte = 1

        Do
            UpdateGPIOUsageByEventManager(CByte(ACTION_ITEM_GPIO_PIN_OFFSET + p))
            p = p + 1
        Loop While p <= 14

        p = 0
        Do
            UpdateGPIOUsageByEventManager(CByte(ACTION_ITEM_ECI_INPUT_OFFSET + p))
            p = p + 1
        Loop While p <= 8

        p = 1
        Do
            UpdateGPIOUsageByEventManager(CByte(ACTION_ITEM_OVERRIDE_OUT_OFFSET + p))
            p = p + 1
        Loop While p <= 8

    End Sub

    ''' <summary>
    ''' checkif events manager organization has add if a trigger or activartion are present for pingGpio
    ''' </summary>
    ''' <param name="pinGpio">pin GPIO value: if out of [ (0xD 1-11) (0xA 21-28) (OV 31-38) ] will be ignored</param>
    ''' <remarks>
    ''' -pinGpio value 30-38 are considered OV channels only for QTA014 HW
    ''' -Actually only 1 trigger can be assigned to a GPIO
    ''' </remarks>
    Private Sub UpdateGPIOUsageByEventManager(ByVal pinGpio As Byte)
        ' Rebuilds one pin slot from the working event configuration. It gathers the ids of
        ' triggers whose code names pinGpio and of GPIO actions whose lists name it, then writes
        ' the result into the neo or neo_off slot chosen by Online. Values 1 to 14 are GPIOs, 20
        ' is the general ECI input, 21 to 28 are ECI zones and 31 to 38 are override outputs.
        Dim actionsId() As Byte  'array of possible actions associated with pinGpio: pinGpio can drive trigger without actions
        ' If several actions drive the pin, this keeps the value of the last matching action in
        ' installation order.
        Dim actionsValue As Boolean
        Dim triggerId() As Byte  'there are at least 1 trigger that activate pingGpio
        Dim startAction As Object
        Dim nuovaAction As New sT_Action_GPIO
        Dim v As Byte
        Dim ovValue As UInt16
        Dim neoWork As sNEO240EN_NEO_CONFIG
        Dim triggerCode As String = TRIGGER_TYPE_GPIO & pinGpio.ToString("D2")
        Dim numTrigger As Byte
        Dim numAction As Byte

        actionsId = Nothing
        triggerId = Nothing

        neoWork = foGetWorkingNeoObject()

        'GPIO
        If pinGpio >= 1 And pinGpio <= 14 Then

            ' Each matching trigger grows triggerId by one. Duplicate ids stay in the array. The
            ' array stays Nothing when no trigger matches, and the second phase uses that as "no
            ' trigger".
            If Not neoWork.events.tInstalled Is Nothing Then
                For Each trigger As sT_TRIGGER In neoWork.events.tInstalled
                    If trigger.code = triggerCode Then
                        If triggerId Is Nothing Then
                            ReDim triggerId(0)
                            triggerId(0) = trigger.id
                        Else
                            ReDim Preserve triggerId(triggerId.Length)
                            triggerId(triggerId.Length - 1) = trigger.id
                        End If
                    End If
                Next
            End If

            If Not neoWork.events.aInstalled Is Nothing Then
                For Each action As sT_ACTION In neoWork.events.aInstalled
                    If Not action.action Is Nothing Then
                        startAction = fDecodeAction(action)
                        If Not startAction Is Nothing Then
                            If startAction.GetType Is nuovaAction.GetType Then
                                nuovaAction = startAction
                                If Not nuovaAction.gpio Is Nothing Then
                                    For Each v In nuovaAction.gpio
                                        ' Action gpio lists hold numbers relative to
                                        ' ACTION_ITEM_GPIO_PIN_OFFSET, so the offset is taken away
                                        ' before comparing. One action that lists the pin twice
                                        ' adds its id twice.
                                        If v = pinGpio - ACTION_ITEM_GPIO_PIN_OFFSET Then
                                            If actionsId Is Nothing Then
                                                ReDim actionsId(0)
                                            Else
                                                ReDim Preserve actionsId(actionsId.Length)
                                            End If
                                            actionsId(actionsId.Length - 1) = action.id
                                            actionsValue = nuovaAction.value
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            'ECI
        ElseIf pinGpio >= 20 And pinGpio <= 28 Then

            If Not neoWork.events.tInstalled Is Nothing Then
                For Each trigger As sT_TRIGGER In neoWork.events.tInstalled
                    If trigger.code = triggerCode Then
                        If triggerId Is Nothing Then
                            ReDim triggerId(0)
                            triggerId(0) = trigger.id
                        Else
                            ReDim Preserve triggerId(triggerId.Length)
                            triggerId(triggerId.Length - 1) = trigger.id
                        End If
                    End If
                Next
            End If

            'OV
        ElseIf pinGpio > 30 And pinGpio <= 38 Then

            If Not neoWork.events.aInstalled Is Nothing Then
                For Each action As sT_ACTION In neoWork.events.aInstalled
                    If Not action.action Is Nothing Then
                        startAction = fDecodeAction(action)
                        If Not startAction Is Nothing Then
                            If startAction.GetType Is nuovaAction.GetType Then
                                nuovaAction = startAction
                                If Not nuovaAction.override Is Nothing Then
                                    For Each ovValue In nuovaAction.override
                                        ' Override lists are compared with pinGpio less
                                        ' ACTION_ITEM_OVERRIDE_OUT_OFFSET, in the same way as the
                                        ' GPIO lists.
                                        If ovValue = pinGpio - ACTION_ITEM_OVERRIDE_OUT_OFFSET Then
                                            If actionsId Is Nothing Then
                                                ReDim actionsId(0)
                                            Else
                                                ReDim Preserve actionsId(actionsId.Length)
                                            End If
                                            actionsId(actionsId.Length - 1) = action.id
                                            actionsValue = nuovaAction.value
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        '--------------------------------------------
        'GPIO
        If pinGpio >= 1 And pinGpio <= 14 Then
            ' The slot index is zero-based, hence the extra minus one. The bounds check below
            ' skips pins the hardware array does not hold.
            numTrigger = pinGpio - ACTION_ITEM_GPIO_PIN_OFFSET - 1
            If numTrigger < neo.ioPins.gpio.Length Then
                ' A trigger outranks actions. A pin with any trigger becomes an input with
                ' activationValue True and its action list cleared, even if actions also name it.
                If Not triggerId Is Nothing Then

                    If Online Then
                        With neo.ioPins.gpio(numTrigger)
                            .dirOutput = False
                            .inUseByEvents = True
                            .triggers = triggerId
                            .actions = Nothing
                            .activationValue = True
                        End With
                    Else
                        With neo_off.ioPins.gpio(numTrigger)
                            .dirOutput = False
                            .inUseByEvents = True
                            .triggers = triggerId
                            .actions = Nothing
                            .activationValue = True
                        End With
                    End If

                ElseIf Not actionsId Is Nothing Then

                    If Online Then
                        With neo.ioPins.gpio(numTrigger)
                            .dirOutput = True
                            .inUseByEvents = True
                            .triggers = Nothing
                            .actions = actionsId
                            .activationValue = actionsValue
                        End With
                    Else
                        With neo_off.ioPins.gpio(numTrigger)
                            .dirOutput = True
                            .inUseByEvents = True
                            .triggers = Nothing
                            .actions = actionsId
                            .activationValue = actionsValue
                        End With
                    End If

                ElseIf Online Then

                    With neo.ioPins.gpio(numTrigger)
                        .inUseByEvents = False
                        .triggers = Nothing
                        .actions = Nothing
                        .activationValue = True
                    End With

                Else

                    With neo_off.ioPins.gpio(numTrigger)
                        .inUseByEvents = False
                        .triggers = Nothing
                        .actions = Nothing
                        .activationValue = True
                    End With

                End If
            End If

            '--------------------------------------------
            'ECI
        ElseIf pinGpio = 20 Then
            ' The general ECI input is always an input with activationValue True. Only its in-use
            ' flag and trigger list depend on whether triggers were found.
            If Online Then
                neo.ioPins.eciG.activationValue = True
                neo.ioPins.eciG.dirOutput = False
                neo.ioPins.eciG.actions = Nothing
                If Not triggerId Is Nothing Then
                    neo.ioPins.eciG.inUseByEvents = True
                    neo.ioPins.eciG.triggers = triggerId
                Else
                    neo.ioPins.eciG.inUseByEvents = False
                    neo.ioPins.eciG.triggers = Nothing
                End If
            Else
                neo_off.ioPins.eciG.activationValue = True
                neo_off.ioPins.eciG.dirOutput = False
                neo_off.ioPins.eciG.actions = Nothing
                If Not triggerId Is Nothing Then
                    neo_off.ioPins.eciG.inUseByEvents = True
                    neo_off.ioPins.eciG.triggers = triggerId
                Else
                    neo_off.ioPins.eciG.inUseByEvents = False
                    neo_off.ioPins.eciG.triggers = Nothing
                End If
            End If

        ElseIf pinGpio > 20 And pinGpio <= 28 Then
            ' Zones 21 to 28 map to eciZ indices from pinGpio less ACTION_ITEM_ECI_INPUT_OFFSET
            ' less one. The activation, direction and action fields are written before the index
            ' is compared with the array length.
            numTrigger = pinGpio - ACTION_ITEM_ECI_INPUT_OFFSET - 1
            If Online Then
                neo.ioPins.eciZ(numTrigger).activationValue = True
                neo.ioPins.eciZ(numTrigger).dirOutput = False
                neo.ioPins.eciZ(numTrigger).actions = Nothing
                If numTrigger < neo.ioPins.eciZ.Length Then

                    If Not triggerId Is Nothing Then
                        neo.ioPins.eciZ(numTrigger).inUseByEvents = True
                        neo.ioPins.eciZ(numTrigger).triggers = triggerId
                    Else
                        neo.ioPins.eciZ(numTrigger).inUseByEvents = False
                        neo.ioPins.eciZ(numTrigger).triggers = Nothing
                    End If

                End If
            Else
                neo_off.ioPins.eciZ(numTrigger).activationValue = True
                neo_off.ioPins.eciZ(numTrigger).dirOutput = False
                neo_off.ioPins.eciZ(numTrigger).actions = Nothing
                If numTrigger < neo_off.ioPins.eciZ.Length Then

                    If Not triggerId Is Nothing Then
                        neo_off.ioPins.eciZ(numTrigger).inUseByEvents = True
                        neo_off.ioPins.eciZ(numTrigger).triggers = triggerId
                    Else
                        neo_off.ioPins.eciZ(numTrigger).inUseByEvents = False
                        neo_off.ioPins.eciZ(numTrigger).triggers = Nothing
                    End If

                End If
            End If

            'OV
        ElseIf pinGpio > 30 And pinGpio <= 38 Then
            ' Override outputs are only driven by actions. Their triggers are always cleared, and
            ' a freed slot goes back to activationValue True.
            numAction = pinGpio - ACTION_ITEM_OVERRIDE_OUT_OFFSET - 1
            If Online Then
                If numAction < neo.ioPins.ov.Length Then
                    If Not actionsId Is Nothing Then
                        neo.ioPins.ov(numAction).inUseByEvents = True
                        neo.ioPins.ov(numAction).triggers = Nothing
                        neo.ioPins.ov(numAction).actions = actionsId
                        neo.ioPins.ov(numAction).activationValue = actionsValue
                    Else
                        neo.ioPins.ov(numAction).inUseByEvents = False
                        neo.ioPins.ov(numAction).triggers = Nothing
                        neo.ioPins.ov(numAction).actions = Nothing
                        neo.ioPins.ov(numAction).activationValue = True
                    End If
                End If
            Else
                If numAction < neo_off.ioPins.ov.Length Then
                    If Not actionsId Is Nothing Then
                        neo_off.ioPins.ov(numAction).inUseByEvents = True
                        neo_off.ioPins.ov(numAction).triggers = Nothing
                        neo_off.ioPins.ov(numAction).actions = actionsId
                        neo_off.ioPins.ov(numAction).activationValue = actionsValue
                    Else
                        neo_off.ioPins.ov(numAction).inUseByEvents = False
                        neo_off.ioPins.ov(numAction).triggers = Nothing
                        neo_off.ioPins.ov(numAction).actions = Nothing
                        neo_off.ioPins.ov(numAction).activationValue = True
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when every byte lies in printable ASCII, from space (&amp;H20) to tilde
    ''' (&amp;H7E). It stops at the first byte outside that range. An empty array passes, and
    ''' Nothing fails.
    ''' </summary>
    Private Shared Function fCheckValidTextByteArray(ByVal cmd_bin() As Byte) As Boolean
        Const coLim_1 As Byte = &H20  'carattere stampabile piu basso
        Const coLim_2 As Byte = &H7E 'carattere stampabile piu alto
        Dim ret As Boolean = True
        If cmd_bin Is Nothing Then Return False

        For Each sing As Byte In cmd_bin
            If sing < coLim_1 Or sing > coLim_2 Then
                ret = False
                Exit For
            End If
        Next

        Return ret
    End Function

    '''''''''''''''''''''''''''''''
    Private Function fCheckGPIOIsFree(ByVal pinGpio As Byte) As Boolean
        ' Maps pinGpio to a slot with the same offset arithmetic as UpdateGPIOUsageByEventManager
        ' and reports the inverse of inUseByEvents. Values that fall in no range (0, 15 to 19, 29,
        ' 30, above 38) return False, which is the same as "busy".
        Dim ret As Boolean = False
        Dim vLogIndex As Byte
        Dim neoWork As sNEO240EN_NEO_CONFIG

        neoWork = foGetWorkingNeoObject()

        If pinGpio >= 1 And pinGpio <= 14 Then
            'GPIO
            vLogIndex = pinGpio - ACTION_ITEM_GPIO_PIN_OFFSET - 1
            ret = Not neoWork.ioPins.gpio(vLogIndex).inUseByEvents

        ElseIf pinGpio = 20 Then
            'ECI IRQ
            ret = Not neoWork.ioPins.eciG.inUseByEvents

        ElseIf pinGpio > 20 And pinGpio <= 28 Then
            'ECI
            vLogIndex = pinGpio - ACTION_ITEM_ECI_INPUT_OFFSET - 1
            ret = Not neoWork.ioPins.eciZ(vLogIndex).inUseByEvents

        ElseIf pinGpio > 30 And pinGpio <= 38 Then
            'OV
            vLogIndex = pinGpio - ACTION_ITEM_OVERRIDE_OUT_OFFSET - 1
            ret = Not neoWork.ioPins.ov(vLogIndex).inUseByEvents

        End If

        Return ret
    End Function

#End Region

#Region "File System Routines"

    ''' <summary>
    ''' Builds a new snapshot of the transfer state on each read. elapsedTime is measured from
    ''' th.startTime to the moment of the call, so it keeps growing after a transfer has ended.
    ''' </summary>
    Public ReadOnly Property FileTransferStatus() As sUDP_FILE_TRANSFER_INFO
        Get
            Dim retObj As New sUDP_FILE_TRANSFER_INFO
            retObj.recieving = th.recieving
            retObj.sending = th.sending
            retObj.progress = th.progress
            retObj.elapsedTime = Date.Now - th.startTime
            retObj.remoteFileName = th.filename
            Return retObj
        End Get
    End Property

    ''' <summary>
    ''' Reads from device storage number 1 as an ordinary transfer (op code NONE). It is refused
    ''' when not connected, or during an emergency state unless EnableAllActionsInEMG is set.
    ''' </summary>
    Private Function foUdpFileReadFromETXSD(ByVal filename As String, Optional ByVal filepath As String = "", Optional ByVal localfilename As String = "") As Collection
        On Error Resume Next
        If Not Connected Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        End If
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        End If
        Return foUdpFileStartRead(filename, 1, filepath, localfilename, FILE_INTERNAL_OP_CODE.NONE)
    End Function

    ''' <summary>
    ''' Elapsed handler of the write transfer timer. Until the device accepts the transfer each
    ''' tick resends the start frame, and th.retries counts those resends.
    ''' </summary>
    Private Sub foUdpFileStartWriteTimeOutEvent(sender As Object, e As System.Timers.ElapsedEventArgs)
        If th.sending And Not th.transferAccepted Then th.retries += 1
        ' Retries are counted before the shared tick handler runs, so this path passes through the
        ' same busy guard as timer ticks.
        OnTimedEvent_tmrUDPFile()
    End Sub

    Private Sub foUdpFileStartWriteAudioFileTimeOutEvent(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Audio file writes use the plain write handler, so they share its retry counting and tick
        ' logic.
        foUdpFileStartWriteTimeOutEvent(sender, e)
    End Sub

    Private Function foUdpFileAbortTransfers() As Collection
        ' Only raises the flag. The actual teardown happens in foUdpFileAbortTransfers_Local on
        ' the next timer tick, so OK is returned before the transfer has stopped.
        th.aborted = True
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    Private Function foUdpFileDeleteFromETXSD(ByVal filename As String) As Collection '2011-02-01
        ' Deletes from storage number 1, the same target that foUdpFileReadFromETXSD reads from.
        Return foUdpFileDelete(filename, 1)
    End Function

    ''' <summary>
    ''' Runs on each timer tick and advances the transfer held in th. It handles aborts, counts down
    ''' the timeout, and in send mode builds and resends frames.
    ''' </summary>
    Private Sub OnTimedEvent_tmrUDPFile()
        On Error GoTo tmrUDPFileEventFailure
        ' The Static flag is shared by every call. Interlocked.Exchange sets it to 1 and returns
        ' the old value, so a tick that arrives while another is still running returns at once
        ' instead of overlapping.
        Static busy As Integer
        '-----------------------------------------
        If Threading.Interlocked.Exchange(busy, 1) = 1 Then Exit Sub

        If th.aborted Then
            ' An abort requested through foUdpFileAbortTransfers is carried out here, on the timer
            ' thread.
            foUdpFileAbortTransfers_Local()
        Else

            '-------------------------------------
            'TIMEOUT MANAGEMENT
            '-------------------------------------
            If th.timeout > 0 Then th.timeout = th.timeout - 1

            ' th.timeout counts 10 ms ticks. The UDP_FILE_TIMEOUT (1000) set at read start gives about 10 s. A
            ' disconnect ends the transfer at once.
            If th.timeout = 0 Or Not Connected Then
                ' Only ordinary transfers raise udp_file_transfer_error, and only audio record
                ' uploads raise evAudioFileTxError. Other op codes end silently.
                If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then RaiseEvent udp_file_transfer_error()
                If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then RaiseEvent evAudioFileTxError(th.filename)
                foUdpFileAbortTransfers_Local()
            Else

                '-------------------------------------
                'RECIEVER MODE
                '-------------------------------------
                If th.recieving Then

                    '-------------------------------------
                    'SENDER MODE
                    '-------------------------------------
                ElseIf th.sending Then

                    ' The next frame is built only after the device has accepted the transfer and
                    ' the last built frame is not the one now being sent. Until then the same
                    ' th.frame is resent on each tick.
                    If th.transferAccepted And th.currSending <> th.lastBuilt Then 'prepare next frame
                        udpFileBuildNextFrame()
                    End If
                    sckUnicast.SendData(th.frame)
                Else

                    ' A tick that finds neither direction active tears the transfer down.
                    foUdpFileAbortTransfers_Local()
                End If

            End If
        End If
' Both the normal path and any runtime error end here, so busy is always reset and later ticks are
' not locked out.
tmrUDPFileEventFailure:
        busy = 0
    End Sub

    ''' <summary>
    ''' Opens a local temp file, resets th for a receive transfer, sends the read command with the
    ''' storage id, and starts the tick timer. It is refused while another send or receive is
    ''' active, or when a name is too long.
    ''' </summary>
    Private Function foUdpFileStartRead(ByVal filename As String, ByVal sdId As Byte, Optional ByVal filepath As String = "", Optional ByVal localfilename As String = "", Optional ByVal internalOpCode As FILE_INTERNAL_OP_CODE = FILE_INTERNAL_OP_CODE.NONE) As Collection
        Dim hasLocked As Boolean = False
        If Not Connected Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        End If
        If th.sending Or th.recieving Then
            Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
        End If
        If filename Is Nothing OrElse filename.Length > FILE_NAME_NEO_MAX_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FILENAME_TOO_LONG)
        End If
        ' An empty local name falls back to the remote name, and the same length limit then
        ' applies to it.
        If localfilename = "" Then localfilename = filename
        If localfilename.Length > FILE_NAME_LOCAL_MAX_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FILENAME_TOO_LONG)
        End If
        ' Both Nothing and an empty path fall back to workingPath.
        If filepath Is Nothing Then filepath = workingPath
        If filepath = "" Then filepath = workingPath

        If Not th.timer Is Nothing Then th.timer = Nothing
        If Not th.fs Is Nothing Then th.fs = Nothing
        If Not th.filename Is Nothing Then th.filename = Nothing
        If Not th.filepath Is Nothing Then th.filepath = Nothing
        If Not th.localfilename Is Nothing Then th.localfilename = Nothing

        Try
            ' fileMutex guards the temp file. Any earlier temp file is deleted and a new one is
            ' opened for writing, then th.fs keeps the stream after the mutex is released.
            th.fileMutex.WaitOne()
            hasLocked = True
            If IO.File.Exists(IO.Path.Combine(filepath, UDP_FILE_LOCAL_TEMP_FILENAME)) Then IO.File.Delete(IO.Path.Combine(filepath, UDP_FILE_LOCAL_TEMP_FILENAME))
            th.fs = IO.File.OpenWrite(IO.Path.Combine(filepath, UDP_FILE_LOCAL_TEMP_FILENAME))
            th.fileMutex.ReleaseMutex()
            hasLocked = False
            th.filename = filename
            th.filepath = filepath
            th.localfilename = localfilename
            th.targetDevice = sdId
            th.sending = False
            th.recieving = True
            th.aborted = False
            ' A read counts as accepted at once, unlike a write, which waits for the device to
            ' accept it.
            th.transferAccepted = True
            ' The countdown starts full here. OnTimedEvent_tmrUDPFile lowers it on each tick and
            ' ends the transfer at zero.
            th.timeout = UDP_FILE_TIMEOUT
            th.lastReceived = 0
            th.lastBuilt = 0
            th.nFrames = 0
            th.currSending = 0
            th.firmwareUpdating = False
            th.fwUpdateCompatibilityMode = False
            th.progress = 0
            th.startTime = Date.Now
            th.isAudioFile = False
            th.audioFileDesc = ""
            th.audioFileName = ""
            th.retries = 0
            th.internalOpCode = internalOpCode

            'tx start read command
            Dim data(filename.Length + 1) As Byte
            For i As Integer = 0 To filename.Length - 1
                ' CByte overflows for a character above 255. The exception goes to the Catch
                ' block, and the call returns UNKNOWN_ERROR.
                data(i + 1) = CByte(AscW(filename(i))) 'caratteri a 8bit
            Next
            data(data.Length - 1) = 0
            data(0) = sdId

            Dim frame() As Byte
            frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_READ, UDP_FILE, data)
            sckUnicast.SendData(frame)
            data = Nothing
            frame = Nothing

            ' The timer starts only after the command has been sent, so the timeout counts from
            ' the first frame. Its Elapsed handler is the shared tick routine.
            th.timer = New System.Timers.Timer(UDP_FILE_TIMER_PERIOD)
            AddHandler th.timer.Elapsed, AddressOf OnTimedEvent_tmrUDPFile
            th.timer.Start()
            Return NEO_EXIT(NEO_RESULT.OK)

        Catch ex As Exception
            ' The mutex is released only if this call still holds it.
            ' foUdpFileAbortTransfers_Local then clears whatever state was set before the failure.
            If hasLocked Then th.fileMutex.ReleaseMutex()
            foUdpFileAbortTransfers_Local()
            Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
        End Try
    End Function

#End Region

End Class
