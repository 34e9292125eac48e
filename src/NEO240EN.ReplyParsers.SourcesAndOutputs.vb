Partial Public Class NEO240EN

    ''' <summary>
    ''' First synthetic id given to a record that arrives with id 0 in procesa_Sources_CN_Status;
    ''' later ones in the same reply count up from it (101, 102, ...). Any id of 100 or more is
    ''' classed as hidden there.
    ''' </summary>
    Public Const ZONE_MANAGER_FIRST_SOURCE_HIDDEN As Integer = 101

    ''' <summary>
    ''' Each record is id, gain, enables, eventId, gainVA byte, nameLen, descLen, followed by name
    ''' and desc text on firmware below 1.20. Records are placed by id, so one reply may fill only
    ''' part of the list.
    ''' </summary>
    Private Sub procesa_Sources_Status(ByRef command() As Byte)
        ' A failing statement is skipped and execution continues, so the method still reaches the
        ' end where processingInProgress is cleared.
        On Error Resume Next

        ' Static per instance and kept across calls; a reply arriving while another is being
        ' parsed is dropped, not queued.
        Static processingInProgress As Boolean = False
        Dim version As UInt16
        Dim sourceCount, srcId, enables, nameLen, descLen As Byte
        Dim ptr As Integer
        Dim ok As Boolean
        Dim ids() As UInt16 = {}
        Dim gains() As SByte = {}
        Dim mutes() As Boolean = {}
        Dim simeEventToTransmit As Boolean = False

        If processingInProgress = True Then Exit Sub
        ' Eight header bytes plus the version and count bytes must be present.
        If command.Length < 10 Then Exit Sub
        processingInProgress = True
        version = command(8)
        sourceCount = command(9)
        ptr = 10

        ' An empty list is complete by definition, so the version is accepted at once.
        If sourceCount = 0 Then
            neo.zm.sources = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_SOURCES) = version
            processingInProgress = False
            Exit Sub
        End If

        ' Preserve keeps entries, and their old dataVer, that this reply does not carry, so
        ' partial replies accumulate; a smaller count drops the tail.
        ReDim Preserve neo.zm.sources(0 To sourceCount - 1)

        ' Seven bytes is the fixed part of one record (id through descLen); the text follows only
        ' when the lengths allow.
        Do Until command.Length - ptr < 7
            simeEventToTransmit = False
            srcId = command(ptr)
            ptr += 1
            ' Ids are 1-based; one bad id ends parsing of the rest of the packet, and those
            ' records keep their old dataVer.
            If srcId < 1 Or srcId > sourceCount Then Exit Do
            neo.zm.sources(srcId - 1).id = srcId
            ' Only gain and mute changes are tracked for the sime event; the flag is reset for
            ' every record.
            simeEventToTransmit = neo.zm.sources(srcId - 1).gain <> myCSByte(command(ptr))
            neo.zm.sources(srcId - 1).gain = myCSByte(command(ptr))
            ptr += 1
            enables = command(ptr)
            ptr += 1
            simeEventToTransmit = simeEventToTransmit Or neo.zm.sources(srcId - 1).mute <> IIf((enables And ZM_COMMON_FLAGS.MUTE) = 0, False, True)
            neo.zm.sources(srcId - 1).mute = IIf((enables And ZM_COMMON_FLAGS.MUTE) = 0, False, True)
            neo.zm.sources(srcId - 1).enhancer = IIf((enables And ZM_COMMON_FLAGS.SOUND_ENHANCER_ENABLE) = 0, False, True)
            neo.zm.sources(srcId - 1).equalizer = IIf((enables And ZM_COMMON_FLAGS.EQ_ENABLE) = 0, False, True)
            neo.zm.sources(srcId - 1).eventId = command(ptr)
            ptr += 1

            ' From firmware 1.25 the byte holds a separate VA gain, and ZM_VA_VOLUME_DISABLED
            ' marks it off, in which case 0 is stored. Older firmware mirrors the normal gain and
            ' leaves VA disabled.
            If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25 Then
                neo.zm.sources(srcId - 1).gainVA = myCSByte(command(ptr))
                neo.zm.sources(srcId - 1).gainVAenabled = IIf(neo.zm.sources(srcId - 1).gainVA = ZM_VA_VOLUME_DISABLED, False, True)
                If neo.zm.sources(srcId - 1).gainVAenabled = False Then neo.zm.sources(srcId - 1).gainVA = 0
            Else
                neo.zm.sources(srcId - 1).gainVA = neo.zm.sources(srcId - 1).gain
                neo.zm.sources(srcId - 1).gainVAenabled = False
            End If

            ' The VA byte is consumed on every firmware, keeping the record width fixed.
            ptr += 1

            nameLen = command(ptr)
            ptr += 1
            descLen = command(ptr)
            ptr += 1
            ' If the text would run past the buffer, parsing stops before dataVer is stamped, so
            ' this record fails the completeness check below and is requested again.
            If ptr + nameLen + descLen > command.Length Then Exit Do

            ' Name and desc text is read only here; on firmware 1.20 and later ptr is not moved
            ' past nameLen + descLen, so the next record is read right after descLen.
            If neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then
                If nameLen > 0 Then
                    neo.zm.sources(srcId - 1).name = System.Text.Encoding.ASCII.GetString(command, ptr, nameLen)
                Else
                    neo.zm.sources(srcId - 1).name = ""
                End If

                ptr += nameLen
                If descLen > 0 Then
                    neo.zm.sources(srcId - 1).desc = System.Text.Encoding.ASCII.GetString(command, ptr, descLen)
                Else
                    neo.zm.sources(srcId - 1).desc = ""
                End If

                ptr += descLen
            End If

            ' Stamping marks this record as current for this version; the completeness check
            ' relies on it.
            neo.zm.sources(srcId - 1).dataVer = version

            If simeEventToTransmit Then
                ' The three arrays grow together by one slot per changed record, so index k of
                ' each describes the same source.
                ReDim Preserve ids(ids.Length)
                ids(ids.Length - 1) = srcId

                ReDim Preserve gains(gains.Length)
                gains(gains.Length - 1) = neo.zm.sources(srcId - 1).gain

                ReDim Preserve mutes(mutes.Length)
                mutes(mutes.Length - 1) = neo.zm.sources(srcId - 1).mute
            End If
        Loop

        If ids.Length > 0 Then
            RaiseEvent evSimeSourcesGainChanged(Me.myIpToText(neo.ethConfig.ip), ids, gains, mutes)
        End If

        ok = True
        ' srcId stops at the first stale record and is passed as the starting point of the
        ' re-request. Example: four sources where this reply brought 1 and 2 at version 7 and 3
        ' still has 6 gives foGetSourcesStatus(3).
        For srcId = 1 To neo.zm.sources.Length
            If neo.zm.sources(srcId - 1).dataVer <> version Then
                ok = False
                Exit For
            End If
        Next

        If ok Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_SOURCES) = version
        Else
            Me.foGetSourcesStatus(srcId)
        End If

        processingInProgress = False
    End Sub

    ''' <summary>
    ''' Records are stored in arrival order by cntSourceMngr, not by id. Each is id, gain, enables,
    ''' then either a 2-byte simeId (hidden) or eventId and gainVA (visible), then a 2-byte
    ''' cn_bundle, cn_channel and one final byte, which is 9 bytes either way.
    ''' </summary>
    Private Sub procesa_Sources_CN_Status(ByRef command() As Byte)
        ' Any error jumps to the handler, which only clears the reentry flag, so the version is
        ' neither accepted nor requested again.
        On Error GoTo exception_handler
        Static processingInProgress As Boolean = False
        Dim version As UInt16
        Dim items, id, prms As Byte
        Dim cn_bundle As UInt16, cn_channel As Byte
        Dim nameLen As Byte
        Dim ptr As Integer
        Dim ok As Boolean
        Dim transmitEvent As Boolean
        Dim cntSourceMngr As Byte

        If processingInProgress = True Then Exit Sub
        If command.Length < 10 Then Exit Sub
        processingInProgress = True
        version = command(8)
        items = command(9)
        ptr = 10

        If items = 0 Then
            neo.zm.sources_cn = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.SOURCES_CN) = version
            processingInProgress = False
            Exit Sub
        End If

        ' The array is allocated on first use and resized only when the count changes; existing
        ' slots are otherwise overwritten in place.
        If neo.zm.sources_cn Is Nothing Then
            ReDim neo.zm.sources_cn(0 To items - 1)
        ElseIf items <> neo.zm.sources_cn.Length Then
            ReDim Preserve neo.zm.sources_cn(0 To items - 1)
        End If

        cntSourceMngr = 0
        Do Until command.Length - ptr < 9
            transmitEvent = False
            id = command(ptr)
            ptr += 1
            '------------------------------------------------------------------
            ' <id>
            If id = 0 Then
                ' SOURCE HAS BEEN HIDDEN!!!
                ' Try to build a new source id for it
                If cntSourceMngr > 0 Then
                    ' Looks at the slot filled just before in this same pass. Example: ids 5, 0, 0
                    ' become 5, 101, 102; a 0 in the first slot or after a visible source becomes
                    ' 101.
                    If neo.zm.sources_cn(cntSourceMngr - 1).hidden Then
                        ' This onle should happen if the firmware sends
                        ' more than one hidden source at a time
                        ' That's why I'm working with cntSourceMngr instead of cntItems
                        id = neo.zm.sources_cn(cntSourceMngr - 1).id + 1
                    Else
                        id = ZONE_MANAGER_FIRST_SOURCE_HIDDEN
                    End If
                Else
                    id = ZONE_MANAGER_FIRST_SOURCE_HIDDEN
                End If
            End If
            neo.zm.sources_cn(cntSourceMngr).id = id
            ' Since id 0 was replaced above, this in effect means id of 100 or more, which
            ' includes the synthetic ids and any such id sent by firmware.
            neo.zm.sources_cn(cntSourceMngr).hidden = (id >= 100 Or id = 0)
            ' <gain>
            neo.zm.sources_cn(cntSourceMngr).gain = myCSByte(command(ptr))
            ptr += 1
            ' <enables>
            prms = command(ptr)
            ptr += 1
            ' mute
            neo.zm.sources_cn(cntSourceMngr).mute = IIf((prms And ZM_COMMON_FLAGS.MUTE) = 0, False, True)
            ' permanent
            neo.zm.sources_cn(cntSourceMngr).permanent = IIf((prms And ZM_SOURCE_FLAGS.SRC_PERMANENT) = 0, False, True)
            ' The priority bits are masked out of the enables byte and shifted right by 4 to give
            ' a ZM_SOURCE_PRIO_LEVELS value.
            Dim p As Byte = prms And ZM_SOURCE_FLAGS.SRC_PRIO_MASK
            neo.zm.sources_cn(cntSourceMngr).prioLevel = CType(p >> 4, ZM_SOURCE_PRIO_LEVELS)
            ' <evId> | sim_id
            If neo.zm.sources_cn(cntSourceMngr).hidden Then
                ' <sim id>
                Array.Reverse(command, ptr, 2)
                ' The two bytes were reversed just above, so both reads decode the same big-endian
                ' value.
                If neo.zm.sources_cn(cntSourceMngr).simeId <> BitConverter.ToUInt16(command, ptr) Then
                    neo.zm.sources_cn(cntSourceMngr).simeId = BitConverter.ToUInt16(command, ptr)
                    transmitEvent = True
                End If
                ' Two simeId bytes take the place of the eventId and gainVA bytes of a visible
                ' source, so both kinds have the same width.
                ptr += 2

            Else
                ' <evId>
                neo.zm.sources_cn(cntSourceMngr).eventId = command(ptr)
                ptr += 1
                ' <gainVA>
                If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25 Then
                    ' Same VA handling as in procesa_Sources_Status: the disabled sentinel is
                    ' stored as 0, and firmware below 1.25 mirrors gain.
                    neo.zm.sources_cn(cntSourceMngr).gainVA = myCSByte(command(ptr))
                    neo.zm.sources_cn(cntSourceMngr).gainVAenabled = IIf(neo.zm.sources_cn(cntSourceMngr).gainVA = ZM_VA_VOLUME_DISABLED, False, True)
                    If neo.zm.sources_cn(cntSourceMngr).gainVAenabled = False Then neo.zm.sources_cn(cntSourceMngr).gainVA = 0
                Else
                    neo.zm.sources_cn(cntSourceMngr).gainVA = neo.zm.sources_cn(cntSourceMngr).gain
                    neo.zm.sources_cn(cntSourceMngr).gainVAenabled = False
                End If
                ptr += 1
            End If

            ' ------- cn_bundle --------
            Array.Reverse(command, ptr, 2)
            ' The bundle field is big-endian on the wire and is reversed in place before decoding.
            cn_bundle = BitConverter.ToUInt16(command, ptr)
            neo.zm.sources_cn(cntSourceMngr).cn_bundle = cn_bundle
            ptr += 2
            ' -------- cn_channel --------
            cn_channel = command(ptr)
            neo.zm.sources_cn(cntSourceMngr).cn_channel = cn_channel
            ptr += 1

            ' The last byte is skipped for hidden records; for visible ones it is read as nameLen,
            ' but no name bytes follow in this record format.
            If neo.zm.sources_cn(cntSourceMngr).hidden Then
                ptr += 1
            Else
                ' <nameLen> 
                nameLen = command(ptr)
                ptr += 1
            End If

            neo.zm.sources_cn(cntSourceMngr).dataVer = version

            ' Hidden records never carry text, so stale names from an earlier list are cleared.
            If neo.zm.sources_cn(cntSourceMngr).hidden Then
                neo.zm.sources_cn(cntSourceMngr).name = String.Empty
                neo.zm.sources_cn(cntSourceMngr).desc = String.Empty
            End If

            '--------------------------------------
            cntSourceMngr = cntSourceMngr + 1
            ' Extra bytes after the last slot are ignored.
            If cntSourceMngr >= neo.zm.sources_cn.Length Then Exit Do
        Loop

        ok = True
        ' Slots not reached in this reply keep an old dataVer; the whole list is then requested
        ' again with no starting point.
        For Each source_sts In neo.zm.sources_cn
            If source_sts.dataVer <> version Then
                ok = False
                Exit For
            End If
        Next

        If ok Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.SOURCES_CN) = version
            ' The mapping is rebuilt only once every slot matches the new version.
            Me.UpdateCobranetSourcesMapping()
        Else
            Me.foGetSourcesCNStatus()
        End If

' Also reached on normal completion, so the flag is cleared on every path past the reentry check.
exception_handler:
        processingInProgress = False
    End Sub

    ''' <summary>
    ''' The count is a 2-byte big-endian field at offset 9. Each record is a 2-byte id, gain, 2-byte
    ''' flags, 2-byte backup channel, 2-byte zone, source, eventId and an error byte. Firmware 1.21
    ''' and later adds one more byte, then nameLen and descLen, with text only below 1.20.
    ''' </summary>
    Private Sub procesa_Outputs_Status(ByRef command() As Byte)
        On Error GoTo exception_handler
        Static processingInProgress As Boolean = False
        Dim version As UInt16
        Dim id As UInt16
        Dim prms As UInt16
        Dim numOfOuts As UInt16
        Dim nameLen, descLen As Byte
        Dim ptr As Integer
        Dim ok As Boolean
        Dim i As Integer

        If processingInProgress = True Then Exit Sub
        If command.Length < 11 Then Exit Sub
        processingInProgress = True

        version = command(8)
        Array.Reverse(command, 9, 2)
        numOfOuts = BitConverter.ToUInt16(command, 9)
        ptr = 11

        ' Guarantees an array, so the Length comparison below does not see Nothing.
        If neo.zm.outputs Is Nothing Then
            ReDim neo.zm.outputs(0 To -1)
        End If

        If numOfOuts = 0 Then
            neo.zm.outputs = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_OUTPUTS) = version
            processingInProgress = False
            Exit Sub
        End If

        If neo.zm.outputs.Length <> numOfOuts Then
            ReDim Preserve neo.zm.outputs(0 To numOfOuts - 1)
            ' Applied to every slot, preserved ones included, but only when the size changes.
            For i = 0 To numOfOuts - 1
                ' Assign a big negative bad number to vum
                ' so that it refersh... otherwise clients will lock until first comman is received
                neo.zm.outputs(i).vum = -100
            Next
        End If

        ' Fourteen bytes is the fixed record width without the extra byte of firmware 1.21 and
        ' later.
        Do Until command.Length - ptr < 14
            Array.Reverse(command, ptr, 2)
            id = BitConverter.ToUInt16(command, ptr)
            ptr += 2
            ' Ids are 1-based; an out-of-range id ends parsing and leaves later outputs stale for
            ' the re-request.
            If id < 1 Or id > numOfOuts Then Exit Do
            neo.zm.outputs(id - 1).id = id
            ' PARAMETERS
            neo.zm.outputs(id - 1).gain = myCSByte(command(ptr))
            ptr += 1
            Array.Reverse(command, ptr, 2)
            prms = BitConverter.ToUInt16(command, ptr)
            ptr += 2
            neo.zm.outputs(id - 1).mute = IIf((prms And ZM_COMMON_FLAGS.MUTE) = 0, False, True)
            neo.zm.outputs(id - 1).equalizer = IIf((prms And ZM_COMMON_FLAGS.EQ_ENABLE) = 0, False, True)
            neo.zm.outputs(id - 1).loudness = IIf((prms And ZM_COMMON_FLAGS.LOUDNESS_ENABLE) = 0, False, True)
            neo.zm.outputs(id - 1).fltActive = IIf((prms And ZM_COMMON_FLAGS.FLT_ACTIVE) = 0, False, True)
            neo.zm.outputs(id - 1).emgActive = IIf((prms And ZM_COMMON_FLAGS.EMG_ACTIVE) = 0, False, True)
            neo.zm.outputs(id - 1).isBackupCh = IIf((prms And ZM_OUTPUT_FLAGS.IS_BACKUP_CHANNEL) = 0, False, True)
            neo.zm.outputs(id - 1).swicthedToBkp = IIf((prms And ZM_OUTPUT_FLAGS.SWITCHED_TO_BACKUP) = 0, False, True)
            neo.zm.outputs(id - 1).errorBkpSwitch = IIf((prms And ZM_OUTPUT_FLAGS.SWITCH_BACKUP_FAILED) = 0, False, True)
            neo.zm.outputs(id - 1).batteryMode = IIf((prms And ZM_OUTPUT_FLAGS.BATTERY_MODE) = 0, False, True)
            ' BKP CH
            Array.Reverse(command, ptr, 2)
            neo.zm.outputs(id - 1).bkpChannel = BitConverter.ToUInt16(command, ptr)
            ptr += 2
            ' ZONE
            Array.Reverse(command, ptr, 2)
            neo.zm.outputs(id - 1).zone = BitConverter.ToUInt16(command, ptr)
            ptr += 2
            ' SOURCE
            neo.zm.outputs(id - 1).source = command(ptr)
            ptr += 1
            ' EVENT_ID
            neo.zm.outputs(id - 1).eventId = command(ptr)
            ptr += 1

            ' Older firmware has no meaningful error byte, so it is zeroed in the buffer, which
            ' clears every error flag below.
            If neo.deviceInfo.etxFwVer < FW_VER.FW_1_21 Then
                command(ptr) = 0
            End If

            neo.zm.outputs(id - 1).errorLineA = IIf((command(ptr) And ZM_OUTPUTS_ERROR_FLAGS.LINE_A) = 0, False, True)
            neo.zm.outputs(id - 1).errorLineB = IIf((command(ptr) And ZM_OUTPUTS_ERROR_FLAGS.LINE_B) = 0, False, True)
            neo.zm.outputs(id - 1).errorLineOpenC = IIf((command(ptr) And ZM_OUTPUTS_ERROR_FLAGS.OPENC) = 0, False, True)
            neo.zm.outputs(id - 1).errorLineShortC = IIf((command(ptr) And ZM_OUTPUTS_ERROR_FLAGS.SHORTC) = 0, False, True)
            neo.zm.outputs(id - 1).errorAmp = IIf((command(ptr) And ZM_OUTPUTS_ERROR_FLAGS.AMP_CH) = 0, False, True)
            neo.zm.outputs(id - 1).errorZMeas = IIf((command(ptr) And ZM_OUTPUTS_ERROR_FLAGS.Z_MEAS) = 0, False, True)
            neo.zm.outputs(id - 1).errorLink = IIf((command(ptr) And ZM_OUTPUTS_ERROR_FLAGS.LINK) = 0, False, True)

            ptr += 1

            ' Skips the additional byte that firmware 1.21 and later sends after the error byte.
            If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_21 Then
                ptr += 1
            End If

            nameLen = command(ptr)
            ptr += 1
            descLen = command(ptr)
            ptr += 1
            ' Same overrun guard as for sources: the record is left unstamped, so it is requested
            ' again.
            If ptr + nameLen + descLen > command.Length Then Exit Do

            If neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then
                If nameLen > 0 Then
                    neo.zm.outputs(id - 1).name = System.Text.Encoding.ASCII.GetString(command, ptr, nameLen)
                Else
                    neo.zm.outputs(id - 1).name = ""
                End If

                ptr += nameLen
                If descLen > 0 Then
                    neo.zm.outputs(id - 1).desc = System.Text.Encoding.ASCII.GetString(command, ptr, descLen)
                Else
                    neo.zm.outputs(id - 1).desc = ""
                End If

                ptr += descLen
            End If

            neo.zm.outputs(id - 1).dataVer = version
        Loop

        ok = True
        ' The first output with an older dataVer becomes the starting id of the re-request.
        For id = 1 To neo.zm.outputs.Length
            If neo.zm.outputs(id - 1).dataVer <> version Then
                ok = False
                Exit For
            End If
        Next

        If ok Then
            ' Zone relative volumes are recalculated only once the whole output list is at the new
            ' version.
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_OUTPUTS) = version
            ' Update output zone relative volumes
            Me.refreshOutputZonesRelativeVolumes(False)
        Else
            Me.foGetOutputsStatus(id)
        End If

exception_handler:
        processingInProgress = False
    End Sub

    ''' <summary>
    ''' The payload is version, 2-byte count, 2-byte starting id, then a 2-byte zone id for each
    ''' consecutive output from that id. Example: count 10, start 4 and six payload bytes fill
    ''' outputs 4, 5 and 6.
    ''' </summary>
    Private Sub procesa_Outputs_Status_From_Sime(ByRef command() As Byte)
        On Error GoTo exception_handler
        Static processingInProgress As Boolean = False
        Dim readPos As Integer = NEO240EN_COMMAND_HEADER_SIZE
        Dim ok As Boolean
        Dim version As UInt16
        Dim numOfOuts As UInt16
        Dim startingFromId As UInt16

        If processingInProgress Then Exit Sub
        ' Version, count and starting id need five bytes after the header.
        If command.Length < readPos + 5 Then Exit Sub
        processingInProgress = True

        version = command(readPos)
        readPos += 1
        Array.Reverse(command, readPos, 2)
        numOfOuts = BitConverter.ToUInt16(command, readPos)
        readPos += 2
        Array.Reverse(command, readPos, 2)
        startingFromId = BitConverter.ToUInt16(command, readPos)
        readPos += 2

        ' Preserve keeps zone ids from earlier replies, so a list sent in chunks builds up across
        ' calls.
        ReDim Preserve neo.sime_info.outputs(0 To numOfOuts - 1)
        neo.sime_info.outputsCount = numOfOuts

        ' Stops when fewer than two bytes remain or the id passes the last output.
        Do Until command.Length < readPos + 2 Or startingFromId > numOfOuts
            Array.Reverse(command, readPos, 2)
            neo.sime_info.outputs(startingFromId - 1).zoneId = BitConverter.ToUInt16(command, readPos)
            neo.sime_info.outputs(startingFromId - 1).paramVer = version
            startingFromId += 1
            readPos += 2
        Loop

        ok = True
        ' A stale output triggers foGetOutputsStatus from that id, the same request used for the
        ' main output list.
        For startingFromId = 1 To neo.sime_info.outputs.Length
            If neo.sime_info.outputs(startingFromId - 1).paramVer <> version Then
                ok = False
                Me.foGetOutputsStatus(startingFromId)
                Exit For
            End If
        Next

        If ok Then NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.OUTPUTS_FOR_SIME) = version

exception_handler:
        processingInProgress = False
    End Sub

    ''' <summary>
    ''' Reads the model text from after the header up to an @ byte (&amp;H40), then copies the 36
    ''' bytes that follow it into neo.key. There is no reentry guard here.
    ''' </summary>
    Private Sub procesa_Discover_Response(ByRef command() As Byte)
        Dim i As Integer
        neo.model = ""

        i = NEO240EN_COMMAND_HEADER_SIZE
        ' AndAlso stops the index check from running past the buffer when no @ is present.
        Do While i < command.Length AndAlso command(i) <> &H40
            neo.model = neo.model + System.Text.Encoding.ASCII.GetString(command, i, 1)
            i += 1
        Loop

        ' Too few bytes after the separator leaves neo.key unchanged, though the model has already
        ' been rewritten.
        If i + 1 + 36 > command.Length Then Exit Sub

        ReDim neo.key(0 To 36 - 1)
        Array.Copy(command, i + 1, neo.key, 0, 36)
    End Sub

End Class
