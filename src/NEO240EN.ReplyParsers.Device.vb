' Decodes reply frames from the device into the shared neo state, supervisionData and the
' per-message data-version table, with one private handler per reply type. Each handler walks a
' byte cursor that starts at the end of the fixed command header. It reads single bytes,
' zero-terminated or fixed-width ASCII, and big-endian integers and floats, which are
' byte-reversed in place before BitConverter reads them. Which optional trailing fields are read
' depends on neo.deviceInfo.etxFwVer, and only the device-info handler sets it, so that reply must
' be processed before the firmware-gated fields of the other replies mean anything. Several
' handlers record a reply's data version in NEO240EN_DATA_VERSION_IN_DLL, and two raise events
' once new data is stored.
Imports System.Math

Partial Public Class NEO240EN

#Region "Manage Received Commands"
    Private Sub procesa_Audio_Records_Info(ByRef command() As Byte)
        Dim c_ini As UInt16, dataVersion As Short, i As Byte, isEvac As Boolean, isAlert As Boolean
        Dim val_byte As Byte, size As UInt32, s1 As Long, s2 As Long
        Dim min As Byte, sec As Byte, dataBytes As ULong
        Dim secondsFromByte As Long, dataVersionWithChecksum As Byte
        Dim str(0 To 2) As String

        ' Replies under 12 bytes are ignored and no audio record is touched.
        If command.Length < 12 Then Exit Sub

        c_ini = NEO240EN_COMMAND_HEADER_SIZE

        For i = 0 To 2
            str(i) = ""
        Next

        ' Layout after the header: data version (1 byte), size (4 bytes, big-endian), then three
        ' zero-terminated ASCII strings for ID, name and description, then optional fields that
        ' depend on firmware.
        dataVersion = command(c_ini)
        c_ini += 1
        ' Array.Reverse flips the bytes inside the caller's buffer, so the same buffer parsed a
        ' second time would give a different value; this holds for every reversed field in this
        ' file.
        Array.Reverse(command, c_ini, 4)
        size = BitConverter.ToUInt32(command, c_ini)
        c_ini += 4

        'Para leer la ID
        val_byte = 0
        ' The ID scan stops only at the first zero byte; the name and description scans below also
        ' stop at their maximum lengths.
        While (command(c_ini + val_byte) <> 0)
            val_byte += 1
        End While
        str(0) = System.Text.Encoding.ASCII.GetString(command, c_ini, val_byte)
        c_ini += val_byte
        ' Steps past the terminator only when one is there; a string cut at its maximum length is
        ' followed directly by the next field.
        If command(c_ini) = 0 Then c_ini += 1

        'Para leer el nombre
        val_byte = 0
        While (command(c_ini + val_byte) <> 0)
            val_byte += 1
            If val_byte >= MAX_AUDIO_RECORD_NAME_LEN Then Exit While
        End While
        str(1) = System.Text.Encoding.ASCII.GetString(command, c_ini, val_byte)
        c_ini += val_byte
        If command(c_ini) = 0 Then c_ini += 1

        'Para leer la descripcion
        val_byte = 0
        While (command(c_ini + val_byte) <> 0)
            val_byte += 1
            If val_byte >= MAX_AUDIO_RECORD_DESC_LEN Then Exit While
        End While
        str(2) = System.Text.Encoding.ASCII.GetString(command, c_ini, val_byte)
        c_ini += val_byte
        If command(c_ini) = 0 Then c_ini += 1

        ' Minutes and seconds of playing time are read only for etxFwVer 117 and up with two bytes
        ' left; otherwise both are zero.
        If neo.deviceInfo.etxFwVer >= 117 And (c_ini + 2) <= command.Length Then
            min = command(c_ini)
            c_ini += 1
            sec = command(c_ini)
            c_ini += 1
        Else
            min = 0
            sec = 0
        End If

        ' Newer firmware sends the evacuation and alert flags and a format byte directly; bit 0 of
        ' that byte selects 48000 Hz and bit 1 marks a checksum.
        If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25 And (c_ini + 3) <= command.Length Then
            isEvac = (command(c_ini) <> 0) : c_ini += 1
            isAlert = (command(c_ini) <> 0) : c_ini += 1
            dataVersionWithChecksum = command(c_ini) : c_ini += 1
        Else
            ' Without those bytes, both flags come from the ID alone, compared after trimming and
            ' upper-casing.
            isEvac = (str(0).ToUpper().Trim() = "EM")
            isAlert = (str(0).ToUpper().Trim() = "AL")

            ' Files of 50 bytes or less are treated as 48000 Hz.
            If size <= 50 Then
                dataVersionWithChecksum = 1
            Else
                ' The rate is inferred: the bytes past the first 50 are divided by 2 and by each
                ' candidate rate, and the rate whose length is nearer the reported min:sec wins,
                ' with ties going to 48000. For example, size 480050 gives 480000 data bytes, s1 =
                ' 10 and s2 = 5; with 0:05 reported, |5-10| >= |5-5|, so bit 0 is set.
                dataBytes = size - 50

                s1 = CLng(dataBytes / 2 / 24000)
                s2 = CLng(dataBytes / 2 / 48000)

                secondsFromByte = min * 60 + sec
                ' When min and sec are both zero, s1 is never below s2, so this picks 48000 Hz;
                ' the fallback never sets bit 1, so such records report no checksum.
                If Abs(secondsFromByte - s1) >= Abs(secondsFromByte - s2) Then
                    dataVersionWithChecksum = &H1
                Else
                    dataVersionWithChecksum = &H0
                End If


            End If


        End If


        'Verifica si se conoce el ID del archivo de audio
        For i = 0 To neo.audioRecords.Length - 1
            ' Only a known record whose ID matches is updated, and only the first match; replies
            ' for unknown IDs are parsed and then dropped.
            If (str(0) = neo.audioRecords(i).id) Then
                neo.audioRecords(i).dataVer = dataVersion
                neo.audioRecords(i).name = str(1)
                neo.audioRecords(i).desc = str(2)
                neo.audioRecords(i).size = size
                neo.audioRecords(i).min = min
                neo.audioRecords(i).sec = sec
                neo.audioRecords(i).isEvacFile = isEvac
                neo.audioRecords(i).isAlertFile = isAlert
                If dataVersionWithChecksum And &H1 Then
                    neo.audioRecords(i).sampleRate = 48000
                Else
                    neo.audioRecords(i).sampleRate = 24000
                End If
                neo.audioRecords(i).hasChecksum = (dataVersionWithChecksum And &H2) <> 0
                Exit For
            End If
        Next i


    End Sub
    ''' <summary>
    ''' Device info reply (20012). After the 8-byte header: data version (1), model code (1),
    ''' flags (1: bit 0 master, bit 1 extension), outputs count (1), conductor priority (1),
    ''' installation version (4, big-endian), IP address (4), then five 16-byte ASCII fields padded
    ''' with zeros: model, serial, SO version, AP version ("V01.25.01.03": ETX firmware 1.25, front
    ''' firmware 1.03) and bootloader version. 101 bytes in all.
    ''' </summary>
    Private Sub procesa_Neo_Device_Info(ByRef command() As Byte)
        Dim udr As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        ' Taken before parsing so that a change can be reported at the end.
        Dim previousInstallation As UInt32 = neo.deviceInfo.installationVersion

        ' The check covers the whole layout, so every read below stays in range, and a shorter
        ' reply changes nothing.
        If command.Length < NEO240EN_COMMAND_HEADER_SIZE + 13 + 5 * 16 Then Exit Sub

        Dim dataVer As UInt16 = command(udr) : udr += 1
        With neo.deviceInfo
            .modelCode = command(udr) : udr += 1
            ' Master and extension share one flags byte, so the cursor moves only after both bits
            ' are read.
            .master = (command(udr) And BIT_0) <> 0
            .extension = (command(udr) And BIT_1) <> 0 : udr += 1
            .outputsCount = command(udr) : udr += 1
            .conductorPriority = command(udr) : udr += 1
            Array.Reverse(command, udr, 4)
            .installationVersion = BitConverter.ToUInt32(command, udr) : udr += 4
            ' A new four-byte array replaces the IP, so anything still holding the previous array
            ' keeps the old address.
            neo.ethConfig.ip = New Byte(3) {}
            Array.Copy(command, udr, neo.ethConfig.ip, 0, 4) : udr += 4
            .modelo = fCleanNeoModelString(System.Text.Encoding.ASCII.GetString(command, udr, 16)) : udr += 16
            .serial = fCleanNeoSerialString(System.Text.Encoding.ASCII.GetString(command, udr, 16)) : udr += 16
            .so_ver = fCleanNeoSOVerString(System.Text.Encoding.ASCII.GetString(command, udr, 16)) : udr += 16
            .ap_ver = fCleanNeoAPVerString(System.Text.Encoding.ASCII.GetString(command, udr, 16)) : udr += 16
            .bootloader_ver = fCleanNeoAPVerString(System.Text.Encoding.ASCII.GetString(command, udr, 16)) : udr += 16
            ' Both firmware numbers come from the AP version string; the etxFwVer set here decides
            ' which optional fields the other handlers read.
            .etxFwVer = getETXNumericFwVer(.ap_ver)
            .frontFwVer = getFrontNumericFwVer(.ap_ver)
        End With
        ' Recorded only after every field has been read.
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.NEO_DEVICE_INFO) = dataVer

        ' The event fires only when the installation version differs from its value before this
        ' reply.
        If previousInstallation <> neo.deviceInfo.installationVersion Then
            RaiseEvent evInstallationVersionChanged(myIpToText(neo.ethConfig.ip), neo.deviceInfo.installationVersion)
        End If
    End Sub

    ''' <summary>
    ''' Device time reply (20041), in the layout that foSetTime sends: year - 2000, month, day,
    ''' hour, minute, second, one byte each after the 8-byte header.
    ''' </summary>
    Private Sub procesa_Device_Time(ByRef command() As Byte)
        Dim udr As Integer = NEO240EN_COMMAND_HEADER_SIZE
        ' Needs the six date bytes after the header.
        If command.Length < udr + 6 Then Exit Sub
        Try
            ' A field out of range for DateTime, such as month 13, makes the constructor throw;
            ' the exception is swallowed, so the stored time and the received flag keep their
            ' previous values.
            neo_device_date_time = New DateTime(2000 + command(udr), command(udr + 1), command(udr + 2), command(udr + 3), command(udr + 4), command(udr + 5))
            neo_device_date_time_received = True
        Catch ex As ArgumentOutOfRangeException
        End Try
    End Sub

    Private Sub procesa_Amplifier_Supervision_Data(ByRef command() As Byte)
        Dim c_ini As UInt16, ch As UShort


        ' 232 covers the part that is always present: 8 header bytes, 2 amplifiers x 4 floats x 4
        ' bytes = 32, and 8 channels x 6 floats x 4 bytes = 192.
        If command.Length < 232 Then Exit Sub

        c_ini = NEO240EN_COMMAND_HEADER_SIZE

        ' Each float is big-endian on the wire and is reversed in place before
        ' BitConverter.ToSingle reads it.
        For ch = 0 To 1
            Array.Reverse(command, c_ini, 4)
            supervisionData.amp(ch).temp = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.amp(ch).readyA = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.amp(ch).readyB = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.amp(ch).overload = BitConverter.ToSingle(command, c_ini)
            c_ini += 4
        Next ch

        For ch = 0 To 7
            Array.Reverse(command, c_ini, 4)
            supervisionData.ch(ch).vSense = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.ch(ch).iSense = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.ch(ch).zSense = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.ch(ch).dspOut = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.ch(ch).ampOut = BitConverter.ToSingle(command, c_ini)
            c_ini += 4

            Array.Reverse(command, c_ini, 4)
            supervisionData.ch(ch).currGain = BitConverter.ToSingle(command, c_ini)
            c_ini += 4
        Next ch

        ' Firmware 112 and up appends per-channel means, another 8 x 6 floats (192 bytes); for
        ' older replies the means are set to zero rather than keeping earlier values.
        If neo.deviceInfo.etxFwVer >= 112 Then
            For ch = 0 To 7
                Array.Reverse(command, c_ini, 4)
                supervisionData.ch(ch).vSense_mean = BitConverter.ToSingle(command, c_ini)
                c_ini += 4

                Array.Reverse(command, c_ini, 4)
                supervisionData.ch(ch).iSense_mean = BitConverter.ToSingle(command, c_ini)
                c_ini += 4

                Array.Reverse(command, c_ini, 4)
                supervisionData.ch(ch).zSense_mean = BitConverter.ToSingle(command, c_ini)
                c_ini += 4

                Array.Reverse(command, c_ini, 4)
                supervisionData.ch(ch).dspOut_mean = BitConverter.ToSingle(command, c_ini)
                c_ini += 4

                Array.Reverse(command, c_ini, 4)
                supervisionData.ch(ch).ampOut_mean = BitConverter.ToSingle(command, c_ini)
                c_ini += 4

                Array.Reverse(command, c_ini, 4)
                supervisionData.ch(ch).currGain_mean = BitConverter.ToSingle(command, c_ini)
                c_ini += 4
            Next ch

        Else
            For ch = 0 To 7
                supervisionData.ch(ch).vSense_mean = 0 'measure vSense 
                supervisionData.ch(ch).iSense_mean = 0 'measure iSense 
                supervisionData.ch(ch).zSense_mean = 0 'measure zSense 
                supervisionData.ch(ch).dspOut_mean = 0 'measure digPot 
                supervisionData.ch(ch).ampOut_mean = 0 'measure analogGain 
                supervisionData.ch(ch).currGain_mean = 0
            Next ch
        End If

        ' Status flags (UInt16) and accuracy (float) per channel take 8 x 6 = 48 bytes; they are
        ' read only for etxFwVer 119 and up when that many bytes remain.
        If neo.deviceInfo.etxFwVer >= 119 And (c_ini + 48) <= command.Length Then
            For ch = 0 To 7
                Array.Reverse(command, c_ini, 2)
                supervisionData.ch(ch).statusFlags = BitConverter.ToUInt16(command, c_ini)
                c_ini += 2

                Array.Reverse(command, c_ini, 4)
                supervisionData.ch(ch).accuracy = BitConverter.ToSingle(command, c_ini)
                c_ini += 4
            Next ch

        Else
            For ch = 0 To 7
                supervisionData.ch(ch).statusFlags = 0
                supervisionData.ch(ch).accuracy = 0
            Next ch
        End If


        ' Raised once per reply, after every field of supervisionData has been written.
        RaiseEvent amp_supervisor_new_data()

    End Sub
    ''' <summary>
    ''' Parses the older amplifier and power configuration layout, where thresholds arrive as
    ''' big-endian floats, and zeroes the settings that only the newer layout carries.
    ''' </summary>
    Private Sub procesa_Amplifier_And_Power_Config_Old(ByRef command() As Byte)
        Dim val As Single, c_ini As UInt16, ch As UInt16, x As Byte, ver As UInt16


        c_ini = NEO240EN_COMMAND_HEADER_SIZE


        'Indica que es la misma version con este comando
        ver = command(c_ini)
        ' Recorded before any field is parsed, unlike the newer handler, which records its version
        ' only after a full parse.
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.AMPLIF_AND_PWR_CONFIG) = ver
        c_ini += 1


        'Configurar los canales del amplificador habiltados
        ReDim Preserve neo.ampSupervisionConfig.chEnable(7)
        ' Bit n of the mask byte enables channel n; for example, 0x05 enables channels 0 and 2.
        For ch = 0 To 7
            x = (1 << ch)
            If ((x And command(c_ini)) <> 0) Then
                neo.ampSupervisionConfig.chEnable(ch) = True
            Else
                neo.ampSupervisionConfig.chEnable(ch) = False
            End If
        Next ch
        c_ini += 1
        c_ini += 1 'Se salta una posicion porque no se usa

        Array.Reverse(command, c_ini, 4)
        val = BitConverter.ToSingle(command, c_ini)
        c_ini += 4
        ' Convert.ToByte rounds the float to the nearest whole number (halves to even) and throws
        ' OverflowException outside 0 to 255.
        neo.ampSupervisionConfig.gainTestTolerance = Convert.ToByte(val)

        Array.Reverse(command, c_ini, 4)
        val = BitConverter.ToSingle(command, c_ini)
        c_ini += 4
        neo.ampSupervisionConfig.tLoThreshold = Convert.ToByte(val)

        Array.Reverse(command, c_ini, 4)
        val = BitConverter.ToSingle(command, c_ini)
        c_ini += 4
        neo.ampSupervisionConfig.tHiThreshold = Convert.ToByte(val)

        ' Power supervision flags need etxFwVer 107 and three bytes left; the error flags also
        ' need 116 and three more bytes, and each error flag not read is reset to False.
        If neo.deviceInfo.etxFwVer >= 107 And (c_ini + 3) <= command.Length Then
            neo.powerConfig.main_supervision = (command(c_ini) <> 0)
            c_ini += 1
            neo.powerConfig.batt_supervision = (command(c_ini) <> 0)
            c_ini += 1
            neo.powerConfig.chg_supervision = (command(c_ini) <> 0)
            c_ini += 1

            If neo.deviceInfo.etxFwVer >= 116 And (c_ini + 3) <= command.Length Then
                neo.powerConfig.main_error = (command(c_ini) <> 0)
                c_ini += 1
                neo.powerConfig.batt_error = (command(c_ini) <> 0)
                c_ini += 1
                neo.powerConfig.chg_error = (command(c_ini) <> 0)
                c_ini += 1
            Else
                neo.powerConfig.main_error = False
                neo.powerConfig.batt_error = False
                neo.powerConfig.chg_error = False
            End If
        Else
            neo.powerConfig.main_error = False
            neo.powerConfig.batt_error = False
            neo.powerConfig.chg_error = False

            ' Without the supervision bytes, etxFwVer 9 and up counts as all three supervised, and
            ' lower versions as none.
            If neo.deviceInfo.etxFwVer >= 9 Then
                neo.powerConfig.main_supervision = True
                neo.powerConfig.batt_supervision = True
                neo.powerConfig.chg_supervision = True
            Else
                neo.powerConfig.main_supervision = False
                neo.powerConfig.batt_supervision = False
                neo.powerConfig.chg_supervision = False
            End If

        End If

        ' Nominal impedances are eight big-endian UInt16 values (16 bytes) and need etxFwVer 117;
        ' otherwise each is zero.
        If neo.deviceInfo.etxFwVer >= 117 And (c_ini + 16) <= command.Length Then
            For ch = 0 To 7
                Array.Reverse(command, c_ini, 2)
                neo.ampSupervisionConfig.zNominal(ch) = BitConverter.ToUInt16(command, c_ini)
                c_ini += 2
            Next ch

        Else
            For ch = 0 To 7
                neo.ampSupervisionConfig.zNominal(ch) = 0
            Next ch

        End If


        ' The old layout carries none of these, so they are reset to zero instead of keeping
        ' values from an earlier reply in the newer layout.
        neo.ampSupervisionConfig.minAccuracyLevel = 0
        neo.ampSupervisionConfig.minSignalLevel = 0
        neo.ampSupervisionConfig.vLoThreshold = 0
        neo.ampSupervisionConfig.vHiThreshold = 0
        neo.ampSupervisionConfig.iLoThreshold = 0
        neo.ampSupervisionConfig.iHiThreshold = 0
        neo.ampSupervisionConfig.zHWMax = 0
        neo.ampSupervisionConfig.zHWMin = 0
        neo.ampSupervisionConfig.zUpperTolerance = 0
        neo.ampSupervisionConfig.zLowerTolerance = 0
        neo.ampSupervisionConfig.tErrorThreshold = 0

    End Sub
    ''' <summary>
    ''' Parses the current layout: a fixed 45-byte block after the header (version, channel mask,
    ''' five single-byte settings, eight big-endian UInt16 thresholds, eight nominal impedances, six
    ''' power flags), then an optional error threshold, impedance-measurement mask and battery-mode
    ''' byte, each read only while bytes remain.
    ''' </summary>
    Private Sub procesa_Amplifier_And_Power_Config(ByRef command() As Byte)
        ' Any error, such as reading past a short reply, jumps to err_catch, which marks this data
        ' version as -1; fields written before the error keep their new values.
        On Error GoTo err_catch
        Dim ver As Byte
        Dim val As Single, c_ini As UInt16, ch As UInt16, x As Byte
        c_ini = NEO240EN_COMMAND_HEADER_SIZE


        'Indica que es la misma version con este comando
        ver = command(c_ini)
        c_ini += 1


        'Configurar los canales del amplificador habiltados
        Array.Resize(neo.ampSupervisionConfig.chEnable, 8)
        For ch = 0 To 7
            x = (1 << ch)
            If ((x And command(c_ini)) <> 0) Then
                neo.ampSupervisionConfig.chEnable(ch) = True
            Else
                neo.ampSupervisionConfig.chEnable(ch) = False
            End If
        Next ch
        c_ini += 1

        neo.ampSupervisionConfig.gainTestTolerance = command(c_ini)
        c_ini += 1
        neo.ampSupervisionConfig.minAccuracyLevel = command(c_ini)
        c_ini += 1
        ' minSignalLevel goes through myCSByte, unlike the plain byte settings around it.
        neo.ampSupervisionConfig.minSignalLevel = myCSByte(command(c_ini))
        c_ini += 1

        neo.ampSupervisionConfig.tLoThreshold = command(c_ini)
        c_ini += 1
        neo.ampSupervisionConfig.tHiThreshold = command(c_ini)
        c_ini += 1

        ' Each threshold is a big-endian UInt16, reversed in place before reading.
        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.vLoThreshold = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.vHiThreshold = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.iLoThreshold = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.iHiThreshold = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.zHWMin = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.zHWMax = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.zLowerTolerance = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        Array.Reverse(command, c_ini, 2)
        neo.ampSupervisionConfig.zUpperTolerance = BitConverter.ToUInt16(command, c_ini)
        c_ini += 2

        For ch = 0 To 7
            Array.Reverse(command, c_ini, 2)
            neo.ampSupervisionConfig.zNominal(ch) = BitConverter.ToUInt16(command, c_ini)
            c_ini += 2
        Next ch

        neo.powerConfig.main_supervision = (command(c_ini) <> 0)
        c_ini += 1
        neo.powerConfig.batt_supervision = (command(c_ini) <> 0)
        c_ini += 1
        neo.powerConfig.chg_supervision = (command(c_ini) <> 0)
        c_ini += 1

        neo.powerConfig.main_error = (command(c_ini) <> 0)
        c_ini += 1
        neo.powerConfig.batt_error = (command(c_ini) <> 0)
        c_ini += 1
        neo.powerConfig.chg_error = (command(c_ini) <> 0)
        c_ini += 1

        ' When this byte is absent, tErrorThreshold keeps its earlier value.
        If (c_ini + 1) <= command.Length Then
            neo.ampSupervisionConfig.tErrorThreshold = command(c_ini)
            c_ini += 1
        End If

        ' ReDim without Preserve starts all eight flags as False, and they stay that way when the
        ' mask byte is missing.
        ReDim neo.ampSupervisionConfig.lineZmeasEnable(7)
        If (c_ini + 1) <= command.Length Then
            For ch = 0 To 7
                x = (1 << ch)
                If ((x And command(c_ini)) <> 0) Then
                    neo.ampSupervisionConfig.lineZmeasEnable(ch) = True
                Else
                    neo.ampSupervisionConfig.lineZmeasEnable(ch) = False
                End If
            Next ch
            c_ini += 1

        Else
            For ch = 0 To 7
                neo.ampSupervisionConfig.lineZmeasEnable(ch) = False
            Next ch

        End If

        ' Battery mode needs etxFwVer 124 and one more byte; otherwise it is False.
        If neo.deviceInfo.etxFwVer >= 124 AndAlso (c_ini + 1) <= command.Length Then
            neo.powerConfig.batteryMode = (command(c_ini) <> 0)
            c_ini += 1

        Else
            neo.powerConfig.batteryMode = False

        End If

        ' Only a fully parsed reply records its version.
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.AMPLIF_AND_PWR_CONFIG) = ver
        Exit Sub

err_catch:
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.AMPLIF_AND_PWR_CONFIG) = -1

    End Sub
    ''' <summary>
    ''' Parses the ACSI device table: version, installed mask and found mask, then one record per
    ''' installed slot, one 12-byte record per found slot, and, for etxFwVer 118 and up, one 4-byte
    ''' next-version field per discovered device.
    ''' </summary>
    Private Sub procesa_ACSI_Devices_Response(ByRef command() As Byte)
        ' A statement that fails is skipped and parsing continues with the next one.
        On Error Resume Next

        Dim c_ini As UInt16, target() As Byte, desc As String
        Dim installedMask As Byte, foundMask As Byte, x As Byte, mask As Byte, len As Byte
        Dim cmd_ver As Short, allSameVersion As Boolean
        Dim initDeviceTable As Boolean, k As Integer, i As Integer


        allSameVersion = True
        initDeviceTable = False
        c_ini = NEO240EN_COMMAND_HEADER_SIZE
        cmd_ver = command(c_ini)
        c_ini += 1
        'leer los dispositivos instalados
        installedMask = command(c_ini)
        c_ini += 1
        'leer los dispositivos encontrados
        foundMask = command(c_ini)
        c_ini += 1


        ' The table, with every button and extension array, is rebuilt only when it is missing or
        ' not exactly 8 slots; otherwise the previous entries are reused and overwritten below.
        If neo.acsi.devices Is Nothing Then
            initDeviceTable = True
        ElseIf neo.acsi.devices.Length <> 8 Then
            initDeviceTable = True
        End If

        If initDeviceTable Then
            ReDim neo.acsi.devices(0 To 7)
            For i = 0 To 7
                ReDim neo.acsi.devices(i).mainBoard.btn(0 To 7)
                ReDim neo.acsi.devices(i).extBoard(0 To 7)

                For k = 0 To 7
                    ReDim neo.acsi.devices(i).extBoard(k).btn(0 To 7)
                Next k
            Next i
        End If


        'para capturar los dispositivos instalados y encontrados
        For i = 0 To 7
            ' Slot i matches bit i; a slot whose installed bit is clear is cleared and given
            ' address i + 1.
            mask = (1 << i)
            'si no hay un equipo instalado en esa posicion
            If (mask And installedMask) = 0 Then
                neo.acsi.devices(i).addr = i + 1
                neo.acsi.devices(i).type = 0
                neo.acsi.devices(i).installed = False
                neo.acsi.devices(i).found = False
                neo.acsi.devices(i).missing = False
                neo.acsi.devices(i).conflict = False
                neo.acsi.devices(i).devDataVersion = cmd_ver
                neo.acsi.devices(i).description = String.Empty

            ElseIf (c_ini + 7) <= command.Length Then
                'si hay equipo instalado
                neo.acsi.devices(i).installed = True
                ' An installed slot starts as missing and not found until the found records below
                ' say otherwise; it is read only if 7 bytes remain, and otherwise it keeps its
                ' earlier values, including its data version.
                neo.acsi.devices(i).found = False
                neo.acsi.devices(i).missing = True
                neo.acsi.devices(i).conflict = False
                neo.acsi.devices(i).devDataVersion = cmd_ver


                neo.acsi.devices(i).addr = i + 1
                ' Record layout: address, priority, type, three skipped bytes, a length byte, and
                ' that many ASCII description bytes.
                neo.acsi.devices(i).addr = command(c_ini) : c_ini += 1
                neo.acsi.devices(i).prio = command(c_ini) : c_ini += 1
                neo.acsi.devices(i).type = command(c_ini) : c_ini += 1
                'salta para la capacidad final
                c_ini += 3
                'para leer la descripcion del instrumento en ASCII
                len = command(c_ini) : c_ini += 1

                If len > 0 Then
                    If (c_ini + len) <= command.Length Then
                        ReDim target(len - 1)
                        Array.Copy(command, c_ini, target, 0, len) : c_ini += len
                        desc = System.Text.Encoding.ASCII.GetString(target)
                        neo.acsi.devices(i).description = desc
                    Else
                        neo.acsi.devices(i).description = String.Empty
                    End If

                Else
                    neo.acsi.devices(i).description = String.Empty
                End If

                ' The firmware version is cleared here and filled only when the slot is also found
                ' without conflict.
                neo.acsi.devices(i).fwVer = String.Empty
            End If
        Next i

        ' discovered is rebuilt from scratch on every reply and stays Nothing when nothing is
        ' found.
        neo.acsi.discovered = Nothing
        If foundMask <> 0 Then

            'leer los dispositivos encontrados, y su versión del firmware
            For i = 0 To 7
                ' Each found record is 12 bytes: address, priority, type, interface variant,
                ' update progress, one skipped byte and a 6-character ASCII firmware version.
                ' Scanning stops as soon as fewer than 12 bytes remain, even for slots whose found
                ' bit is clear.
                If (c_ini + 12) > command.Length Then Exit For
                'el primer byte i-esimo bit al 1 si hay equipo instalado
                mask = (1 << i)
                'el primer byte i-esimo bit al 1 si hay equipo encontrado
                If (mask And foundMask) = 0 Then
                    neo.acsi.devices(i).found = False
                    ' A slot that is not found counts as missing exactly when it is installed.
                    neo.acsi.devices(i).missing = neo.acsi.devices(i).installed
                Else

                    If neo.acsi.discovered Is Nothing Then
                        ReDim neo.acsi.discovered(0)
                    Else
                        ' discovered grows by one per found slot, in slot order, so an entry's
                        ' index is not its slot number.
                        ReDim Preserve neo.acsi.discovered(0 To neo.acsi.discovered.Length)
                    End If

                    x = neo.acsi.discovered.Length - 1
                    neo.acsi.discovered(x).addr = command(c_ini) : c_ini += 1
                    neo.acsi.discovered(x).prio = command(c_ini) : c_ini += 1
                    neo.acsi.discovered(x).type = command(c_ini) : c_ini += 1
                    'Se agrega la variante del interface del ACSI para verificar que el equipo esta instalado fisicamente en el canal del ACSI
                    mask = command(c_ini) : c_ini += 1

                    ' Update progress is read for etxFwVer 118 and up; the byte is stepped over in
                    ' both cases because the cursor advances after the branch.
                    If neo.deviceInfo.etxFwVer >= 118 Then
                        neo.acsi.discovered(x).fwProgress = myCSByte(command(c_ini))
                    Else
                        neo.acsi.discovered(x).fwProgress = -1
                        neo.acsi.discovered(x).fwNextVer = String.Empty
                    End If
                    c_ini += 1

                    c_ini += 1 'Se salta la capacidad del registro

                    neo.acsi.devices(i).found = True
                    neo.acsi.devices(i).missing = False
                    ' word is bit 2 of the interface variant byte.
                    neo.acsi.discovered(x).word = ((mask And 4) <> 0)

                    ' A found device whose type differs from the installed one is a conflict and
                    ' still counts as missing.
                    If neo.acsi.devices(i).installed And _
                    (neo.acsi.discovered(x).type <> neo.acsi.devices(i).type) Then
                        neo.acsi.devices(i).conflict = True
                        neo.acsi.devices(i).missing = True
                    Else
                        neo.acsi.devices(i).conflict = False
                    End If

                    ReDim target(5)
                    Array.Copy(command, c_ini, target, 0, 6)
                    neo.acsi.discovered(x).fwVer = System.Text.Encoding.ASCII.GetString(target)
                    c_ini += 6


                    ' A conflicting device's version is kept only in discovered and is not copied
                    ' to the installed slot.
                    If Not neo.acsi.devices(i).conflict Then
                        neo.acsi.devices(i).fwVer = neo.acsi.discovered(x).fwVer
                    End If

                    neo.acsi.discovered(x).devDataVersion = cmd_ver
                End If
            Next i

            'leer la version del firmware del NEo o de la Boot Application
            If neo.deviceInfo.etxFwVer >= 118 Then
                ' Four ASCII characters per discovered device form the next version, so "0207"
                ' becomes "v02.07"; any zero byte, or a field past the end, gives an empty string.
                ReDim target(3)
                For i = 0 To neo.acsi.discovered.Length - 1
                    If (c_ini + 4) > command.Length Then
                        neo.acsi.discovered(i).fwNextVer = String.Empty
                    Else
                        Array.Copy(command, c_ini, target, 0, 4) : c_ini += 4
                        desc = System.Text.Encoding.ASCII.GetString(target)

                        If desc.Length = 4 And target(0) <> 0 And target(1) <> 0 And target(2) <> 0 And target(3) <> 0 Then
                            neo.acsi.discovered(i).fwNextVer = "v" + desc(0) + desc(1) + "." + desc(2) + desc(3)
                        Else
                            neo.acsi.discovered(i).fwNextVer = String.Empty
                        End If
                    End If
                Next i

            Else

                For i = 0 To neo.acsi.discovered.Length - 1
                    neo.acsi.discovered(i).fwNextVer = String.Empty
                Next i

            End If
        End If


        'Se verifica si todos los datos son de la misma version de comando en este comando
        allSameVersion = True
        ' The ACSI version is recorded only when every slot and every discovered entry carries
        ' this reply's version, which is not the case when an installed slot was left unread
        ' above.
        If neo.acsi.devices IsNot Nothing Then
            For Each dev As sNEO240EN_ACSI_DEVICES_TABLE_INFO In neo.acsi.devices
                If dev.devDataVersion <> cmd_ver Then
                    allSameVersion = False
                End If
            Next dev
        End If
        If neo.acsi.discovered IsNot Nothing Then
            For Each dev As sNEO240EN_ACSI_DISCOVERED_INFO In neo.acsi.discovered
                If dev.devDataVersion <> cmd_ver Then
                    allSameVersion = False
                End If
            Next dev
        End If
        If allSameVersion Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_DEVICES) = cmd_ver
        End If


    End Sub

#End Region

End Class
