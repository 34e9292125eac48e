' Decodes meter replies from the device, and one DSP channel-configuration entry, into the
' object's state. The procesa_Vumetros_* methods write into the shared vumetros structure and into
' the zone and source levels under neo. procesa_Adau_Channel_Config fills neo.adau and the
' per-channel data-version table. Multi-byte values arrive big-endian: each is flipped in place
' with Array.Reverse before BitConverter reads it, so the caller's buffer is changed and must not
' be parsed a second time. Optional trailing sections are read only when both the reported
' firmware version and the remaining length allow it; otherwise their fields get fixed defaults.
Option Explicit On
Imports System.Timers
Imports System.Runtime.Serialization.Formatters.Binary
Imports MELDAREL.Utiles
Imports System.IO.Ports
Imports MELDAREL.NeoNET

Partial Public Class NEO240EN
    ''' <summary>
    ''' Latest meter readings shared by every procesa_Vumetros_* method, each refreshing only its
    ''' own part; it is not cleared between replies, so fields a reply does not cover keep older
    ''' values.
    ''' </summary>
    Private vumetros As sNEO240EN_VUMETERS

    ''' <summary>
    ''' Parses the full meter snapshot by walking idx forward through fixed-width fields. The fixed
    ''' part after the header is 96 + 96 + 4 + 192 + 32 + 32 = 452 bytes, followed by optional
    ''' sections gated by firmware version. With On Error Resume Next, a read past the end is
    ''' skipped and leaves that field at its previous value, but idx still advances.
    ''' </summary>
    Private Sub procesa_Vumetros_Full(ByRef command As Byte())
        'BUFFER Vumetros ->  38 inA (8x3) + 8 sense(8x3) + 1 toneDetMem + 8 outA (8x5) + no se + 8AD_adau + 8AC_uC + 2DC
        '229 bytes
        On Error Resume Next
        Dim actFlagTemp As Single
        Dim channel_lookup As Byte
        ' idx moves by exactly the width of each field read, so the order of the blocks below must
        ' match the device's layout byte for byte.
        Dim idx As Int16 = NEO240EN_COMMAND_HEADER_SIZE

        ' Inputs: 8 channels of 3 floats (peakA, rmsA, peakB) each, 96 bytes in all.
        For channel_lookup = 0 To 7
            ' Reversing the 4 bytes turns the big-endian wire order into the order BitConverter
            ' reads on a little-endian host; the swap happens inside command itself.
            Array.Reverse(command, idx, 4)
            Me.vumetros.inCh(channel_lookup).peakA = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.inCh(channel_lookup).rmsA = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.inCh(channel_lookup).peakB = BitConverter.ToSingle(command, idx)
            idx = idx + 4
        Next

        ' Sense readings: 8 channels of voltage, current and impedance floats, another 96 bytes.
        For channel_lookup = 0 To 7
            Array.Reverse(command, idx, 4)
            Me.vumetros.sense(channel_lookup).readV = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.sense(channel_lookup).readI = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.sense(channel_lookup).readZ = BitConverter.ToSingle(command, idx)
            idx = idx + 4
        Next

        ' A single float for the tone detector, 4 bytes, sits between the sense and output blocks.
        Array.Reverse(command, idx, 4)
        Me.vumetros.toneDet = BitConverter.ToSingle(command, idx)
        idx = idx + 4

        ' Outputs: 8 channels of 6 floats each (192 bytes); the third float is an activity value
        ' that is turned into a Boolean.
        For channel_lookup = 0 To 7
            Array.Reverse(command, idx, 4)
            Me.vumetros.outCh(channel_lookup).peakA = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.outCh(channel_lookup).rmsA = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            actFlagTemp = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            ' Strictly positive means active: 0.01 gives True, while 0 or any negative value gives
            ' False.
            If actFlagTemp > 0 Then
                Me.vumetros.outCh(channel_lookup).actFlag = True
            Else
                Me.vumetros.outCh(channel_lookup).actFlag = False
            End If
            Array.Reverse(command, idx, 4)
            Me.vumetros.outCh(channel_lookup).actRatio = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.outCh(channel_lookup).rmsB = BitConverter.ToSingle(command, idx)
            idx = idx + 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.outCh(channel_lookup).rmsBfilter = BitConverter.ToSingle(command, idx)
            idx = idx + 4
        Next

        ' Two 8-float ADC blocks of 32 bytes each; after them idx is the header size plus 452,
        ' where the optional sections begin.
        For channel_lookup = 0 To 7
            Array.Reverse(command, idx, 4)
            Me.vumetros.adc_adau(channel_lookup) = BitConverter.ToSingle(command, idx)
            idx = idx + 4
        Next

        For channel_lookup = 0 To 7
            Array.Reverse(command, idx, 4)
            Me.vumetros.adc_uC(channel_lookup) = BitConverter.ToSingle(command, idx)
            idx = idx + 4
        Next
        'VOLTAJES
        If Me.neo.deviceInfo.etxFwVer >= 106 And idx + 2 <= command.Length Then
            Me.vumetros.dc_on(0) = CBool(command(idx)) : idx += 1
            Me.vumetros.dc_on(1) = CBool(command(idx)) : idx += 1
        End If
        ' Two battery voltage floats need 8 bytes. When either the firmware check or the length
        ' check fails, the Else branch derives them from ADC samples instead.
        If Me.neo.deviceInfo.etxFwVer >= 112 And (idx + 8) <= command.Length Then
            Array.Reverse(command, idx, 4)
            Me.vumetros.vBat(0) = BitConverter.ToSingle(command, idx)
            idx += 4
            Array.Reverse(command, idx, 4)
            Me.vumetros.vBat(1) = BitConverter.ToSingle(command, idx)
            idx += 4
            ' Firmware below 124 sends the two voltages in the opposite order, so they are swapped
            ' to keep index 0 and index 1 consistent across versions.
            If Me.neo.deviceInfo.etxFwVer < 124 Then
                Dim temp As Single
                temp = Me.vumetros.vBat(1)
                Me.vumetros.vBat(1) = Me.vumetros.vBat(0)
                Me.vumetros.vBat(0) = temp
            End If
            ' Readings outside 1 to 100 are reported as 0. For example, 0.5 becomes 0 and 24.0 is
            ' kept.
            If (Me.vumetros.vBat(0) < 1 Or Me.vumetros.vBat(0) > 100) Then Me.vumetros.vBat(0) = 0
            If (Me.vumetros.vBat(1) < 1 Or Me.vumetros.vBat(1) > 100) Then Me.vumetros.vBat(1) = 0
        Else
            'acomoda porque en los primeras versiones el firmware trabaja en mV y la dll en Voltios
            Me.vumetros.vBat(0) = Me.vumetros.adc_adau(3) * 33.3
            Me.vumetros.vBat(1) = Me.vumetros.adc_adau(7) * 33.3
        End If

        'AC
        If Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_20 And (idx + (2 * 9)) <= command.Length Then
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_V(0) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_V(1) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_I(0) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_I(1) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_P(0) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_P(1) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_F(0) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_F(1) = BitConverter.ToUInt16(command, idx)
            idx += 2
            Array.Reverse(command, idx, 2)
            Me.vumetros.ac_mode = BitConverter.ToUInt16(command, idx)
            idx += 2
        Else
            ' Without the AC section every AC field is zeroed, so stale values from an earlier,
            ' longer reply do not survive.
            Me.vumetros.ac_mode = 0
            Me.vumetros.ac_F(0) = 0
            Me.vumetros.ac_V(0) = 0
            Me.vumetros.ac_I(0) = 0
            Me.vumetros.ac_P(0) = 0
            Me.vumetros.ac_F(1) = 0
            Me.vumetros.ac_V(1) = 0
            Me.vumetros.ac_I(1) = 0
            Me.vumetros.ac_P(1) = 0
        End If
        'VUMETROS SLOW
        If (Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25) And (idx + (16 * 4)) <= command.Length Then
            For channel_lookup = 0 To 7
                Array.Reverse(command, idx, 4)
                ' Unlike actFlag, any nonzero value counts here, so -1.0 gives actFlagSlow True
                ' even though the same value would make actFlag False.
                Me.vumetros.outCh(channel_lookup).actFlagSlow = IIf(BitConverter.ToSingle(command, idx) = 0, False, True)
                idx += 4
                Array.Reverse(command, idx, 4)
                Me.vumetros.outCh(channel_lookup).actRatioSlow = BitConverter.ToSingle(command, idx)
                idx += 4
            Next
        Else
            For channel_lookup = 0 To 7
                Me.vumetros.outCh(channel_lookup).actFlagSlow = False
                Me.vumetros.outCh(channel_lookup).actRatioSlow = 0
            Next
        End If

    End Sub
    ''' <summary>
    ''' Parses a single-channel meter reply. All 4-byte words from offset 10 onward are reversed
    ''' first, then a bank byte and a channel byte select which input or output entry is
    ''' overwritten. There is no error handler, so an exception propagates to the caller.
    ''' </summary>
    Private Sub procesa_Vumetros_Canal(ByRef command As Byte())
        '15 01 00 B9136E19806F7CAE 33AC39A3F6BC4FA4 F14EC29D4194D154
        Dim meterBank As Byte
        Dim channel As Byte
        Dim idx As Int16
        Dim flagInvert4Bytes As Int16
        Dim flagActividad As Integer

        '////////////////////////////////////////////////
        flagInvert4Bytes = 10
        '////////////////////////////////////////////////

        idx = flagInvert4Bytes
        ' Shorter buffers are ignored; a buffer of exactly 10 bytes passes this check, but the
        ' reversal loop then does nothing.
        If command.Length < flagInvert4Bytes Then Exit Sub
        ' The reversal grid starts at the fixed offset 10, in 4-byte steps; a trailing remainder
        ' shorter than 4 bytes stays unreversed. The float reads below line up with this grid only
        ' if the header size plus the two selector bytes lands on a word boundary of it.
        For idx = flagInvert4Bytes To command.Length - 4 Step 4 'se invierten todos los bytes que sean de 4 en delante
            Array.Reverse(command, idx, 4)
        Next
        '/////////////////////////////////
        idx = NEO240EN_COMMAND_HEADER_SIZE
        ' The selector bytes are single bytes and are never reversed. meterBank 1 means inputs;
        ' any other value is treated as outputs.
        meterBank = command(idx) : idx += 1
        channel = command(idx) : idx += 1
        '/////////////////////////////////
        If meterBank = 1 Then
            ' An out-of-range channel or a short payload (12 bytes for inputs) exits without
            ' changes to vumetros, though the buffer has already been reversed.
            If channel >= Me.vumetros.inCh.Length Or (idx + 12) > command.Length Then Exit Sub
            Me.vumetros.inCh(channel).peakA = BitConverter.ToSingle(command, idx) : idx += 4
            Me.vumetros.inCh(channel).rmsA = BitConverter.ToSingle(command, idx) : idx += 4
            Me.vumetros.inCh(channel).peakB = BitConverter.ToSingle(command, idx) : idx += 4
        Else
            ' Outputs need 24 bytes: six floats, matching the layout of one output channel in the
            ' full snapshot.
            If channel >= Me.vumetros.outCh.Length Or (idx + 24) > command.Length Then Exit Sub
            Me.vumetros.outCh(channel).peakA = BitConverter.ToSingle(command, idx) : idx += 4
            Me.vumetros.outCh(channel).rmsA = BitConverter.ToSingle(command, idx) : idx += 4
            ' Assigning the Single to an Integer rounds to nearest with ties to even, so 0.4 gives
            ' 0 (inactive) and 0.6 gives 1. This differs from the full snapshot, where 0.4 counts
            ' as active. A value outside the Integer range throws.
            flagActividad = BitConverter.ToSingle(command, idx) : idx += 4
            If flagActividad > 0 Then
                Me.vumetros.outCh(channel).actFlag = True
            Else
                Me.vumetros.outCh(channel).actFlag = False
            End If
            Me.vumetros.outCh(channel).actRatio = BitConverter.ToSingle(command, idx) : idx += 4
            Me.vumetros.outCh(channel).rmsB = BitConverter.ToSingle(command, idx) : idx += 4
            Me.vumetros.outCh(channel).rmsBfilter = BitConverter.ToSingle(command, idx) : idx += 4
        End If

    End Sub

    ''' <summary>
    ''' Parses one sense channel: a channel byte followed by three floats for voltage, current and
    ''' impedance, with the 4-byte swap applied from offset 9 onward.
    ''' </summary>
    Private Sub procesa_Vumetros_Sense(ByRef command As Byte())

        '15 09 00 4DA2D081806F7CAE 34F48EF381000000 00000000B58BF8A0 3C8B6E0F00000000
        '0000000000FB42BC808D9830F6

        Dim channel_lookup As Byte
        Dim idx As Int16
        Dim flagInvert4Bytes As Int16
        '////////////////////////////////////////////////
        flagInvert4Bytes = 9       'Este flag tiene que ser a partir del inicio de datos del SENSE
        '////////////////////////////////////////////////

        idx = flagInvert4Bytes
        ' At least 21 bytes are required, which covers the swap start plus the 12 bytes of the
        ' three floats.
        If command.Length < flagInvert4Bytes + 12 Then Exit Sub
        ' Reversal starts at 9, one byte after where the channel byte is read, so the floats read
        ' after that byte fall on the reversed grid only when the header size is 8.
        For idx = flagInvert4Bytes To command.Length - 4 Step 4 'se invierten todos los bytes que sean de 4 en delante
            Array.Reverse(command, idx, 4)
        Next
        idx = NEO240EN_COMMAND_HEADER_SIZE

        channel_lookup = command(idx) : idx += 1
        ' A channel index beyond the sense array is ignored, and nothing is written.
        If channel_lookup >= Me.vumetros.sense.Length Then Exit Sub

        Me.vumetros.sense(channel_lookup).readV = BitConverter.ToSingle(command, idx) : idx += 4
        Me.vumetros.sense(channel_lookup).readI = BitConverter.ToSingle(command, idx) : idx += 4
        Me.vumetros.sense(channel_lookup).readZ = BitConverter.ToSingle(command, idx) : idx += 4

    End Sub
    ''' <summary>
    ''' Refreshes only the two ADC sample arrays, 8 floats each, from a reply whose payload starts
    ''' right after the header.
    ''' </summary>
    Private Sub procesa_Vumetros_ADC(ByRef command As Byte())
        '/////////////////////////////////////////////////////////////////////////////////////////////////
        ' BUFFER
        '   <byteBUFFER> xx <byteBUFFER>*8 = muestras ADC Front End
        '   <byteBUFFER> xx <byteBUFFER>*8 = muestras ADC uC C0-C7
        '////////////////////////////////////////////////////////////////////////////////////////////////
        Dim flagInvert4Bytes As Int16
        Dim i As Byte
        Dim idx As Int16

        flagInvert4Bytes = NEO240EN_COMMAND_HEADER_SIZE
        ' The reply needs the header plus 64 bytes (16 floats); a shorter buffer is ignored before
        ' anything is reversed.
        If command.Length < flagInvert4Bytes + (16 * 4) Then Exit Sub
        ' Here the reversal grid starts exactly at the header size, so every read below is aligned
        ' with it.
        For idx = flagInvert4Bytes To command.Length - 4 Step 4 'se invierten todos los bytes que sean de 4 en delante
            Array.Reverse(command, idx, 4)
        Next

        idx = NEO240EN_COMMAND_HEADER_SIZE

        ' The front-end samples come first and the microcontroller samples second, the same order
        ' as in the full snapshot.
        For i = 0 To 7
            Me.vumetros.adc_adau(i) = BitConverter.ToSingle(command, idx) : idx += 4
        Next
        For i = 0 To 7
            Me.vumetros.adc_uC(i) = BitConverter.ToSingle(command, idx) : idx += 4
        Next
    End Sub
    ''' <summary>
    ''' Parses level bars for sources and then outputs. Each list is a big-endian UInt16 count
    ''' followed by that many one-byte levels converted with myCSByte. In normal mode the levels go
    ''' straight to neo.zm; when ConnectedFromSime, output levels are folded into per-zone maxima
    ''' instead.
    ''' </summary>
    Private Sub procesa_Vumetros_ZM(ByRef command As Byte())
        '/////////////////////////////////////////////////////////////////////////////////////////////////
        ' BUFFER
        '   <byte> xx <word size> <byte destination> = zone/output number x zone/output bar graph [data size in bytes]
        '////////////////////////////////////////////////////////////////////////////////////////////////
        Dim i As UInt16
        Dim idx As Int16
        Dim size As UInt16
        Dim vum As SByte
        Dim sime_zone_id As UInt16
        Dim sime_zone_idx As Integer

        idx = NEO240EN_COMMAND_HEADER_SIZE

        ' Four bytes are required up front, which is enough for the first count plus a little
        ' data; the later counts are checked on their own.
        If (idx + 4) > command.Length Then Exit Sub

        Array.Reverse(command, idx, 2)
        size = BitConverter.ToUInt16(command, idx) : idx += 2

        ' A count that runs past the end aborts the whole parse, so output levels are left
        ' untouched as well.
        If (idx + size) > command.Length Then Exit Sub

        For i = 1 To size
            vum = myCSByte(command(idx)) : idx += 1

            ' Levels beyond the number of known sources are consumed but dropped, which keeps idx
            ' correct for the output list that follows.
            If (i <= Me.neo.zm.sources.Length) Then
                Me.neo.zm.sources(i - 1).vum = vum
            End If
        Next
        '************************************************
        If (idx + 2) > command.Length Then Exit Sub
        ' Second count, for outputs; a count of 0 makes the loop below do nothing.
        Array.Reverse(command, idx, 2)
        size = BitConverter.ToUInt16(command, idx) : idx += 2

        ' Every zone is reset to -100 before the outputs are folded in, so a zone with no mapped
        ' output shows -100. The reset happens before the length check, so a truncated list leaves
        ' all zones at -100.
        If Me.ConnectedFromSime Then
            For sime_zone_idx = 0 To Me.neo.sime_info.zonesCount - 1
                Me.neo.sime_info.zones(sime_zone_idx).vum = -100
            Next
        End If

        If (idx + size) > command.Length Then Exit Sub

        For i = 1 To size
            vum = myCSByte(command(idx)) : idx += 1
            If Not Me.ConnectedFromSime Then
                If (i <= Me.neo.zm.outputs.Length) Then
                    Me.neo.zm.outputs(i - 1).vum = vum
                End If
            ElseIf Not Me.neo.sime_info.outputs Is Nothing AndAlso (i <= Me.neo.sime_info.outputs.Length) Then
                sime_zone_id = Me.neo.sime_info.outputs(i - 1).zoneId
                ' zoneId is 1-based; 0 and values above zonesCount are ignored.
                If sime_zone_id > 0 And sime_zone_id <= Me.neo.sime_info.zonesCount Then
                    ' Keeps the loudest output per zone. For example, outputs at -20 and -8 mapped
                    ' to the same zone leave that zone at -8, whatever order they arrive in.
                    If Me.neo.sime_info.zones(sime_zone_id - 1).vum <= vum Then
                        Me.neo.sime_info.zones(sime_zone_id - 1).vum = vum
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Parses one input or output DSP channel entry starting at ptr. Because ptr is ByRef, the
    ''' caller's position advances by exactly the bytes consumed, so consecutive entries can be read
    ''' in sequence. An early exit leaves ptr just past the direction and channel bytes.
    ''' </summary>
    Private Sub procesa_Adau_Channel_Config(ByRef command As Byte(), ByRef ptr As Int16)
        '////////////////////////////////////////////////////////////
        ' BUFFER_ENTRY
        '   <byte fader (1-in; 2-out)> xx <byte canal-DAC> xxi xxd xxi xxd ... 18
        '   <VOL 2 bytes> <VOL 2 bytes> <byte eq_enable><EQ_BAR>x7 <AVC>, 4xf (clip)
        '   <output> <CL> xx <vol_char>(xx) <byte eq_enable> xxEQ 13-byte x8 bytes <LOUDNESS> 18-byte <LIMITER> 10-byte <HPF> 12-byte <TONE_GEN> 6 byte <TONE_MIX> 3-byte, <CLIP> 8-byte
        '////////////////////////////////////////////////////////////
        Dim direction As Byte
        Dim channel As Byte
        Dim i As Byte


        ' The direction byte is 1 for input and 2 for output; any other value reads nothing more
        ' than these two bytes.
        direction = command(ptr) : ptr += 1
        channel = command(ptr) : ptr += 1
        If direction = 1 Then 'input
            ' 123 bytes are required: version 1, mute 1, gain 4, volume 1, EQ enable 1, seven EQ
            ' bands of 14 bytes (98), AVC 9 and clip 8.
            If channel >= Me.neo.adau.inProc.Length Or channel >= NEO240EN_DATA_VERSION_IN_DLL.Length Or (ptr + 123) > command.Length Then Exit Sub
            '/////////////////////////
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ADAU_INPUT_CH_1 + channel) = command(ptr) : ptr += 1
            '/////////////////////////
            Me.neo.adau.inProc(channel).mute = BitConverter.ToBoolean(command, ptr) : ptr += 1
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.inProc(channel).linGain = BitConverter.ToSingle(command, ptr) : ptr += 4
            Me.neo.adau.inProc(channel).vol = myCSByte(command(ptr)) : ptr += 1
            Me.neo.adau.inProc(channel).eq_enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
            ' Each EQ band takes 14 bytes: enable 1, type 1, frequency 4, gain 2, boost 2, Q or
            ' slope 4.
            For i = 0 To 6
                Me.neo.adau.inProc(channel).eq_bar(i).enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
                Me.neo.adau.inProc(channel).eq_bar(i).type = command(ptr) : ptr += 1
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.inProc(channel).eq_bar(i).freq = BitConverter.ToUInt32(command, ptr) : ptr += 4
                Array.Reverse(command, ptr, 2)
                Me.neo.adau.inProc(channel).eq_bar(i).gain = BitConverter.ToInt16(command, ptr) : ptr += 2
                Array.Reverse(command, ptr, 2)
                Me.neo.adau.inProc(channel).eq_bar(i).boost = BitConverter.ToInt16(command, ptr) : ptr += 2
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.inProc(channel).eq_bar(i).Q_Slope = BitConverter.ToSingle(command, ptr) : ptr += 4
            Next
            ' Firmware before 1.20 supplies real AVC parameters.
            If Me.neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then
                Me.neo.adau.inProc(channel).avc.enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.inProc(channel).avc.decayRate = BitConverter.ToSingle(command, ptr) : ptr += 4
                Me.neo.adau.inProc(channel).avc.maxAtt = command(ptr) : ptr += 1
                Me.neo.adau.inProc(channel).avc.maxGain = command(ptr) : ptr += 1
                Me.neo.adau.inProc(channel).avc.outputLvl = myCSByte(command(ptr)) : ptr += 1
                Me.neo.adau.inProc(channel).avc.freezeLvl = myCSByte(command(ptr)) : ptr += 1
            Else
                ' Newer firmware keeps the same 9-byte AVC slot but only enable is used. The other
                ' fields are zeroed and their bytes skipped, so the clip values that follow stay
                ' at the same offset on every version.
                Me.neo.adau.inProc(channel).avc.enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.inProc(channel).avc.decayRate = 0 : ptr += 4
                Me.neo.adau.inProc(channel).avc.maxAtt = 0 : ptr += 1
                Me.neo.adau.inProc(channel).avc.maxGain = 0 : ptr += 1
                Me.neo.adau.inProc(channel).avc.outputLvl = 0 : ptr += 1
                Me.neo.adau.inProc(channel).avc.freezeLvl = 0 : ptr += 1
            End If
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.inProc(channel).hardClip.hi = BitConverter.ToSingle(command, ptr) : ptr += 4
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.inProc(channel).hardClip.low = BitConverter.ToSingle(command, ptr) : ptr += 4
        ElseIf direction = 2 Then 'output
            ' 163 bytes are required: 102 through the EQ, then loudness 21, limiter 9, filter 14,
            ' tone generator 5, tone mix 3, clip 8 and noise mute 1.
            If channel >= Me.neo.adau.outProc.Length Or (channel + 8) >= NEO240EN_DATA_VERSION_IN_DLL.Length Or (ptr + 163) > command.Length Then Exit Sub
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ADAU_OUTPUT_CH_1 + channel) = command(ptr) : ptr += 1
            '/////////////////////////
            Me.neo.adau.outProc(channel).mute = BitConverter.ToBoolean(command, ptr) : ptr += 1
            Me.neo.adau.outProc(channel).vol = myCSByte(command(ptr)) : ptr += 1
            Me.neo.adau.outProc(channel).eq_enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
            For i = 0 To 6
                Me.neo.adau.outProc(channel).eq_bar(i).enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
                Me.neo.adau.outProc(channel).eq_bar(i).type = command(ptr) : ptr += 1
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.outProc(channel).eq_bar(i).freq = BitConverter.ToUInt32(command, ptr) : ptr += 4
                Array.Reverse(command, ptr, 2)
                Me.neo.adau.outProc(channel).eq_bar(i).gain = BitConverter.ToInt16(command, ptr) : ptr += 2
                Array.Reverse(command, ptr, 2)
                Me.neo.adau.outProc(channel).eq_bar(i).boost = BitConverter.ToInt16(command, ptr) : ptr += 2
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.outProc(channel).eq_bar(i).Q_Slope = BitConverter.ToSingle(command, ptr) : ptr += 4
            Next
            ' Loudness takes 21 bytes: enable, three dB floats and two UInt32 frequencies.
            Me.neo.adau.outProc(channel).loudness.enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).loudness.mainLevel_dB = BitConverter.ToSingle(command, ptr) : ptr += 4
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).loudness.loBoost_dB = BitConverter.ToSingle(command, ptr) : ptr += 4
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).loudness.hiBoost_dB = BitConverter.ToSingle(command, ptr) : ptr += 4
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).loudness.loFreq = BitConverter.ToUInt32(command, ptr) : ptr += 4
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).loudness.hiFreq = BitConverter.ToUInt32(command, ptr) : ptr += 4

            Me.neo.adau.outProc(channel).limiter.enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
            Array.Reverse(command, ptr, 2)
            Me.neo.adau.outProc(channel).limiter.rms_tc = BitConverter.ToInt16(command, ptr) : ptr += 2
            Array.Reverse(command, ptr, 2)
            Me.neo.adau.outProc(channel).limiter.decay = BitConverter.ToInt16(command, ptr) : ptr += 2
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).limiter.threshold = BitConverter.ToSingle(command, ptr) : ptr += 4

            Me.neo.adau.outProc(channel).filter.enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
            Me.neo.adau.outProc(channel).filter.type = command(ptr) : ptr += 1
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).filter.freq = BitConverter.ToUInt32(command, ptr) : ptr += 4
            Array.Reverse(command, ptr, 2)
            Me.neo.adau.outProc(channel).filter.gain = BitConverter.ToInt16(command, ptr) : ptr += 2
            Array.Reverse(command, ptr, 2)
            Me.neo.adau.outProc(channel).filter.boost = BitConverter.ToInt16(command, ptr) : ptr += 2
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).filter.Q_Slope = BitConverter.ToSingle(command, ptr) : ptr += 4

            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).toneGen.tone = BitConverter.ToSingle(command, ptr) : ptr += 4
            Me.neo.adau.outProc(channel).toneGen.enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
            Me.neo.adau.outProc(channel).toneMix.tone_signal_dB = myCSByte(command(ptr)) : ptr += 1
            Me.neo.adau.outProc(channel).toneMix.audio_signal_dB = myCSByte(command(ptr)) : ptr += 1
            Me.neo.adau.outProc(channel).toneMix.noise_signal_dB = myCSByte(command(ptr)) : ptr += 1

            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).hardClip.hi = BitConverter.ToSingle(command, ptr) : ptr += 4
            Array.Reverse(command, ptr, 4)
            Me.neo.adau.outProc(channel).hardClip.low = BitConverter.ToSingle(command, ptr) : ptr += 4
            Me.neo.adau.outProc(channel).noiseMute = BitConverter.ToBoolean(command, ptr) : ptr += 1
            ' The linear output gain is present only from firmware 104 on and when 4 more bytes
            ' exist; otherwise it defaults to 1, unity.
            If ptr + 4 <= command.Length And Me.neo.deviceInfo.etxFwVer >= 104 Then
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.outProc(channel).linearGainOut = BitConverter.ToSingle(command, ptr) : ptr += 4
            Else
                Me.neo.adau.outProc(channel).linearGainOut = 1
            End If
            ' The slow limiter needs 9 bytes (enable 1, two Int16 values, threshold float) and
            ' firmware 1.25 or later.
            If ptr + 9 <= command.Length And Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25 Then
                Me.neo.adau.outProc(channel).slowLimiter.enable = BitConverter.ToBoolean(command, ptr) : ptr += 1
                Array.Reverse(command, ptr, 2)
                Me.neo.adau.outProc(channel).slowLimiter.rms_tc = BitConverter.ToInt16(command, ptr) : ptr += 2
                Array.Reverse(command, ptr, 2)
                Me.neo.adau.outProc(channel).slowLimiter.decay = BitConverter.ToInt16(command, ptr) : ptr += 2
                Array.Reverse(command, ptr, 4)
                Me.neo.adau.outProc(channel).slowLimiter.threshold = BitConverter.ToSingle(command, ptr) : ptr += 4
            Else
                ' Without slow-limiter data it mirrors the fast limiter parsed just above, so that
                ' block must stay ahead of this one.
                Me.neo.adau.outProc(channel).slowLimiter.enable = Me.neo.adau.outProc(channel).limiter.enable
                Me.neo.adau.outProc(channel).slowLimiter.rms_tc = Me.neo.adau.outProc(channel).limiter.rms_tc
                Me.neo.adau.outProc(channel).slowLimiter.decay = Me.neo.adau.outProc(channel).limiter.decay
                Me.neo.adau.outProc(channel).slowLimiter.threshold = Me.neo.adau.outProc(channel).limiter.threshold
            End If
        End If
    End Sub

End Class
