' Parses device reply packets into the shared neo state: audio-processor settings, CobraNet bundle
' maps, an assembled text log, GPIO, relay and override-pin state, and zone status. Multi-byte
' fields arrive most significant byte first and are mostly swapped in place with Array.Reverse
' before BitConverter reads them, so the caller's buffer is changed and must not be parsed twice.
' Each parser records the received data version in NEO240EN_DATA_VERSION_IN_DLL, and
' neo.deviceInfo.etxFwVer selects which optional fields and layouts are read. The log and
' zone-status replies can span several packets: Static locals keep partial state between calls,
' and foGetLog or foGetZonesStatus asks the device for the next missing piece, whose reply comes
' back into the same parser.
Imports System.Text

Partial Public Class NEO240EN

    ''' <summary>
    ''' Holds the lines of the last fully assembled log. It is created or cleared only once every
    ''' part is present, so readers never see a half-built log.
    ''' </summary>
    Private NEO240EN_LOG As Collection

    ''' <summary>
    ''' Reads from the caller's offset and advances that same ByRef ptr by exactly 114 bytes, so the
    ''' caller can go on parsing whatever follows this block.
    ''' </summary>
    Private Sub procesa_Adau_Others_Config(ByRef command As Byte(), ByRef ptr As Short)
        ' 114 is the sum of the fields below: 1 version, 64 for eight gain pairs, 14 tone
        ' detector, 1 priority source, 6 priority input, 3 record out, 13 monitor out, 10 matrix
        ' and 2 trailing bytes. A shorter buffer leaves both neo.adau and ptr unchanged.
        If ptr < 0 Or command.Length - ptr < 114 Then Exit Sub
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ADAU_OTHERS) = command(ptr)
        ptr += 1
        Dim idx As Byte
        ' Eight sense channels. Each takes 4 bytes of voltage gain, then 4 bytes of current gain.
        For idx = 0 To 7
            ' The reversal happens in the buffer itself, which is shared with the caller through
            ' ByRef.
            Array.Reverse(command, ptr, 4)
            neo.adau.sense(idx).linGainV = BitConverter.ToUInt32(command, ptr)
            ptr += 4
            Array.Reverse(command, ptr, 4)
            neo.adau.sense(idx).linGainI = BitConverter.ToUInt32(command, ptr)
            ptr += 4
        Next
        ' ToBoolean and CBool both treat any nonzero byte as True.
        neo.adau.toneDet.enable = BitConverter.ToBoolean(command, ptr)
        ptr += 1
        neo.adau.toneDet.type = command(ptr)
        ptr += 1
        Array.Reverse(command, ptr, 4)
        neo.adau.toneDet.freq = BitConverter.ToSingle(command, ptr)
        ptr += 4
        Array.Reverse(command, ptr, 2)
        neo.adau.toneDet.gain = BitConverter.ToInt16(command, ptr)
        ptr += 2
        Array.Reverse(command, ptr, 2)
        neo.adau.toneDet.boost = BitConverter.ToInt16(command, ptr)
        ptr += 2
        Array.Reverse(command, ptr, 4)
        neo.adau.toneDet.Q_Slope = BitConverter.ToSingle(command, ptr)
        ptr += 4
        neo.adau.prioNetTxSource = command(ptr)
        ptr += 1
        Array.Reverse(command, ptr, 4)
        neo.adau.prioIn.linearGain = BitConverter.ToSingle(command, ptr)
        ptr += 4
        Array.Reverse(command, ptr, 2)
        neo.adau.prioIn.volume_dB = BitConverter.ToInt16(command, ptr)
        ptr += 2
        neo.adau.recordOut.routed = CBool(command(ptr))
        ptr += 1
        Array.Reverse(command, ptr, 2)
        neo.adau.recordOut.volume_dB = BitConverter.ToInt16(command, ptr)
        ptr += 2
        neo.adau.monitorOut.routed = CBool(command(ptr))
        ptr += 1
        Array.Reverse(command, ptr, 2)
        neo.adau.monitorOut.volume_dB = BitConverter.ToInt16(command, ptr)
        ptr += 2
        Array.Reverse(command, ptr, 4)
        neo.adau.monitorOut.toneFreq = BitConverter.ToSingle(command, ptr)
        ptr += 4
        neo.adau.monitorOut.toneEnabled = BitConverter.ToBoolean(command, ptr)
        ptr += 1
        Array.Reverse(command, ptr, 4)
        neo.adau.monitorOut.softClip = BitConverter.ToSingle(command, ptr)
        ptr += 4
        neo.adau.monitorOut.mute = BitConverter.ToBoolean(command, ptr)
        ptr += 1
        ' Ten matrix outputs. A wire value of 255 becomes 0, and any other value is shifted up by
        ' one, so wire 3 is stored as 4.
        For idx = 0 To 9
            If command(ptr) = 255 Then
                neo.adau.matrix.salida(idx) = 0
            Else
                neo.adau.matrix.salida(idx) = command(ptr) + 1
            End If
            ptr += 1
        Next
        ' After these two bytes, ptr is exactly 114 past its start value.
        neo.adau.prioActive = command(ptr)
        ptr += 1
        neo.adau.noiseType = command(ptr)
        ptr += 1
    End Sub

    ''' <summary>
    ''' Fills the CobraNet input and output slot tables from a packet that starts after the common
    ''' header, then rebuilds the source mapping from them.
    ''' </summary>
    Private Sub procesa_Cobranet_Config(ByRef command As Byte())
        Dim ptr As Short = NEO240EN_COMMAND_HEADER_SIZE
        ' The minimum is header + 121 bytes: 1 version byte, 8 input slots of 10 bytes and 4
        ' output slots of 10 bytes. Each slot is a 2-byte bundle address followed by 8 submap
        ' bytes.
        If command.Length < ptr + 1 + 8 * 10 + 4 * 10 Then Exit Sub
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.COBRANET_CONFIG) = command(ptr)
        ptr += 1
        Dim slot As Byte
        For slot = 0 To 7
            Array.Reverse(command, ptr, 2)
            neo.cm2.inSlot(slot).bundle_addr = BitConverter.ToInt16(command, ptr)
            ptr += 2
            For n As Integer = 0 To 7
                neo.cm2.inSlot(slot).submap(n) = command(ptr)
                ptr += 1
            Next
        Next
        For slot = 0 To 3
            Array.Reverse(command, ptr, 2)
            neo.cm2.outSlot(slot).bundle_addr = BitConverter.ToInt16(command, ptr)
            ptr += 2
            For m As Integer = 0 To 7
                neo.cm2.outSlot(slot).submap(m) = command(ptr)
                ptr += 1
            Next
        Next
        ' Runs only after both slot tables are fully written, so the mapping sees one consistent
        ' set of slots.
        UpdateCobranetSourcesMapping()
    End Sub

    ''' <summary>
    ''' Puts a multi-packet log back together. Byte 8 is the log id, byte 9 is this part's index,
    ''' byte 10 is the total part count, and the payload starts at byte 11.
    ''' </summary>
    Private Sub procesa_Log(ByRef command As Byte())
        On Error Resume Next
        Dim part As Byte()
        Dim idx As Integer
        Dim lines As String()
        Dim text As String
        Dim total As Integer
        Dim b As Short
        Dim l As Integer
        ' Static, so partial parts and the busy flag survive from one packet to the next.
        Static busy As Boolean = False
        Static firstRequest As DateTime = DateTime.Now.AddMinutes(-1)
        Static lastPacket As DateTime = DateTime.Now.AddMinutes(-1)
        Static lastLogId As Byte = 0
        Static parts As Collection

        ' A packet that arrives while an earlier call is still running is dropped.
        If busy Then Exit Sub
        If command.Length < 12 Then Exit Sub
        busy = True
        If (DateTime.Now - firstRequest).TotalSeconds < 10 Then
            busy = False
            Exit Sub
        End If
        If parts Is Nothing Then
            parts = New Collection
        End If
        ' The stored parts are thrown away if more than 3 s passed since the last packet or if the
        ' log id changed, so parts from two different logs are never mixed.
        If (DateTime.Now - lastPacket).TotalMilliseconds > 3000 Or Not (command(8) = lastLogId) Then
            parts.Clear()
        End If
        lastPacket = DateTime.Now
        lastLogId = command(8)
        idx = command(9)
        total = command(10)
        ' A repeated index replaces the earlier copy of that part.
        If parts.Count > 0 Then
            If parts.Contains(idx.ToString) Then
                parts.Remove(idx.ToString)
            End If
        End If
        ' The payload length is command.Length - 11. A 40-byte packet gives 29 payload bytes.
        part = New Byte(command.Length - 12) {}
        Array.Copy(command, 11, part, 0, part.Length)
        ' Every NUL byte becomes 64 (ASCII '@'), which later serves as the line separator.
        For b = 0 To part.Length - 1
            If part(b) = 0 Then
                part(b) = 64
            End If
        Next
        parts.Add(part, idx.ToString)
        part = Nothing
        ' Only indices 1 to total count. When one is missing, the part is requested and the method
        ' returns with the collected parts kept, and the reply re-enters here.
        For idx = 1 To total
            If Not parts.Contains(idx.ToString) Then
                foGetLog(lastLogId, CByte(idx))
                busy = False
                Exit Sub
            End If
        Next
        If NEO240EN_LOG Is Nothing Then
            NEO240EN_LOG = New Collection
        Else
            NEO240EN_LOG.Clear()
        End If
        text = String.Empty
        ' The last byte of each part is left out. With parts of 29 and 10 bytes, 28 + 9 characters
        ' are joined.
        For idx = 1 To total
            text &= Encoding.ASCII.GetString(parts(idx.ToString), 0, parts(idx.ToString).Length - 1)
        Next
        ' With total = 0 the text is empty, and Split still yields one empty line.
        lines = text.Split("@"c)
        For l = 0 To lines.Length - 1
            NEO240EN_LOG.Add(lines(l))
        Next
        ' Setting parts to Nothing means the next log starts from a new collection, created at the
        ' check near the top.
        parts = Nothing
        lines = Nothing
        text = Nothing
        part = Nothing
        busy = False
        ' The flag and the event come only after NEO240EN_LOG has been filled.
        NEO240EN_DATA_ON_DATE = True
        RaiseEvent received_Log()
    End Sub

    Private Sub procesa_GPIO_Status(ByRef command As Byte())
        On Error Resume Next
        Dim mask As UShort
        If command.Length < 11 Then Exit Sub
        ' No byte swap is done here. On a little-endian machine byte 9 holds pins 0 to 7, so bytes
        ' 05 00 set pins 0 and 2 high and all others low.
        Dim bits As UShort = BitConverter.ToUInt16(command, 9)
        mask = 1
        ' Pin n takes bit n, and mask doubles on each pass.
        For pin As Byte = 0 To neo.ioPins.gpio.Length - 1
            neo.ioPins.gpio(pin).currValue = (bits And mask) > 0
            mask <<= 1
        Next
    End Sub

    Private Sub procesa_GPC_Info(ByRef command As Byte())
        ' There is no up-front length check. A buffer too short for the first 14 bytes raises
        ' an error and ends at err with slot 19 set to -1.
        On Error GoTo err
        Dim buf As Byte()
        Dim dataVer As Short
        Dim eciMask As UShort, eciFltMask As UShort, bit16 As UShort
        Dim bit8 As Byte = 1
        bit16 = 1
        buf = New Byte(1) {}
        Dim dirMask As UShort, valMask As UShort
        Dim b As Byte, pwr As Byte
        ' The fixed part after the header is 1 version byte, a 2-byte direction mask, a 2-byte
        ' value mask and 1 relay byte. Each later block is read only if the firmware is new enough
        ' and enough bytes remain.
        Dim ptr As UShort = NEO240EN_COMMAND_HEADER_SIZE
        dataVer = command(ptr)
        ptr += 1
        Array.Reverse(command, ptr, 2)
        dirMask = BitConverter.ToUInt16(command, ptr)
        ptr += 2
        Array.Reverse(command, ptr, 2)
        valMask = BitConverter.ToUInt16(command, ptr)
        ptr += 2
        Dim relays As Byte = command(ptr)
        ptr += 1
        ' The ECI masks are optional. When they are absent, every zonal and general ECI enable
        ' reads False.
        If ptr + 4 <= command.Length Then
            Array.Reverse(command, ptr, 2)
            eciMask = BitConverter.ToUInt16(command, ptr)
            ptr += 2
            Array.Reverse(command, ptr, 2)
            eciFltMask = BitConverter.ToUInt16(command, ptr)
            ptr += 2
        Else
            eciMask = 0
            eciFltMask = 0
        End If
        Dim islBit As Byte, lineACur As Byte, lineASys As Byte, lineBCur As Byte, lineBSys As Byte, manualCtrl As Byte, spareCur As Byte, spareSys As Byte
        For b = 0 To neo.ioPins.gpio.Length - 1
            bit16 = 1 << b
            ' A clear direction bit means the pin is an output.
            neo.ioPins.gpio(b).dirOutput = ((bit16 And dirMask) = 0)
            neo.ioPins.gpio(b).currValue = (bit16 And valMask) > 0
        Next
        For b = 0 To 7
            bit8 = 1 << b
            neo.reles(b) = (bit8 And relays) > 0
        Next
        neo.eci.zonalEnable = New Boolean(7) {}
        neo.eci.zonalFltEnable = New Boolean(7) {}
        For b = 0 To 7
            bit16 = 1 << b
            neo.eci.zonalEnable(b) = (bit16 And eciMask) > 0
            neo.eci.zonalFltEnable(b) = (bit16 And eciFltMask) > 0
        Next
        ' Bits 0 to 7 are the per-zone enables, and the bit named BIT_8 carries the general
        ' enable.
        neo.eci.generalEnable = (BIT_8 And eciMask) > 0
        neo.eci.generalFltEnable = (BIT_8 And eciFltMask) > 0
        ' Makes sure the override array has the 8 entries the loop below writes.
        If neo.ioPins.ov Is Nothing Then
            neo.ioPins.ov = New stOVERRIDE_PIN_STATUS(7) {}
        ElseIf neo.ioPins.ov.Length < 8 Then
            ReDim Preserve neo.ioPins.ov(7)
        End If
        For b = 0 To 7
            ' Each zone id is checked against the remaining length on its own, so a short buffer
            ' gives later entries the default b+1. Bytes are copied into buf before reversing, so
            ' command is not changed here.
            If neo.deviceInfo.etxFwVer >= 110 And ptr + 2 <= command.Length Then
                Array.Copy(command, ptr, buf, 0, 2)
                ptr += 2
                Array.Reverse(buf)
                neo.ioPins.ov(b).zoneId = BitConverter.ToUInt16(buf, 0)
            Else
                neo.ioPins.ov(b).zoneId = b + 1
            End If
        Next
        ' 20 bytes: 8 status/value pairs for the zones, then the EMG pair and the RST pair.
        If neo.deviceInfo.etxFwVer >= 115 And ptr + 20 <= command.Length Then
            ReDim Preserve neo.eci.Zx_status(7)
            ReDim Preserve neo.eci.Zx_values(7)
            For b = 0 To 7
                neo.eci.Zx_status(b) = command(ptr)
                neo.eci.Zx_values(b) = CBool(command(ptr + 1))
                ptr += 2
            Next
            neo.eci.EMG_status = command(ptr)
            neo.eci.EMG_value = CBool(command(ptr + 1))
            neo.eci.RST_status = command(ptr + 2)
            neo.eci.RST_value = CBool(command(ptr + 3))
            ptr += 4
        End If
        ' Bit 0 gives the 24 V active state and bit 1 gives the 24 V OK state. Older firmware or a
        ' missing byte reports both as False.
        If neo.deviceInfo.etxFwVer >= 117 And ptr + 1 <= command.Length Then
            pwr = command(ptr)
            ptr += 1
            neo.power24V_active = (pwr And BIT_0) <> 0
            neo.power24V_ok = (pwr And BIT_1) <> 0
        Else
            neo.power24V_active = False
            neo.power24V_ok = False
        End If
        ' When the field is not present, the entry point falls back to 1.
        If neo.deviceInfo.etxFwVer >= 122 And ptr + 2 <= command.Length Then
            Array.Reverse(command, ptr, 2)
            neo.eci.generalEciEntryPoint = BitConverter.ToUInt16(command, ptr)
            ptr += 2
        Else
            neo.eci.generalEciEntryPoint = 1
        End If
        ' Seven mask bytes, and ISL channel b takes bit b of each. The array size follows the
        ' device's output count, not the packet.
        If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25 And ptr + 7 <= command.Length Then
            neo.isl = New stNEO240EN_ISL_CHANNEL(neo.deviceInfo.outputsCount - 1) {}
            manualCtrl = command(ptr)
            ptr += 1
            spareSys = command(ptr)
            ptr += 1
            spareCur = command(ptr)
            ptr += 1
            lineASys = command(ptr)
            ptr += 1
            lineACur = command(ptr)
            ptr += 1
            lineBSys = command(ptr)
            ptr += 1
            lineBCur = command(ptr)
            ptr += 1
            For b = 0 To neo.isl.Length - 1
                islBit = 1 << b
                neo.isl(b).manualCtrl = (manualCtrl And islBit) <> 0
                neo.isl(b).spare_sys = (spareSys And islBit) <> 0
                neo.isl(b).spare_cur = (spareCur And islBit) <> 0
                neo.isl(b).lineA_sys = (lineASys And islBit) <> 0
                neo.isl(b).lineA_cur = (lineACur And islBit) <> 0
                neo.isl(b).lineB_sys = (lineBSys And islBit) <> 0
                neo.isl(b).lineB_cur = (lineBCur And islBit) <> 0
            Next
        Else
            ' An empty array, not Nothing, stands for no ISL data.
            neo.isl = New stNEO240EN_ISL_CHANNEL(-1) {}
        End If
        ' The version is stored only after every read succeeded. Any error jumps to err, which
        ' stores -1 instead.
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.GPC) = dataVer
        Exit Sub
err:
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.GPC) = -1
    End Sub

    ''' <summary>
    ''' Updates the zone table from one packet and keeps requesting more until every zone carries
    ''' this packet's data version.
    ''' </summary>
    Private Sub procesa_Zones_Status(ByRef command As Byte())
        On Error GoTo err
        Dim dataVer As UShort
        Dim descLen As Byte
        Dim flags As UShort, zoneId As UShort
        Dim nameLen As Byte
        Dim zonesCount As UShort
        Dim allUpdated As Boolean
        Dim ptr As UShort
        Dim resized As Boolean
        Static busy As Boolean = False

        resized = False
        If busy Then Exit Sub
        ' Firmware below 108 uses the fixed 6-byte record format handled by the old-version
        ' parser.
        If neo.deviceInfo.etxFwVer < 108 Then
            procesa_Zones_Status_OldVersion(command)
            Exit Sub
        End If
        If command.Length < 11 Then Exit Sub
        busy = True
        ptr = NEO240EN_COMMAND_HEADER_SIZE
        dataVer = command(ptr)
        ptr += 1
        Array.Reverse(command, ptr, 2)
        zonesCount = BitConverter.ToUInt16(command, ptr)
        ptr += 2
        ' Ensures the table exists, so the length comparison below has something to compare
        ' against.
        If neo.zm.zones Is Nothing Then
            neo.zm.zones = New sT_ZONE_STATUS(-1) {}
        End If
        ' A zero count removes the table and stores the version right away.
        If zonesCount = 0 Then
            neo.zm.zones = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_ZONES) = dataVer
            busy = False
            Exit Sub
        End If
        ' The resize preserves existing zones. resized tells the text handling below that the
        ' stored names may no longer match.
        If neo.zm.zones Is Nothing Then
            ReDim Preserve neo.zm.zones(zonesCount - 1)
            resized = True
        ElseIf neo.zm.zones.Length <> zonesCount Then
            ReDim Preserve neo.zm.zones(zonesCount - 1)
            resized = True
        End If
        ' 14 bytes is the smallest record: id 2, size/VA 2, gain 1, flags 2, four source bytes, 1
        ' skipped byte, and the name and description lengths.
        While command.Length - ptr >= 14
            Array.Reverse(command, ptr, 2)
            zoneId = BitConverter.ToUInt16(command, ptr)
            ptr += 2
            ' An id outside 1..zonesCount ends parsing of this packet. The completeness check
            ' below still runs.
            If zoneId < 1 Or zoneId > zonesCount Then
                Exit While
            End If
            With neo.zm.zones(zoneId - 1)
                .id = zoneId
                ' Both layouts use 2 bytes here. Before FW 1.25 it is a 16-bit size; from 1.25 on
                ' it is a VA gain byte followed by a size byte.
                If neo.deviceInfo.etxFwVer < FW_VER.FW_1_25 Then
                    Array.Reverse(command, ptr, 2)
                    .size = BitConverter.ToUInt16(command, ptr)
                    ptr += 2
                    .gainVAenabled = False
                    .gainVA = 0
                Else
                    .gainVA = myCSByte(command(ptr))
                    ptr += 1
                    ' The sentinel ZM_VA_VOLUME_DISABLED turns VA gain off and stores it as 0.
                    .gainVAenabled = Not (.gainVA = ZM_VA_VOLUME_DISABLED)
                    If Not .gainVAenabled Then
                        .gainVA = 0
                    End If
                    .size = command(ptr)
                    ptr += 1
                End If
                .gain = myCSByte(command(ptr))
                ptr += 1
                Array.Reverse(command, ptr, 2)
                flags = BitConverter.ToUInt16(command, ptr)
                ptr += 2
                .mute = (flags And ZM_COMMON_FLAGS.MUTE) <> 0
                .fltActive = (flags And ZM_COMMON_FLAGS.FLT_ACTIVE) <> 0
                .emgActive = (flags And ZM_COMMON_FLAGS.EMG_ACTIVE) <> 0
                .disarmed = (flags And ZM_ZONE_FLAGS.DIS_ACTIVE) <> 0
                .pttRouted = (flags And ZM_ZONE_FLAGS.PTT_ROUTED) <> 0
                .source = command(ptr)
                ptr += 1
                .eventId = command(ptr)
                ptr += 1
                .acsiSource = command(ptr)
                ptr += 1
                .effectiveSource = command(ptr)
                ptr += 1
                ' One byte is skipped without being read.
                ptr += 1
                If neo.deviceInfo.etxFwVer < FW_VER.FW_1_25 Then
                    .gainVA = .gain
                End If
                nameLen = command(ptr)
                ptr += 1
                descLen = command(ptr)
                ptr += 1
                ' If the name and description would run past the buffer, parsing stops, and this
                ' zone's dataVer is not stamped.
                If ptr + nameLen + descLen > command.Length Then
                    Exit While
                End If
                ' Only firmware below 1.20 carries the name and description inline. From 1.20 on
                ' the text bytes are skipped, and a resized table clears them and marks the
                ' extra-info version as -1.
                If neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then
                    If nameLen > 0 Then
                        .name = Encoding.ASCII.GetString(command, ptr, nameLen)
                    Else
                        .name = String.Empty
                    End If
                    ptr += nameLen
                    If descLen > 0 Then
                        .desc = Encoding.ASCII.GetString(command, ptr, descLen)
                    Else
                        .desc = String.Empty
                    End If
                    ptr += descLen
                ElseIf resized Then
                    .name = Nothing
                    .desc = Nothing
                    NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_EXTRA_INFO) = -1
                End If
                If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_20 Then ptr = ptr + nameLen + descLen
                ' The stamp marks this zone as covered by the current data version.
                .dataVer = dataVer
            End With
        End While
        ' Finds the first zone without the new version. Example: 10 zones with 1 to 4 parsed stops
        ' at zoneId 5.
        allUpdated = True
        For zoneId = 1 To neo.zm.zones.Length
            If neo.zm.zones(zoneId - 1).dataVer <> dataVer Then
                allUpdated = False
                Exit For
            End If
        Next
        If allUpdated Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_ZONES) = dataVer
            refreshOutputZonesRelativeVolumes(False)
        Else
            ' Asks for zones from that first stale id, and the reply runs this method again.
            foGetZonesStatus(zoneId)
        End If
        busy = False
        Exit Sub
' On any error only busy is reset. No version is stored, and the zone table may be left partly
' updated.
err:
        busy = False
    End Sub

    ''' <summary>
    ''' Old-firmware layout: the version byte sits right after the header, then 6-byte records start
    ''' at byte 9, each with a 2-byte id, source, gain, mute and disarmed.
    ''' </summary>
    Private Sub procesa_Zones_Status_OldVersion(ByRef command As Byte())
        If command.Length < 9 Then Exit Sub
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_ZONES) = command(NEO240EN_COMMAND_HEADER_SIZE)
        Dim z As Integer
        ' Trailing bytes that do not make a full record are ignored. A 21-byte buffer gives
        ' (21-9)\6 = 2 zones, and a 9-byte buffer gives an empty table.
        Dim count As Integer = (command.Length - 9) \ 6
        ' The table is rebuilt on every call, so zones missing from this packet disappear.
        neo.zm.zones = New sT_ZONE_STATUS(count - 1) {}
        Dim ptr As Integer = 9
        For z = 0 To count - 1
            Array.Reverse(command, ptr, 2)
            neo.zm.zones(z).id = BitConverter.ToUInt16(command, ptr)
            ptr += 2
            neo.zm.zones(z).source = command(ptr)
            ptr += 1
            neo.zm.zones(z).gain = myCSByte(command(ptr))
            ptr += 1
            If command(ptr) > 0 Then
                neo.zm.zones(z).mute = True
            Else
                neo.zm.zones(z).mute = False
            End If
            ptr += 1
            If command(ptr) > 0 Then
                neo.zm.zones(z).disarmed = True
            Else
                neo.zm.zones(z).disarmed = False
            End If
            ptr += 1
        Next
    End Sub

End Class
