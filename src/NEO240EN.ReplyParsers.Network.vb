' Parses reply frames from a NEO240EN device into this class's state. Each procesa_ routine starts
' right after NEO240EN_COMMAND_HEADER_SIZE, checks a minimum length, then moves a cursor through
' fixed-layout and zero-terminated fields. Multi-byte integers arrive big-endian and are
' byte-swapped in place with Array.Reverse before BitConverter reads them, so the caller's buffer
' is changed. Most parsers finish by storing the reply's template byte in
' NEO240EN_DATA_VERSION_IN_DLL under their data kind, which records which configuration version
' the cached data matches. Results land in neo, vumetros_cobranet or FlexLinkMonitorReadback, and
' some parsers also raise events or request more data.
Imports System.Linq
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports MELDAREL.Network
Imports vb = Microsoft.VisualBasic

Partial Public Class NEO240EN

#Region "Objetos del Protocolo"

#Region "Cobranet Vumeters"
    ''' <summary>
    ''' Latest CobraNet meter set, replaced on each reply; cobranet_vumeters_received tells
    ''' listeners that a complete new set is ready.
    ''' </summary>
    Private vumetros_cobranet As sCOBRANET_VUMETERS
#End Region

#Region "Flexnet Devices"
    ''' <summary>
    ''' Per-node Flexnet link counters, rebuilt from scratch by procesa_Flex_Ping_Monitor while it
    ''' holds FlexLinkMonitorReadbackMutex, and set to Nothing if that parse fails; readers should
    ''' take the same mutex so they never see a half-filled array.
    ''' </summary>
    <NonSerialized()>
    Private FlexLinkMonitorReadback() As sNEO240EN_FLEXNET_LINK_MONITOR_NODE
    ''' <summary>
    ''' Guards FlexLinkMonitorReadback; procesa_Flex_Ping_Monitor releases it on both the success
    ''' path and the error path.
    ''' </summary>
    <NonSerialized()>
    Private FlexLinkMonitorReadbackMutex As Mutex = New Mutex()

#End Region

#Region "ex-Zones Monitor"
    ''' <summary>
    ''' Reads four blocks of 16 signed levels in a fixed order: input peak, input RMS, output peak,
    ''' output RMS, which makes 64 bytes after the header.
    ''' </summary>
    Private Sub procesa_Cobranet_Vumeters(ByRef command() As Byte)
        Dim i As UInt16
        Dim cur_index As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        ' The arrays are recreated before the length check, so a short reply leaves 16 zeroed
        ' entries in each and raises no event.
        ReDim vumetros_cobranet.inputPeak(15)
        ReDim vumetros_cobranet.inputRMS(15)
        ReDim vumetros_cobranet.outputPeak(15)
        ReDim vumetros_cobranet.outputRMS(15)

        If (command.Length - cur_index) < 64 Then
            Exit Sub
        End If
        'PeakInput
        For i = 0 To 15
            vumetros_cobranet.inputPeak(i) = myCSByte(command(cur_index))
            cur_index += 1
        Next
        'RMSInput
        For i = 0 To 15
            vumetros_cobranet.inputRMS(i) = myCSByte(command(cur_index))
            cur_index += 1
        Next
        'PeakOutput
        For i = 0 To 15
            vumetros_cobranet.outputPeak(i) = myCSByte(command(cur_index))
            cur_index += 1
        Next
        'RMSOutput
        For i = 0 To 15
            vumetros_cobranet.outputRMS(i) = myCSByte(command(cur_index))
            cur_index += 1
        Next
        ' Raised only after all 64 levels have been read.
        RaiseEvent cobranet_vumeters_received()
    End Sub
#End Region

#Region "Flexnet"
    ''' <summary>
    ''' Parses the Flexnet topology reply. On a master it fills neo.flexnetSlaves from a list of
    ''' slave records. On a slave it fills neo.flexnetSlaveConfig with the link to its master. Any
    ''' runtime error jumps to Err_Proc and ends the parse with whatever was already stored.
    ''' </summary>
    Private Sub procesa_Flexnet_Device_Info(ByRef command() As Byte)
        On Error GoTo Err_Proc
        Dim templateID As Byte
        Dim tByte As Byte
        Dim cur_index As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        ' At least six bytes must follow the header before the template byte and the rest are
        ' read.
        If command.Length < cur_index + 6 Then Exit Sub
        templateID = command(cur_index) : cur_index += 1

        If neo.deviceInfo.master Then
            Dim countOfSlaves As Byte, address As Byte
            countOfSlaves = command(cur_index) : cur_index += 1
            address = command(cur_index) : cur_index += 1
            cur_index += 4 'Reserved bytes
            ' With no slaves the list becomes empty (ReDim to -1) and the version is recorded at
            ' once, since there is no slave to compare against.
            If countOfSlaves = 0 Then
                ReDim neo.flexnetSlaves(countOfSlaves - 1)
                NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.FLEXNET) = templateID
            Else
                Dim tInfo As sNEO240EN_FLEXNET_SLAVES_INFO
                Dim latest As Boolean
                If neo.flexnetSlaves Is Nothing Then
                    ReDim neo.flexnetSlaves(countOfSlaves - 1)
                ElseIf countOfSlaves <> neo.flexnetSlaves.Length Then
                    ReDim Preserve neo.flexnetSlaves(countOfSlaves - 1)
                End If
                ' Each slave record holds, in order: id, output count, a flag byte, three reserved
                ' bytes, a big-endian first output id, IP, subnet mask, gateway, MAC, model code,
                ' then four zero-terminated ASCII strings for model, serial, so_ver and ap_ver.
                While cur_index < command.Length
                    Dim tLen As Int16
                    'Genero un minimo chequeo de buffers para fijarme si 'me da bola
                    If cur_index + 20 > command.Length Then Exit While
                    tInfo.id = command(cur_index) : cur_index += 1
                    tInfo.outputsCount = command(cur_index) : cur_index += 1
                    tByte = command(cur_index) : cur_index += 1
                    ' Flag bit 2 always marks the slave missing; with etxFwVer above 123, a clear
                    ' bit 0 also marks it missing. Example: flags 0 with etxFwVer 125 gives
                    ' missing, flags 1 gives present, and flags 0 with etxFwVer 120 gives present.
                    If (tByte And &H4) <> 0 Then
                        tInfo.missing = True
                    ElseIf (tByte And &H1) = 0 And neo.deviceInfo.etxFwVer > 123 Then
                        'Si no está marcado el fwver, se considera vieja y se decide que esta loaded el fw du dos. 
                        'Eso permite que se pueda hacer downgrade con el update de fwware de tres.
                        tInfo.missing = True
                    Else
                        tInfo.missing = False
                    End If
                    cur_index += 3 'Saltando bytes reservados
                    Array.Reverse(command, cur_index, 2)
                    tInfo.firstOutputId = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                    tInfo.IP = New Byte(3) {}
                    Array.Copy(command, cur_index, tInfo.IP, 0, 4)
                    cur_index += 4
                    tInfo.Submask = New Byte(3) {}
                    Array.Copy(command, cur_index, tInfo.Submask, 0, 4)
                    cur_index += 4
                    tInfo.Gateway = New Byte(3) {}
                    Array.Copy(command, cur_index, tInfo.Gateway, 0, 4)
                    cur_index += 4
                    tInfo.MAC = New Byte(5) {}
                    Array.Copy(command, cur_index, tInfo.MAC, 0, 6)
                    cur_index += 6
                    tInfo.modelCode = command(cur_index) : cur_index += 1
                    ' An empty string is sent as a single zero byte. A non-empty one is scanned
                    ' for its terminating zero, decoded as ASCII without that zero, and the cursor
                    ' is left just past it. Running out of data ends the record loop.
                    If command(cur_index) = 0 Then
                        tInfo.modelo = String.Empty
                        cur_index += 1
                        If cur_index >= command.Length Then Exit While
                    Else
                        tLen = cur_index + 1
                        While tLen < command.Length - 1
                            If command(tLen) = 0 Then Exit While
                            tLen += 1
                        End While
                        If tLen >= command.Length Then
                            Exit While
                        Else
                            tInfo.modelo = System.Text.Encoding.ASCII.GetString(command, cur_index, tLen - cur_index)
                            cur_index = tLen + 1
                        End If
                    End If

                    If command(cur_index) = 0 Then
                        tInfo.serial = String.Empty
                        cur_index += 1
                        If cur_index >= command.Length Then Exit While
                    Else
                        tLen = cur_index + 1
                        While tLen < command.Length - 1
                            If command(tLen) = 0 Then Exit While
                            tLen += 1
                        End While
                        If tLen >= command.Length Then
                            Exit While
                        Else
                            tInfo.serial = System.Text.Encoding.ASCII.GetString(command, cur_index, tLen - cur_index)
                            cur_index = tLen + 1
                        End If
                    End If
                    'impresindibles
                    If command(cur_index) = 0 Then
                        tInfo.so_ver = String.Empty
                        cur_index += 1
                        If cur_index >= command.Length Then Exit While
                    Else
                        tLen = cur_index + 1
                        While tLen < command.Length - 1
                            If command(tLen) = 0 Then Exit While
                            tLen += 1
                        End While
                        If tLen >= command.Length Then
                            Exit While
                        Else
                            tInfo.so_ver = System.Text.Encoding.ASCII.GetString(command, cur_index, tLen - cur_index)
                            cur_index = tLen + 1
                        End If

                    End If
                    ' After an empty ap_ver there is no separate end-of-data check, because the
                    ' record loop's own condition stops at the end of command.
                    If command(cur_index) = 0 Then
                        tInfo.ap_ver = String.Empty
                        cur_index += 1
                    Else
                        tLen = cur_index + 1
                        While tLen < command.Length - 1
                            If command(tLen) = 0 Then Exit While
                            tLen += 1
                        End While
                        If tLen >= command.Length Then
                            Exit While
                        Else
                            tInfo.ap_ver = System.Text.Encoding.ASCII.GetString(command, cur_index, tLen - cur_index)
                            cur_index = tLen + 1
                        End If

                    End If
                    tInfo.paramVer = templateID
                    ' Slave ids start at 2, so id 2 goes to index 0; with three slaves only ids 2
                    ' to 4 are stored and any other id is dropped.
                    If tInfo.id >= 2 And tInfo.id - 2 < countOfSlaves Then
                        neo.flexnetSlaves(tInfo.id - 2) = tInfo
                    End If

                End While
                'aca me fijo si coinciden todas las plantillas para setear el overall
                latest = True
                ' The Flexnet version is recorded only when every slot carries this reply's
                ' template. Slots left over from earlier replies keep the stored version unchanged
                ' until all slaves have been reported with the same template.
                For Each tInfo In neo.flexnetSlaves
                    If tInfo.paramVer <> templateID Then
                        latest = False
                        Exit For
                    End If
                Next
                If latest Then
                    NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.FLEXNET) = templateID
                End If
            End If
        Else
            'Por ahora nuestro esclavo tiene la misma info
            'Pero podría ser que tenga mas o menos info 
            'Así que vamos a leerla
            If command.Length >= cur_index + 16 Then
                Dim b As Byte
                ' On a slave the slave list is cleared. The 16 bytes after the template hold its
                ' own id, the master IP, the big-endian first output id and output count, six
                ' reserved bytes and a link-active flag.
                neo.flexnetSlaves = Nothing
                neo.flexnetSlaveConfig.id = command(cur_index) : cur_index += 1
                neo.flexnetSlaveConfig.masterIP = New Byte(3) {}
                Array.Copy(command, cur_index, neo.flexnetSlaveConfig.masterIP, 0, 4)
                cur_index += 4
                Array.Reverse(command, cur_index, 2)
                neo.flexnetSlaveConfig.firstOutputId = BitConverter.ToUInt16(command, cur_index)
                cur_index += 2
                Array.Reverse(command, cur_index, 2)
                neo.flexnetSlaveConfig.outputsCount = BitConverter.ToUInt16(command, cur_index)
                cur_index += 2
                'reservado 6 bytes
                cur_index += 6
                neo.flexnetSlaveConfig.linkActive = command(cur_index) <> 0
                cur_index += 1
                neo.flexnetSlaveConfig.linkedToAMaster = False
                ' A master IP of all zeros means not linked; any non-zero byte sets
                ' linkedToAMaster.
                For Each b In neo.flexnetSlaveConfig.masterIP
                    If b <> 0 Then neo.flexnetSlaveConfig.linkedToAMaster = True
                Next
                NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.FLEXNET) = templateID
            End If
        End If
' On Error sends any runtime error here, such as an index past the end of command, and the routine
' then ends silently.
Err_Proc:
    End Sub
#End Region

    ''' <summary>
    ''' Parses the extended zone-monitor reply. It starts with a 7-byte preamble: template, output
    ''' count, audio-test flag, big-endian audio-test bundle, priority-input flag and priority-input
    ''' volume. One 40-byte record per output follows. Results go to neo.zm_ex, and the EXTENSION_ZM
    ''' version is set only after every record has been read.
    ''' </summary>
    Private Sub procesa_Neo_Extension_ZM(ByRef command() As Byte)
        On Error GoTo Err_Proc
        Dim audTestActive As Boolean
        Dim audTestBundle As UInt16
        Dim cantOut As Byte
        Dim tByte As Byte, tLiveSourceByte As Byte, tUInt16 As UInt16, tErrorFlag As UInt16, tZoneFlag As UInt16, templateID As Byte
        Dim tBoolean As Boolean
        Dim tSByte As SByte
        Dim cur_index As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim outMaxLen As UInt16 = 40
        Dim cont_salidas As Int32
        Dim cur_liveResources_index As Int32
        If command.Length < cur_index + 7 Then Exit Sub
        templateID = command(cur_index) : cur_index += 1
        cantOut = command(cur_index) : cur_index += 1

        audTestActive = command(cur_index) <> 0 : cur_index += 1
        Array.Reverse(command, cur_index, 2)
        audTestBundle = BitConverter.ToUInt16(command, cur_index) : cur_index += 2

        tBoolean = command(cur_index) <> 0 : cur_index += 1
        tSByte = myCSByte(command(cur_index)) : cur_index += 1

        ' All records must fit before anything is changed; for example, 4 outputs need 160 bytes
        ' after the preamble.
        If cur_index + (cantOut * outMaxLen) > command.Length Then Exit Sub

        ' Outputs are rebuilt each time. Live-source slots, one per output, exist only on a
        ' NEO4500LE with firmware 1.25 or later and are empty otherwise.
        ReDim neo.zm_ex.outputs(cantOut - 1)
        If neo.deviceInfo.modelCode <> NEO_DEVICE_MODELS.NEO4500LE Or neo.deviceInfo.etxFwVer < FW_VER.FW_1_25 Then
            ReDim neo.zm_ex.liveSources(-1)
        Else
            ReDim neo.zm_ex.liveSources(cantOut - 1)
        End If
        neo.zm_ex.audioTestActive = audTestActive
        neo.zm_ex.audioTestBundle = audTestBundle
        neo.zm_ex.prioInActive = tBoolean
        neo.zm_ex.prioInVol = tSByte

        For cont_salidas = 0 To cantOut - 1
            With neo.zm_ex.outputs(cont_salidas)
                'localId
                .localId = command(cur_index) : cur_index += 1
                'outputId
                Array.Reverse(command, cur_index, 2)
                .outputId = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                'statusFlag
                Array.Reverse(command, cur_index, 2)
                tUInt16 = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                ' Status flag bit 8 marks a backup channel, bit 9 shows that the output switched
                ' to backup, and bit 7 shows a failed backup switch.
                .isBackupCh = (tUInt16 And BIT_8) <> 0
                .swicthedToBkp = (tUInt16 And BIT_9) <> 0
                .errorBkpSwitch = (tUInt16 And BIT_7) <> 0
                'errorFlag
                Array.Reverse(command, cur_index, 2)
                tErrorFlag = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                'chCtrlFlag
                tByte = command(cur_index) : cur_index += 1
                .mute = (tByte And BIT_0) <> 0
                .loudness = (tByte And BIT_3) <> 0
                .equalizer = (tByte And BIT_1) <> 0
                ' Any set error bit counts as an active fault; the individual bits are decoded
                ' after the firmware-dependent tail.
                .fltActive = tErrorFlag <> 0
                .gain = myCSByte(command(cur_index)) : cur_index += 1
                'FuenteID
                Array.Reverse(command, cur_index, 2)
                .src_id = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                'SimeSource
                Array.Reverse(command, cur_index, 2)
                .src_simeId = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                'CNBundle
                Array.Reverse(command, cur_index, 2)
                .src_cn_bundle = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                'CNChannel
                .src_cn_channel = command(cur_index) : cur_index += 1
                'SourceMute
                .src_mute = command(cur_index) <> 0 : cur_index += 1
                'SourceGain
                .src_gain = myCSByte(command(cur_index)) : cur_index += 1
                'ZoneId
                Array.Reverse(command, cur_index, 2)
                .zone_id = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                'ZoneFlag
                Array.Reverse(command, cur_index, 2)
                tZoneFlag = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                .zone_mute = (tZoneFlag And &H1) <> 0
                ' The zone is in emergency when bit 15 or bit 5 is set; bit 0 is zone mute and bit
                ' 12 is disarmed.
                .emgActive = (tZoneFlag And &H8000 Or tZoneFlag And &H20) <> 0
                .zone_disarmed = (tZoneFlag And &H1000) <> 0
                'ZoneVol
                .zone_gain = myCSByte(command(cur_index)) : cur_index += 1
                'PRIO
                tByte = myCSByte(command(cur_index)) : cur_index += 1
                'PRIOGAIN
                .prio_gain = myCSByte(command(cur_index)) : cur_index += 1
                ' Any non-zero priority byte enables priority; bits 0, 1 and 2 select volume
                ' override, volume offset and mute override.
                .prio_enabled = tByte <> 0
                .prio_modeMuteOverride = (tByte And BIT_2) <> 0
                .prio_modeVolOverride = (tByte And BIT_0) <> 0
                .prio_modeVolOffset = (tByte And BIT_1) <> 0
                ' The first 25 bytes of a record are the same on all firmware. Before 1.25 the
                ' last 15 bytes are skipped. From 1.25 on they hold the backup channel, seven
                ' live-source bytes (read only on a NEO4500LE) and seven more skipped bytes, which
                ' keeps each record at 40 bytes.
                If neo.deviceInfo.etxFwVer < FW_VER.FW_1_25 Then
                    'antes de la 125 nunca va a existir una bkp
                    'además el lugar para que source live quede desactivada
                    .bkpChannel = 0
                    'primero me manejo solo para los extendidos!
                    neo.zm_ex.liveSourcesTest = False
                    cur_index += 15
                Else
                    .bkpChannel = command(cur_index) : cur_index += 1
                    If neo.deviceInfo.modelCode = NEO_DEVICE_MODELS.NEO4500LE Then
                        'LiveSources
                        neo.zm_ex.liveSources(cont_salidas).overridesSysVol = (command(cur_index) And BIT_4) <> 0
                        neo.zm_ex.liveSources(cont_salidas).prioLevel = command(cur_index) And CByte(BIT_3 Or BIT_2 Or BIT_1 Or BIT_0)
                        cur_index += 1
                        neo.zm_ex.liveSources(cont_salidas).volume = myCSByte(command(cur_index)) : cur_index += 1
                        Array.Reverse(command, cur_index, 2)
                        ' The transmit bundle, private mode and test fields are shared by the
                        ' whole zone monitor, so each output overwrites them and the last output's
                        ' values remain; a bundle of 0 means transmit is off.
                        neo.zm_ex.liveSourceTxBundle = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                        neo.zm_ex.liveSourceTxEnabled = neo.zm_ex.liveSourceTxBundle > 0
                        'LigveSources TX disables
                        tLiveSourceByte = command(cur_index) : cur_index += 1
                        'LiveSources TX private
                        neo.zm_ex.liveSourceTxPrivateMode = command(cur_index) <> 0 : cur_index += 1
                        neo.zm_ex.liveSourcesTest = myCSByte(command(cur_index)) <> 0 : cur_index += 1

                        ' Bit n of the transmit-disable byte belongs to live source n; for
                        ' example, 0x05 disables sources 0 and 2.
                        For cur_liveResources_index = 0 To neo.zm_ex.liveSources.Length - 1
                            tByte = 1 << cur_liveResources_index
                            neo.zm_ex.liveSources(cur_liveResources_index).txDisabled = (tLiveSourceByte And tByte) <> 0
                        Next
                    Else
                        neo.zm_ex.liveSourceTxEnabled = False
                        neo.zm_ex.liveSourceTxBundle = 0
                        neo.zm_ex.liveSourceTxPrivateMode = False
                        neo.zm_ex.liveSourcesTest = False
                        cur_index += 7
                    End If
                    cur_index += 7
                End If
                ' Error flag bits 0 to 5 map in order to errorLineA, errorLineB, errorLineOpenC,
                ' errorLineShortC, errorAmp and errorZMeas.
                .errorLineA = (tErrorFlag And BIT_0) <> 0
                .errorLineB = (tErrorFlag And BIT_1) <> 0
                .errorLineOpenC = (tErrorFlag And BIT_2) <> 0
                .errorLineShortC = (tErrorFlag And BIT_3) <> 0
                .errorAmp = (tErrorFlag And BIT_4) <> 0
                .errorZMeas = (tErrorFlag And BIT_5) <> 0
            End With
        Next

        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.EXTENSION_ZM) = templateID
' Any runtime error jumps here, leaving the outputs partly filled and the version unchanged.
Err_Proc:
    End Sub
    ''' <summary>
    ''' Decodes the Flexnet link monitor. Every 10 bytes after the header are one node: big-endian
    ''' unicast and broadcast receive and transmit counters, a ping error byte and a spare byte. The
    ''' node count comes from the payload length; for example, 30 bytes give three nodes.
    ''' </summary>
    Private Sub procesa_Flex_Ping_Monitor(ByRef command() As Byte)
        On Error GoTo Err_Proc
        Dim nodeCount As UInt16
        Dim cur_index As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        ' The length is checked before the mutex is taken, so this exit needs no release.
        If command.Length < cur_index + 10 Then Exit Sub
        FlexLinkMonitorReadbackMutex.WaitOne()

        nodeCount = (command.Length - NEO240EN_COMMAND_HEADER_SIZE) / 10
        ' The array is replaced while the mutex is held, so readers that also hold it see either
        ' the old array or the fully rebuilt one.
        ReDim FlexLinkMonitorReadback(nodeCount - 1)

        For i = 0 To nodeCount - 1
            Array.Reverse(command, cur_index, 2)
            FlexLinkMonitorReadback(i).rxUni = BitConverter.ToUInt16(command, cur_index)
            cur_index += 2

            Array.Reverse(command, cur_index, 2)
            FlexLinkMonitorReadback(i).rxBro = BitConverter.ToUInt16(command, cur_index)
            cur_index += 2

            Array.Reverse(command, cur_index, 2)
            FlexLinkMonitorReadback(i).txUni = BitConverter.ToUInt16(command, cur_index)
            cur_index += 2

            Array.Reverse(command, cur_index, 2)
            FlexLinkMonitorReadback(i).txBro = BitConverter.ToUInt16(command, cur_index)
            cur_index += 2

            FlexLinkMonitorReadback(i).pingErr = command(cur_index)
            cur_index += 1
            FlexLinkMonitorReadback(i).dummy = command(cur_index)
            cur_index += 1
        Next
        FlexLinkMonitorReadbackMutex.ReleaseMutex()
        ' Exit Sub keeps the success path from falling into the error handler, which would drop
        ' the data and release the mutex a second time.
        Exit Sub
Err_Proc:
        ' On a failed parse the readback is cleared rather than left half filled, and the mutex is
        ' still released.
        FlexLinkMonitorReadback = Nothing
        FlexLinkMonitorReadbackMutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Reads a range of SIME zone statuses. After the template byte and one skipped byte come the
    ''' zone count and a 1-based first and last zone, all big-endian. Then come 6 bytes per zone:
    ''' flags, gain, local source and a big-endian SIME source. Changes in routing or gain are
    ''' collected and raised as events, and out-of-date zones are requested one at a time.
    ''' </summary>
    Private Sub procesa_Zones_Status_From_Sime(ByRef command() As Byte)
        On Error GoTo Err_Proc
        Dim templateID As Byte
        Dim tSByte As SByte
        Dim cur_index As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim cant_zonas As UInt16, zoneStart As UInt16, zoneEnd As UInt16, cont_zonas As UInt16
        Dim tZone_flags As UInt16, tSimeSrcId As UInt16
        Dim tlocalSource As Byte

        Dim zoneMuteChangedThisSource As Boolean
        Dim zoneVolChangedThisSource As Boolean
        Dim zoneRoutingChangedThisSource As Boolean

        Dim tSimeZoneRoutingSimeSources() As UInt16 = New UInt16() {}
        Dim tSimeZoneRoutingSources() As Byte = New Byte() {}
        Dim tSimeZoneRoutingZones() As UInt16 = New UInt16() {}
        Dim tSimeZoneVolsChanged() As UInt16 = New UInt16() {}
        Dim tSimeZoneVols() As SByte = New SByte() {}
        'Leo template id
        If command.Length < cur_index + 8 Then Exit Sub
        templateID = command(cur_index) : cur_index += 1
        ' A reply carrying the version already held for all zones is ignored.
        If NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_ZONES) = templateID Then Exit Sub
        cur_index += 1
        'leo cantidad de zonas
        Array.Reverse(command, cur_index, 2)
        cant_zonas = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
        'lei zonas desde hasta
        Array.Reverse(command, cur_index, 2)
        zoneStart = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
        Array.Reverse(command, cur_index, 2)
        zoneEnd = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
        If zoneStart > zoneEnd Then Exit Sub
        ' When zones are present, the range must lie within 1 to count and the payload must hold
        ' every zone in it; for example, count 10 with zones 3 to 5 needs 18 bytes, stored at
        ' indexes 2 to 4.
        If cant_zonas > 0 AndAlso (zoneStart = 0 OrElse zoneEnd > cant_zonas) Then Exit Sub
        If command.Length < cur_index + (zoneEnd - zoneStart + 1) * 6 Then Exit Sub
        'Ojo de que aunque lleguen zonas que no están declaradas como disponibles, las guardamos igual
        If neo.sime_info.zonesCount <> cant_zonas Then NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_EXTRA_INFO) = -1
        ' The check above marks ZM_EXTRA_INFO as -1 when the zone count changes. Preserve keeps
        ' zones outside this range. A count of 0 empties the array, and the final check then
        ' records the version straight away.
        neo.sime_info.zonesCount = cant_zonas
        ReDim Preserve neo.sime_info.zones(cant_zonas - 1)
        If cant_zonas > 0 Then
            For cont_zonas = zoneStart To zoneEnd
                'Al hacerlo asi lo dejo preparado para que sea "multiuso", para más de una zona
                With neo.sime_info.zones(cont_zonas - 1)
                    'Leo el status
                    zoneMuteChangedThisSource = False
                    zoneVolChangedThisSource = False
                    zoneRoutingChangedThisSource = False
                    '---------------------------------------------------------
                    .id = cont_zonas
                    'structStatus
                    Array.Reverse(command, cur_index, 2)
                    ' Flag bit 0 is mute, bit 4 is fault, bit 5 is emergency and bit 12 is
                    ' disarmed.
                    tZone_flags = BitConverter.ToUInt16(command, cur_index) : cur_index += 2
                    tSByte = myCSByte(command(cur_index))
                    zoneVolChangedThisSource = zoneVolChangedThisSource Or .gain <> tSByte
                    .gain = tSByte : cur_index += 1
                    'localSrcId
                    tlocalSource = command(cur_index)
                    zoneRoutingChangedThisSource = zoneRoutingChangedThisSource Or .localSrcId <> tlocalSource
                    .localSrcId = tlocalSource : cur_index += 1
                    'SimeSrcId
                    Array.Reverse(command, cur_index, 2)
                    tSimeSrcId = BitConverter.ToUInt16(command, cur_index)
                    zoneRoutingChangedThisSource = zoneRoutingChangedThisSource Or .simeSrcId <> tSimeSrcId
                    .simeSrcId = tSimeSrcId : cur_index += 2

                    zoneMuteChangedThisSource = zoneMuteChangedThisSource Or .mute <> ((tZone_flags And &H1) <> 0)
                    .mute = ((tZone_flags And &H1) <> 0)
                    zoneMuteChangedThisSource = zoneMuteChangedThisSource Or .emgActive <> ((tZone_flags And &H20) <> 0)
                    .emgActive = ((tZone_flags And &H20) <> 0)
                    zoneMuteChangedThisSource = zoneMuteChangedThisSource Or .fltActive <> ((tZone_flags And &H10) <> 0)
                    .fltActive = ((tZone_flags And &H10) <> 0)
                    zoneMuteChangedThisSource = zoneMuteChangedThisSource Or .disActive <> ((tZone_flags And &H1000) <> 0)
                    .disActive = ((tZone_flags And &H1000) <> 0)

                    ' The routing arrays, and likewise the two gain arrays, are parallel: the same
                    ' index refers to the same changed zone, in zone order.
                    If zoneRoutingChangedThisSource Then
                        'Se que es muy cabeza lo que voy a hacer... Pero no puedo recibir eventos desde el thread de comms...
                        'Así que voy a guardar todos los cambios en arrays y después los vuelco en eventos...
                        ReDim Preserve tSimeZoneRoutingZones(tSimeZoneRoutingZones.Length)
                        tSimeZoneRoutingZones(tSimeZoneRoutingZones.Length - 1) = cont_zonas
                        ReDim Preserve tSimeZoneRoutingSources(tSimeZoneRoutingSources.Length)
                        tSimeZoneRoutingSources(tSimeZoneRoutingSources.Length - 1) = tlocalSource
                        ReDim Preserve tSimeZoneRoutingSimeSources(tSimeZoneRoutingSimeSources.Length)
                        tSimeZoneRoutingSimeSources(tSimeZoneRoutingSimeSources.Length - 1) = tSimeSrcId
                    End If
                    If zoneVolChangedThisSource Then
                        ReDim Preserve tSimeZoneVolsChanged(tSimeZoneVolsChanged.Length)
                        tSimeZoneVolsChanged(tSimeZoneVolsChanged.Length - 1) = cont_zonas
                        ReDim Preserve tSimeZoneVols(tSimeZoneVols.Length)
                        tSimeZoneVols(tSimeZoneVols.Length - 1) = tSByte
                    End If

                    ' Marks this zone as up to date with the reply's template.
                    .paramVer = templateID
                End With
            Next

        End If
        ' Each event carries the device IP as text plus the parallel arrays; nothing is raised
        ' when no zone changed.
        If tSimeZoneRoutingSources.Length > 0 Then RaiseEvent evSimeZoneRoutingChanged(myIpToText(neo.ethConfig.ip), tSimeZoneRoutingZones, tSimeZoneRoutingSources, tSimeZoneRoutingSimeSources)
        If tSimeZoneVolsChanged.Length > 0 Then RaiseEvent evSimeZoneGainChanged(myIpToText(neo.ethConfig.ip), tSimeZoneVolsChanged, tSimeZoneVols)

        ' The first zone whose paramVer differs from this template is requested again with
        ' foGetZonesStatus, and the routine stops there. ZM_ZONES is recorded only once every zone
        ' matches, and after that replies with the same template are skipped.
        For cont_zonas = 1 To neo.sime_info.zonesCount
            If neo.sime_info.zones(cont_zonas - 1).paramVer <> templateID Then
                'pido todo
                foGetZonesStatus(cont_zonas)
                Exit Sub
            End If
        Next

        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_ZONES) = templateID

' Runtime errors end here without recording the version.
Err_Proc:
    End Sub
#End Region

#Region "ETX"
    ''' <summary>
    ''' Parses the ETX switch configuration. The layout is 4 bytes (template, DIP switch, link bits,
    ''' enable bits), 28 skipped bytes, five 32-byte port records and sixteen 32-byte VLAN records,
    ''' 704 bytes in all after the header, checked up front. Results go to neo.etx_comm.
    ''' </summary>
    Private Sub procesa_ETX_Comm_Config(ByRef command() As Byte)
        Dim index8 As Byte
        Dim index16 As UInt16
        Dim cont_vlans As Int32
        Dim tByte, tLinks, tEnables, templateID As Byte, tUInt16 As UInt16
        Dim cur_index As UInt16 = NEO240EN_COMMAND_HEADER_SIZE

        If cur_index + 704 > command.Length Then Exit Sub
        templateID = command(cur_index) : cur_index += 1

        'DIP SW status
        tByte = command(cur_index) : cur_index += 1

        'PortLinks
        tLinks = command(cur_index) : cur_index += 1

        'PortEnables
        tEnables = command(cur_index) : cur_index += 1
        cur_index += 28
        neo.etx_comm.dip_switch_status = tByte
        'VLAN
        'Primero Ports
        If neo.etx_comm.ports Is Nothing Then
            ' Exactly five port entries are kept; an existing five-entry array is reused and
            ' overwritten field by field.
            ReDim neo.etx_comm.ports(4)
        ElseIf neo.etx_comm.ports.Length <> 5 Then
            ReDim neo.etx_comm.ports(4)
        End If
        For index8 = 0 To 4
            index16 = 0
            ' Only the first five bytes of each 32-byte port record are read: port id, tag flags
            ' (bits 1 to 4), membership bits and a big-endian default VLAN.
            neo.etx_comm.ports(index8).port_id = command(cur_index + index16) : index16 += 1
            tByte = command(cur_index + index16) : index16 += 1
            neo.etx_comm.ports(index8).tag_insert = (tByte And BIT_1) <> 0
            neo.etx_comm.ports(index8).tag_remove = (tByte And BIT_2) <> 0
            neo.etx_comm.ports(index8).filter_enable = (tByte And BIT_3) <> 0
            neo.etx_comm.ports(index8).discard_non_pvid = (tByte And BIT_4) <> 0
            tByte = command(cur_index + index16) : index16 += 1
            Array.Reverse(command, cur_index + index16, 2)
            neo.etx_comm.ports(index8).def_vlan = BitConverter.ToUInt16(command, cur_index + index16) : index16 += 2
            ' Membership bits are 0x01 port B, 0x02 port A, 0x04 DSP, 0x08 X and 0x10 MCU; the
            ' VLAN records use the same layout.
            neo.etx_comm.ports(index8).port_A_member = (tByte And &H2) <> 0
            neo.etx_comm.ports(index8).port_B_member = (tByte And &H1) <> 0
            neo.etx_comm.ports(index8).port_X_member = (tByte And &H8) <> 0
            neo.etx_comm.ports(index8).port_MCU_member = (tByte And &H10) <> 0
            neo.etx_comm.ports(index8).port_DSP_member = (tByte And &H4) <> 0
            ' Bit n of the link and enable bytes belongs to port n; for example, links 0x05 means
            ' ports 0 and 2 are up.
            neo.etx_comm.ports(index8).link = (1 << index8 And tLinks) <> 0
            neo.etx_comm.ports(index8).enabled = (1 << index8 And tEnables) <> 0
            cur_index += 32
        Next
        'Luego las vlans
        ReDim neo.etx_comm.vlans(-1)
        ' The VLAN list is rebuilt from empty, and only records with a non-zero VLAN id are added,
        ' each keeping the table index from its record; for example, ids only in records 1 and 7
        ' give a two-entry list.
        For cont_vlans = 0 To 15
            index16 = 0
            index8 = command(cur_index + index16) : index16 += 1
            tByte = command(cur_index + index16) : index16 += 1
            Array.Reverse(command, cur_index + index16, 2)
            tUInt16 = BitConverter.ToUInt16(command, cur_index + index16) : index16 += 2
            If tUInt16 > 0 Then
                ReDim Preserve neo.etx_comm.vlans(neo.etx_comm.vlans.Length)
                With neo.etx_comm.vlans(neo.etx_comm.vlans.Length - 1)
                    .table_index = index8
                    .vlan_id = tUInt16
                    .port_A_member = (tByte And &H2) <> 0
                    .port_B_member = (tByte And &H1) <> 0
                    .port_X_member = (tByte And &H8) <> 0
                    .port_MCU_member = (tByte And &H10) <> 0
                    .port_DSP_member = (tByte And &H4) <> 0
                End With
            End If
            cur_index += 32
        Next
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ETX_COMM) = templateID
    End Sub
#End Region

    ''' <summary>
    ''' The configuration the jobs work on: the device's (neo) when Online, else the offline one.
    ''' </summary>
    Private Function foGetWorkingNeoObject() As sNEO240EN_NEO_CONFIG
        If Online Then Return neo
        Return neo_off
    End Function

    ''' <summary>
    ''' Deletes the file if present and never throws. True when the file is gone.
    ''' </summary>
    Private Shared Function TryDeleteFile(ByVal path As String) As Boolean
        Try
            If IO.File.Exists(path) Then IO.File.Delete(path)
            ' Existence is checked again rather than trusting Delete, so a path that never existed
            ' also returns True.
            Return Not IO.File.Exists(path)
        Catch
            Return False
        End Try
    End Function

End Class
