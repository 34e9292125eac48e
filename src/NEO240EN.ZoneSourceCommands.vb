' Zone and source commands for the NEO240EN device class: routing, volume and mute for zones and
' for input sources. Each method checks its arguments against the configuration returned by
' foGetWorkingNeoObject. When not Online it edits the offline model neo_off directly. Otherwise it
' builds a big-endian payload, wraps it with convert_Command_To_NEO240EN_Protocol and queues it
' with add_Set_Command_NEO240EN. Results are Collections from NEO_EXIT, and callers read their
' "state" entry, as the multi-zone methods do when they chain calls. The public multi-route method
' splits large lists into calls to its private overload, and the private batch volume method falls
' back to per-zone calls on older firmware.
Imports System.Buffer
Imports System.Runtime.InteropServices
Imports System.Threading.Thread

Imports NAudio.Wave

Imports NeoCtrlLib.LerDadosInt
Imports NeoCtrlLib.MELDAREL_Socket

Imports MELDAREL.Script
Imports SIME_NEO_CTRL_LIB
Imports System.Text


Partial Public Class NEO240EN


#Region "Size constant declarations"

#End Region

#Region "Device general methods"

#End Region

#Region "Zone manager methods"

    ''' <summary>
    ''' Sets the gain of several zones with one command, or with one call per zone on older firmware
    ''' or when offline. Every entry is validated before anything is sent, so one bad entry rejects
    ''' the whole batch.
    ''' </summary>
    Private Function foSetZoneVolume(ByVal zoneIds As UShort(), ByVal zoneGains As SByte(), ByVal waitDataOnDate As Boolean, ByVal dummyParam As Boolean) As Collection
        ' With On Error Resume Next, a runtime error in any statement, such as an index outside
        ' the zone table, skips to the next statement instead of raising to the caller.
        On Error Resume Next
        Dim data As Byte()
        Dim zoneGain As Integer
        Dim anyError As Boolean
        Dim gain As SByte
        Dim j As UShort
        Dim command As Byte()
        Dim workingNeo As sNEO240EN_NEO_CONFIG
        Dim outputGain As Integer
        Dim pos As UShort
        Dim i As UShort
        Dim count As UShort
        Dim zoneId As UShort
        Dim output As sT_OUTPUT_STATUS
        ' Static, so the value survives between calls. It is only advanced in the branch for
        ' firmware below 123, where it cycles 2, 3 … 255, 1, 2 …, because it is incremented before
        ' its first use.
        Static sequence As Byte = 1

        If zoneIds Is Nothing Or zoneGains Is Nothing Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If
        If zoneIds.Length = 0 Or Not zoneIds.Length = zoneGains.Length Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If

        workingNeo = foGetWorkingNeoObject()

        ' Unlike the route and mute methods, zone id 0 is not accepted here as "all zones". The
        ' upper-bound check against the local zone table is skipped when ConnectedFromSime.
        For i = 0 To zoneIds.Length - 1
            zoneId = zoneIds(i)
            gain = zoneGains(i)
            If zoneId = 0 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            End If
            If Not ConnectedFromSime Then
                If workingNeo.zm.zones Is Nothing Then
                    Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
                End If
                If zoneId > workingNeo.zm.zones.Length Then
                    Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
                End If
            End If
            If gain < ZONE_MANAGER_VOLUME_LIMITS.ZONE_MIN Or gain > ZONE_MANAGER_VOLUME_LIMITS.ZONE_MAX Then
                Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_VOLUME)
            End If
        Next

        ' Offline, or on firmware below 122, each zone goes through the three-argument overload.
        ' The loop runs over every zone even after a failure, so zones already applied stay
        ' applied while the batch reports UNKNOWN_ERROR.
        If Not Online Or neo.deviceInfo.etxFwVer < 122 Then
            anyError = False
            For i = 0 To zoneIds.Length - 1
                If foSetZoneVolume(zoneIds(i), zoneGains(i), False)("state") <> NEO_RESULT.OK Then
                    anyError = True
                End If
            Next
            If anyError Then
                Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
            Else
                Return NEO_EXIT(NEO_RESULT.OK)
            End If
        End If

        ' These connection and emergency checks come after the fallback, so on the fallback path
        ' they are left to the per-zone overload.
        If Not Connected Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        End If
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        End If

        ' An output's gain includes its zone's gain, so the new output gain is output.gain - old
        ' zone gain + new zone gain. For example, output -10, zone -4 and new zone gain -8 give
        ' -14, which must stay within OUTPUT_MIN..OUTPUT_MAX or the whole batch is refused.
        If Not ConnectedFromSime Then
            If workingNeo.zm.outputs IsNot Nothing Then
                For j = 0 To zoneIds.Length - 1
                    ' Here i holds the 1-based zone id, hence the index i - 1. Zones with size 0
                    ' are not checked against their outputs.
                    i = zoneIds(j)
                    gain = zoneGains(j)
                    If workingNeo.zm.zones(i - 1).size > 0 Then
                        zoneGain = workingNeo.zm.zones(i - 1).gain
                        For Each output In workingNeo.zm.outputs
                            If output.zone = i Then
                                outputGain = output.gain - zoneGain + gain
                                If outputGain > ZONE_MANAGER_VOLUME_LIMITS.OUTPUT_MAX Then
                                    Return NEO_EXIT(NEO_RESULT.ERROR_VOLUME_CONFLICT_BETWEEN_OUTPUT_AND_ZONE)
                                End If
                                If outputGain < ZONE_MANAGER_VOLUME_LIMITS.OUTPUT_MIN Then
                                    Return NEO_EXIT(NEO_RESULT.ERROR_VOLUME_CONFLICT_BETWEEN_OUTPUT_AND_ZONE)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If

        pos = 0
        count = zoneIds.Length
        ' The VB upper bound 3*count+2 gives 3*count+3 bytes: one header byte, two count bytes and
        ' three bytes per zone. For count 2 this is 9 bytes.
        data = New Byte(3 * count + 2) {}

        ' On firmware 123 and later the header byte is 1 when ConnectedFromSime and 0 otherwise.
        ' After the count, all zone ids are written first and then all gains. For zones 5 and 7,
        ' the layout is [flag, 0, 2, 0, 5, 0, 7, gain1, gain2].
        If neo.deviceInfo.etxFwVer >= 123 Then
            If ConnectedFromSime Then
                data(pos) = 1
            Else
                data(pos) = 0
            End If
            pos = pos + 1
            ' BitConverter gives host byte order. Reversing the two bytes puts the high byte first
            ' on little-endian hosts, which is the order every payload in this file uses.
            Array.Copy(BitConverter.GetBytes(count), 0, data, pos, 2)
            Array.Reverse(data, pos, 2)
            pos = pos + 2
            For i = 0 To count - 1
                Array.Copy(BitConverter.GetBytes(zoneIds(i)), 0, data, pos, 2)
                Array.Reverse(data, pos, 2)
                pos = pos + 2
            Next
            For i = 0 To count - 1
                data(pos) = myCByte(zoneGains(i))
                pos = pos + 1
            Next
        Else
            ' On older firmware the header byte carries the rolling sequence number, and each
            ' zone's id is immediately followed by its gain instead of the gains being grouped at
            ' the end.
            If sequence < 255 Then
                sequence = sequence + 1
            Else
                sequence = 1
            End If
            If neo.deviceInfo.etxFwVer >= 123 Then
                data(pos) = 0
            Else
                data(pos) = sequence
            End If
            pos = pos + 1
            Array.Copy(BitConverter.GetBytes(count), 0, data, pos, 2)
            Array.Reverse(data, pos, 2)
            pos = pos + 2
            For i = 0 To count - 1
                Array.Copy(BitConverter.GetBytes(zoneIds(i)), 0, data, pos, 2)
                Array.Reverse(data, pos, 2)
                pos = pos + 2
                data(pos) = myCByte(zoneGains(i))
                pos = pos + 1
            Next
        End If

        ' The queuing arguments depend on firmware. On 123 and later the third argument grows with
        ' the batch, for example 2*(2+1) = 6 for two zones.
        command = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZONE_GAIN, UDP_SET, data)
        If neo.deviceInfo.etxFwVer >= 123 Then
            add_Set_Command_NEO240EN(command, 1, 2 * (count + 1), False, True)
        Else
            add_Set_Command_NEO240EN(command, 0)
        End If
        data = Nothing
        command = Nothing

        ' Without waiting, OK only means the command was queued. With waiting, the Boolean from
        ' Wait_Data_On_Date chooses between OK and ERROR_TIMEOUT.
        If Not waitDataOnDate Then
            foSetZoneVolume = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        If Wait_Data_On_Date() Then
            foSetZoneVolume = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        foSetZoneVolume = NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
        Exit Function
    End Function

    ''' <summary>
    ''' Routes one zone to a source. Connection and emergency checks apply only when Online. Offline
    ''' edits land in neo_off and return at once, even if waitDataOnDate is set.
    ''' </summary>
    Public Function foSetZoneRoute(ByVal zoneId As UShort, ByVal sourceId As Byte, Optional ByVal waitDataOnDate As Boolean = False) As Collection
        On Error Resume Next
        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        Dim data As Byte()
        Dim command As Byte()
        Dim workingNeo As sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()

        If Not ConnectedFromSime Then
            If workingNeo.zm.zones Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
            If zoneId > workingNeo.zm.zones.Length Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        End If
        If sourceId < 0 Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If

        ' Offline, zone id 0 assigns the source to every zone in neo_off, while other ids are
        ' 1-based indexes. Online, the id, including 0, is sent unchanged.
        If Not Online Then
            If zoneId = 0 Then
                For i As Integer = 0 To neo_off.zm.zones.Length - 1
                    neo_off.zm.zones(i).source = sourceId
                Next
            Else
                neo_off.zm.zones(zoneId - 1).source = sourceId
            End If
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        ' Payload is the big-endian zone id followed by the source byte. ReDim Preserve grows the
        ' two reversed bytes to three. For example, zone 3 with source 5 gives [0, 3, 5].
        data = BitConverter.GetBytes(zoneId)
        Array.Reverse(data)
        ReDim Preserve data(2)
        data(2) = sourceId
        command = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZONE_ROUTE, UDP_SET, data)
        add_Set_Command_NEO240EN(command, 2)
        data = Nothing
        command = Nothing

        If Not waitDataOnDate Then
            foSetZoneRoute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        If Wait_Data_On_Date() Then
            foSetZoneRoute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        foSetZoneRoute = NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
        Exit Function
    End Function

    ''' <summary>
    ''' Public entry for routing many zones. Lists are capped at ZM_MAX_ZONES_COUNT. Up to 300 zones
    ''' go through one call of the private overload, and longer lists are sent as chunks of 300.
    ''' </summary>
    Public Function foSetZoneMultiRoute(ByVal zonesId As UShort(), ByVal sourcesId As Byte(), Optional ByVal waitDataOnDate As Boolean = False) As Collection
        If zonesId Is Nothing Or sourcesId Is Nothing Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If
        If zonesId.Length = 0 Or Not zonesId.Length = sourcesId.Length Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If
        If zonesId.Length > ZM_MAX_ZONES_COUNT Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If
        If zonesId.Length <= 300 Then
            Return foSetZoneMultiRoute(zonesId, sourcesId, waitDataOnDate, False)
        End If

        Dim offset As UShort
        Dim chunkSources As Byte()
        Dim chunkZones As UShort()
        Dim remaining As UShort = zonesId.Length

        ' Example: 700 zones become chunks of 300, 300 and 100 taken at offsets 0, 300 and 600.
        ' The first chunk whose state is not OK stops the loop and its result is returned, while
        ' chunks already sent stay sent.
        offset = 0
        While remaining > 0
            Dim result As Collection
            Dim chunkSize As UShort
            If remaining > 300 Then
                chunkSize = 300
            Else
                chunkSize = remaining
            End If
            chunkZones = New UShort(chunkSize - 1) {}
            chunkSources = New Byte(chunkSize - 1) {}
            Array.Copy(zonesId, offset, chunkZones, 0, chunkSize)
            Array.Copy(sourcesId, offset, chunkSources, 0, chunkSize)
            ' waitDataOnDate is passed to each chunk, so with waiting enabled each chunk waits for
            ' its own confirmation before the next is built.
            result = foSetZoneMultiRoute(chunkZones, chunkSources, waitDataOnDate, False)
            If result("state") <> NEO_RESULT.OK Then
                Return result
            End If
            offset = offset + chunkSize
            remaining = remaining - chunkSize
        End While

        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Sends one combined route command for many zones. Online this requires firmware 123 or later,
    ''' and the firmware check runs before the argument checks below.
    ''' </summary>
    Private Function foSetZoneMultiRoute(ByVal zonesId As UShort(), ByVal sourcesId As Byte(), ByVal waitDataOnDate As Boolean, ByVal dummyParam As Boolean) As Collection
        On Error Resume Next
        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
            If neo.deviceInfo.etxFwVer < 123 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPORTED_OPERATION_IN_FW_VER)
            End If
        End If

        Dim data As Byte()
        Dim count As UShort
        Dim command As Byte()
        Dim workingNeo As sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()

        If zonesId Is Nothing Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If
        If sourcesId Is Nothing Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If
        If zonesId.Length < 1 Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If
        If zonesId.Length <> sourcesId.Length Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        End If

        Dim index As UShort
        Dim sourceId As Byte
        Dim zoneId As UShort
        Dim j As Integer, k As Integer

        If Not ConnectedFromSime Then
            If workingNeo.zm.zones Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
            For Each zoneId In zonesId
                If zoneId > workingNeo.zm.zones.Length Then
                    Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
                End If
            Next
        End If

        ' Offline, entries are applied in list order, so later entries overwrite earlier ones. For
        ' example, zones [0, 3] with sources [1, 2] set every zone to 1 and then zone 3 to 2.
        If Not Online Then
            For index = 0 To zonesId.Length - 1
                zoneId = zonesId(index)
                sourceId = sourcesId(index)
                If zoneId = 0 Then
                    For j = 0 To neo_off.zm.zones.Length - 1
                        neo_off.zm.zones(j).source = sourceId
                    Next
                Else
                    neo_off.zm.zones(zoneId - 1).source = sourceId
                End If
            Next
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        ' Layout is the big-endian count, then every zone id big-endian, then all source bytes
        ' copied as one block, for 2 + 3*count bytes. For example, zones 1 and 2 with sources 4
        ' and 9 give [0, 2, 0, 1, 0, 2, 4, 9].
        count = zonesId.Length
        data = New Byte(2 + count * 3 - 1) {}
        index = 0
        Array.Copy(BitConverter.GetBytes(count), 0, data, index, 2)
        Array.Reverse(data, index, 2)
        index = index + 2
        For k = 0 To count - 1
            Array.Copy(BitConverter.GetBytes(zonesId(k)), 0, data, index, 2)
            Array.Reverse(data, index, 2)
            index = index + 2
        Next
        Array.Copy(sourcesId, 0, data, index, sourcesId.Length)
        index = index + sourcesId.Length

        command = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZONE_ROUTE, UDP_SET, data)
        ' The third queuing argument follows the batch size, 2*(1+count), so 8 for three zones.
        add_Set_Command_NEO240EN(command, 0, 2 * (1 + count), False, True)
        data = Nothing
        command = Nothing

        If Not waitDataOnDate Then
            foSetZoneMultiRoute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        If Wait_Data_On_Date() Then
            foSetZoneMultiRoute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        foSetZoneMultiRoute = NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
        Exit Function
    End Function

    ''' <summary>
    ''' Mutes or unmutes one zone, or every zone when zoneId is 0 offline. Online the id is sent as
    ''' given, in the same three-byte layout as the route command, with the flag converted by
    ''' myCByte.
    ''' </summary>
    Public Function foSetZoneMute(ByVal zoneId As UShort, ByVal mute As Boolean, Optional ByVal waitDataOnDate As Boolean = False) As Collection
        On Error Resume Next
        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        Dim data As Byte()
        Dim command As Byte()
        Dim workingNeo As sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()

        If Not ConnectedFromSime Then
            If workingNeo.zm.zones Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
            If zoneId > workingNeo.zm.zones.Length Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        End If

        ' Offline, id 0 expands to the range 1..zones.Length. If the table is empty that range is
        ' 1..0 and the loop body never runs.
        If Not Online Then
            Dim lastZone As UShort, firstZone As UShort
            If zoneId = 0 Then
                firstZone = 1
                lastZone = neo_off.zm.zones.Length
            Else
                firstZone = zoneId
                lastZone = zoneId
            End If
            For zone As UShort = firstZone To lastZone
                neo_off.zm.zones(zone - 1).mute = mute
                ' Offline, muting a zone also copies the same flag to every output whose zone
                ' field matches it, so outputs follow their zone's mute state in neo_off.
                For outputIndex As Integer = 0 To neo_off.zm.outputs.Length - 1
                    If neo_off.zm.outputs(outputIndex).zone = zone Then
                        neo_off.zm.outputs(outputIndex).mute = mute
                    End If
                Next
            Next
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        data = BitConverter.GetBytes(zoneId)
        Array.Reverse(data)
        ReDim Preserve data(2)
        data(2) = myCByte(mute)
        command = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZONE_MUTE, UDP_SET, data)
        add_Set_Command_NEO240EN(command, 2)
        data = Nothing
        command = Nothing

        If Not waitDataOnDate Then
            foSetZoneMute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        If Wait_Data_On_Date() Then
            foSetZoneMute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        foSetZoneMute = NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
        Exit Function
    End Function

    ''' <summary>
    ''' Sets the gain of one input source. Channels below ZONE_MANAGER_FIRST_SOURCE_COBRANET are
    ''' 1-based indexes into zm.sources. From that constant upward they index sources_cn, offset by
    ''' the constant.
    ''' </summary>
    Public Function foSetSourceVolume(ByVal channel As Byte, ByVal vol As SByte, Optional ByVal waitDataOnDate As Boolean = False) As Collection
        On Error Resume Next
        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        Dim data As Byte()
        Dim command As Byte()
        Dim workingNeo As sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()
        Dim hiddenSource As Boolean

        ' For the first group, channel 0 and any channel past the table length are refused as
        ' missing items.
        If channel < ZONE_MANAGER_FIRST_SOURCE_COBRANET Then
            If workingNeo.zm.sources Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
            If channel < 1 Or channel > workingNeo.zm.sources.Length Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        Else
            If Online And neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPPORTED_VOLUME_FOR_THIS_FW_VER)
            End If
            If workingNeo.zm.sources_cn Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
            ' Channels at or above ZONE_MANAGER_FIRST_SOURCE_HIDDEN skip the sources_cn length
            ' check only when Online and the working configuration reports firmware FW_1_21 or
            ' later. Offline they must fit inside sources_cn.
            hiddenSource = channel >= ZONE_MANAGER_FIRST_SOURCE_HIDDEN And workingNeo.deviceInfo.etxFwVer >= FW_VER.FW_1_21 And Online
            If Not hiddenSource And channel >= ZONE_MANAGER_FIRST_SOURCE_COBRANET + workingNeo.zm.sources_cn.Length Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        End If

        ' The gain must lie in INPUT_MIN..INPUT_MAX. Online, any positive gain is also refused
        ' below firmware 119, so only gains of 0 or less reach older devices.
        If vol < ZONE_MANAGER_VOLUME_LIMITS.INPUT_MIN Or vol > ZONE_MANAGER_VOLUME_LIMITS.INPUT_MAX Then
            Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_VOLUME)
        End If
        If Online Then
            If vol > 0 And neo.deviceInfo.etxFwVer < 119 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPPORTED_VOLUME_FOR_THIS_FW_VER)
            End If
        End If

        ' Offline the gain is stored in the matching neo_off table. Second-group channels use the
        ' same offset as the range check, so the first second-group channel maps to sources_cn(0).
        If Not Online Then
            If channel < ZONE_MANAGER_FIRST_SOURCE_COBRANET Then
                neo_off.zm.sources(channel - 1).gain = vol
            Else
                neo_off.zm.sources_cn(channel - ZONE_MANAGER_FIRST_SOURCE_COBRANET).gain = vol
            End If
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        ' Online payload is two bytes: the channel number unchanged, then the gain converted with
        ' myCByte.
        data = New Byte() {channel, myCByte(vol)}
        command = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_SOURCE_VOL, UDP_SET, data)
        add_Set_Command_NEO240EN(command, 1)
        data = Nothing
        command = Nothing

        If Not waitDataOnDate Then
            foSetSourceVolume = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        If Wait_Data_On_Date() Then
            foSetSourceVolume = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        foSetSourceVolume = NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
        Exit Function
    End Function

    ''' <summary>
    ''' Mutes or unmutes one input source. It uses the same channel numbering, firmware gate and
    ''' hidden-source rule as foSetSourceVolume, but has no value range to check.
    ''' </summary>
    Public Function foSetSourceMute(ByVal channel As Byte, ByVal mute As Boolean, Optional ByVal waitDataOnDate As Boolean = False) As Collection
        On Error Resume Next
        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        Dim data As Byte()
        Dim command As Byte()
        Dim workingNeo As sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()
        Dim hiddenSource As Boolean

        If channel < ZONE_MANAGER_FIRST_SOURCE_COBRANET Then
            If workingNeo.zm.sources Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
            If channel < 1 Or channel > workingNeo.zm.sources.Length Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        Else
            If Online And neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPPORTED_VOLUME_FOR_THIS_FW_VER)
            End If
            If workingNeo.zm.sources_cn Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
            hiddenSource = channel >= ZONE_MANAGER_FIRST_SOURCE_HIDDEN And workingNeo.deviceInfo.etxFwVer >= FW_VER.FW_1_21 And Online
            If Not hiddenSource And channel >= ZONE_MANAGER_FIRST_SOURCE_COBRANET + workingNeo.zm.sources_cn.Length Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        End If

        ' Offline the mute flag is stored in neo_off's source tables, using the same index mapping
        ' as the volume method.
        If Not Online Then
            If channel < ZONE_MANAGER_FIRST_SOURCE_COBRANET Then
                neo_off.zm.sources(channel - 1).mute = mute
            Else
                neo_off.zm.sources_cn(channel - ZONE_MANAGER_FIRST_SOURCE_COBRANET).mute = mute
            End If
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        ' Online payload is the channel byte followed by the mute flag converted with myCByte. The
        ' command is queued with the same second argument, 1, as the source volume command.
        data = New Byte() {channel, myCByte(mute)}
        command = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_SOURCE_MUTE, UDP_SET, data)
        add_Set_Command_NEO240EN(command, 1)
        data = Nothing
        command = Nothing

        If Not waitDataOnDate Then
            foSetSourceMute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        If Wait_Data_On_Date() Then
            foSetSourceMute = NEO_EXIT(NEO_RESULT.OK)
            Exit Function
        End If
        foSetSourceMute = NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
        Exit Function
    End Function

#End Region

End Class
