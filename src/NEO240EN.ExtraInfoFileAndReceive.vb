' Writes and validates the zone-manager extra-info file, reads zone counts and vumeter levels, and
' runs the UDP unicast link. The encoder writes a 26-byte text header and then 105-byte records
' for outputs, zones, sources and bundled sources. The checker reads that same layout back. The
' receive handler checks each datagram's length, type and checksum, matches SET replies to the
' pending command, and dispatches GET, FILE and NOTIFY packets. A timer sends a ping each tick and
' counts unanswered pings in NEO240EN_PING_RETRIES, which the receive handler resets; the count
' drives the connected state, the parameter updater timer and the version tables.
Option Explicit On
Imports MELDAREL.AudioNetwork.Audio
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports MELDAREL.Tools
Imports System.Globalization
Imports Timer = System.Timers.Timer

Partial Public Class NEO240EN


    'CONEXION
    Private sckUnicast As UDP

    'VARIA
    Private tmrParamUpdater As Timer 'Timer que lanza los eventos de actualización de los parámetros si no están on_date

    ''' <summary>
    ''' Counts pings sent since the last reply longer than a header. The ping timer increments it
    ''' each tick and sckUnicast_DataArrival sets it back to zero, so reaching the retry limit means
    ''' that many ticks went by without such a reply.
    ''' </summary>
    Private NEO240EN_PING_RETRIES As UInteger
    ''' <summary>
    ''' These two version tables share a slot index. On disconnection the ping timer resets every
    ''' slot to -1 and 0, walking the length of this array, so the byte array must be at least as
    ''' long.
    ''' </summary>
    Private NEO240EN_DATA_VERSION_IN_DLL() As Short
    Private NEO240EN_DATA_VERSION_IN_NEO() As Byte

    ''' <summary>
    ''' Pending SET command. A SET reply is accepted only while Busy is set and the reply's bytes 2
    ''' and 3 equal bytes 2 and 3 of Comando.
    ''' </summary>
    Private NEO240EN_COMANDO As sNEO240EN_COMM

    ''' <summary>
    ''' Culture shared by all instances. When set, the receive handler copies it onto the current
    ''' thread's culture and UI culture before handling a packet, so packets are processed under it
    ''' whatever thread delivers them.
    ''' </summary>
    <NonSerialized()>
    Private Shared cltInfo As CultureInfo


    ''' ----------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' foEncodeZoneManagerExtraInfo is an internal method that creates a fixed-width text file with
    ''' the ids, names and descriptions of the outputs, zones and sources of the zone manager
    ''' </summary>
    Friend Function foEncodeZoneManagerExtraInfo(zm As sT_ZONE_MANAGER, outputFile As String) As Collection
        ' Any exception jumps to err, which closes the stream if it was opened and returns
        ' UNKNOWN_ERROR.
        On Error GoTo err
        Dim outStream As Stream = Nothing
        Dim eolBytes() As Byte = {13, 10} 'eol
        Dim fieldText As String = Nothing
        Dim items, zones, outputs, sources, sources_cn As UShort
        Dim zeroByte() As Byte = {0}
        Dim tabByte() As Byte = {9}
        If outputFile Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

        ' File.OpenWrite does not truncate an existing file. Without this delete, a shorter new
        ' file would keep the old file's trailing bytes and fail the size check in
        ' fCheckValidZoneManagerExtraInfo.
        If File.Exists(outputFile) Then File.Delete(outputFile)
        outStream = File.OpenWrite(outputFile)

        'obtain items total
        If zm.zones Is Nothing Then zones = 0 Else zones = zm.zones.Length
        If zm.outputs Is Nothing Then outputs = 0 Else outputs = zm.outputs.Length
        If zm.sources Is Nothing Then sources = 0 Else sources = zm.sources.Length
        sources_cn = 0
        If zm.sources_cn IsNot Nothing Then
            For Each x In zm.sources_cn
                ' Uses the same filter as the skip in the bundled-source loop below, so the Items
                ' count in the header equals the number of records actually written.
                If x.cn_bundle > 0 And x.id > 0 And x.id < 100 Then sources_cn += 1
            Next
        End If

        'write header
        fieldText = "P=" & "0001"
        ' Header is "P=0001", tab, "D=0000", tab, "Items=NNNN", CR LF: 6+1+6+1+10+2 = 26 bytes,
        ' the exact size fCheckValidZoneManagerExtraInfo reads back.
        outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
        outStream.Write(tabByte, 0, tabByte.Length)
        fieldText = "D=" & "0000"
        outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
        outStream.Write(tabByte, 0, tabByte.Length)
        ' Summed as UShort and written as four digits; for example 4 outputs, 6 zones, 8 sources
        ' and 2 valid bundled sources give "Items=0020".
        items = zones + sources + outputs + sources_cn
        fieldText = "Items=" & items.ToString("D4")
        outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
        outStream.Write(eolBytes, 0, eolBytes.Length)

        'write objects
        If zm.outputs IsNot Nothing Then
            ' Each record is a type letter and a four-digit id, a tab, a 32-byte name, a tab, a
            ' 64-byte description and CR LF: 1+4+1+32+1+64+2 = 105 bytes. Outputs come first, then
            ' zones, then sources, then bundled sources.
            For Each x In zm.outputs
                fieldText = "O" & x.id.ToString("D4")
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.name Is Nothing Then
                    fieldText = String.Empty
                Else
                    ' Names longer than 32 characters are cut to their first 32 so the field keeps
                    ' its width. A null name becomes empty and is written as 32 zero bytes.
                    If x.name.Length <= 32 Then
                        fieldText = x.name
                    Else
                        fieldText = x.name.Substring(0, 32)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                ' Pads the name with zero bytes up to 32. A 10-character name gets 22 padding
                ' bytes. Encoding.ASCII yields one byte per character, so fieldText.Length is also the
                ' byte count written.
                For k As Integer = fieldText.Length To 31
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.desc Is Nothing Then
                    fieldText = String.Empty
                Else
                    ' Descriptions follow the same rule with a 64-byte width: a 50-character text
                    ' gets 14 zero bytes, and a 70-character one is cut to 64 with no padding.
                    If x.desc.Length <= 64 Then
                        fieldText = x.desc
                    Else
                        fieldText = x.desc.Substring(0, 64)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                For k As Integer = fieldText.Length To 63
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(eolBytes, 0, eolBytes.Length)
            Next
        End If
        If zm.zones IsNot Nothing Then
            For Each x In zm.zones
                ' Zone records use the same 105-byte layout as outputs, tagged with the letter Z.
                fieldText = "Z" & x.id.ToString("D4")
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.name Is Nothing Then
                    fieldText = String.Empty
                Else
                    If x.name.Length <= 32 Then
                        fieldText = x.name
                    Else
                        fieldText = x.name.Substring(0, 32)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                For k As Integer = fieldText.Length To 31
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.desc Is Nothing Then
                    fieldText = String.Empty
                Else
                    If x.desc.Length <= 64 Then
                        fieldText = x.desc
                    Else
                        fieldText = x.desc.Substring(0, 64)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                For k As Integer = fieldText.Length To 63
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(eolBytes, 0, eolBytes.Length)
            Next
        End If
        If zm.sources IsNot Nothing Then
            For Each x In zm.sources
                ' Records from zm.sources and from zm.sources_cn are both tagged S, so the reader
                ' cannot tell them apart; the checker only counts them together.
                fieldText = "S" & x.id.ToString("D4")
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.name Is Nothing Then
                    fieldText = String.Empty
                Else
                    If x.name.Length <= 32 Then
                        fieldText = x.name
                    Else
                        fieldText = x.name.Substring(0, 32)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                For k As Integer = fieldText.Length To 31
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.desc Is Nothing Then
                    fieldText = String.Empty
                Else
                    If x.desc.Length <= 64 Then
                        fieldText = x.desc
                    Else
                        fieldText = x.desc.Substring(0, 64)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                For k As Integer = fieldText.Length To 63
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(eolBytes, 0, eolBytes.Length)
            Next
        End If
        If zm.sources_cn IsNot Nothing Then
            For Each x In zm.sources_cn
                If x.id = 0 Or x.id >= 100 Or x.cn_bundle = 0 Then Continue For 'Hay veces que no se carga el nombre de la fuente en el file de cn.wse
                fieldText = "S" & x.id.ToString("D4")
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.name Is Nothing Then
                    fieldText = String.Empty
                Else
                    If x.name.Length <= 32 Then
                        fieldText = x.name
                    Else
                        fieldText = x.name.Substring(0, 32)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                For k As Integer = fieldText.Length To 31
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(tabByte, 0, tabByte.Length)
                '--
                If x.desc Is Nothing Then
                    fieldText = String.Empty
                Else
                    If x.desc.Length <= 64 Then
                        fieldText = x.desc
                    Else
                        fieldText = x.desc.Substring(0, 64)
                    End If
                End If
                outStream.Write(Encoding.ASCII.GetBytes(fieldText), 0, fieldText.Length)
                For k As Integer = fieldText.Length To 63
                    outStream.Write(zeroByte, 0, zeroByte.Length)
                Next
                outStream.Write(eolBytes, 0, eolBytes.Length)
            Next
        End If
        ' Flush and Close happen before OK is returned, so the whole file is written by the time a
        ' caller runs the checker on it.
        outStream.Flush()
        outStream.Close()
        Return NEO_EXIT(NEO_RESULT.OK)
err:
        If outStream IsNot Nothing Then outStream.Close()
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function


    ''' ----------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' fCheckValidZoneManagerExtraInfo is an internal method that checks if a file has the fixed-width format
    ''' written by foEncodeZoneManagerExtraInfo: header, item count and one record per output, zone or source
    ''' </summary>
    Friend Function fCheckValidZoneManagerExtraInfo(filename As String) As Boolean
        ' Any exception, including a failed read of a too-short file, lands at err and returns
        ' False.
        On Error GoTo err
        Dim eolBytes() As Byte = {13, 10} 'eol
        Dim tabByte() As Byte = {9}
        Dim header() As Byte
        Dim buffer() As Byte
        Dim recordType As String
        Dim expectedLength As Integer
        Dim items As Integer
        Dim parsedValue As Integer
        Dim pos As Integer

        If File.Exists(filename) = False Then Return False

        buffer = File.ReadAllBytes(filename)

        items = 0

        'header
        ReDim header(25)
        pos = 0
        ' Copies exactly 26 bytes. Array.Copy throws on a file shorter than that, and the error
        ' handler turns it into False.
        Array.Copy(buffer, 0, header, 0, 26)
        If Encoding.ASCII.GetString(header, pos, 2) <> "P=" Then Return False
        pos += 2
        ' Each number field is four ASCII characters parsed as Integer; a non-numeric field
        ' rejects the whole file.
        If Integer.TryParse(Encoding.ASCII.GetString(header, pos, 4), parsedValue) = False Then GoTo err
        pos += 4
        ' Only format version 1 is accepted. The D= value is parsed to check its syntax, but its
        ' number is never compared.
        If parsedValue <> 1 Then Return False
        If header(pos) <> tabByte(0) Then Return False
        pos += 1
        If Encoding.ASCII.GetString(header, pos, 2) <> "D=" Then GoTo err
        pos += 2
        If Integer.TryParse(Encoding.ASCII.GetString(header, pos, 4), parsedValue) = False Then GoTo err
        pos += 4
        If header(pos) <> tabByte(0) Then Return False
        pos += 1
        '-----
        If Encoding.ASCII.GetString(header, pos, 6) <> "Items=" Then GoTo err
        pos += 6
        If Integer.TryParse(Encoding.ASCII.GetString(header, pos, 4), parsedValue) = False Then GoTo err
        pos += 4
        items = parsedValue
        ' After "Items=NNNN" the header must end with CR LF, which leaves pos at 26.
        If header(pos) <> eolBytes(0) Then Return False
        pos += 1
        If header(pos) <> eolBytes(1) Then Return False
        pos += 1
        '-----
        expectedLength = pos + items * 105
        If buffer.Length <> expectedLength Then Return False

        Dim sourceRecords As Integer
        Dim zoneRecords As Integer
        Dim outputRecords As Integer

        sourceRecords = 0
        zoneRecords = 0
        outputRecords = 0

        ' Steps from the start of one record to the next. Only the type letter, the four-digit id
        ' and the tab after it are checked; the name and description bytes are not inspected.
        For x As Integer = pos To buffer.Length - 1 Step 105
            recordType = Encoding.ASCII.GetString(buffer, x, 1)
            If Integer.TryParse(Encoding.ASCII.GetString(buffer, x + 1, 4), parsedValue) = False Then GoTo err
            pos += 4
            Select Case recordType
                Case "S"
                    sourceRecords += 1
                Case "O"
                    outputRecords += 1
                Case "Z"
                    zoneRecords += 1
                Case Else
                    GoTo err
            End Select
            If buffer(x + 5) <> tabByte(0) Then GoTo err
        Next

        If (outputRecords + sourceRecords + zoneRecords) <> items Then Return False
        buffer = Nothing
        header = Nothing
        Return True

err:
        buffer = Nothing
        header = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Turns a device model code into a display name. NEO4250E_L is shown as NEO4250E. Codes whose
    ''' enum value lies between NEO4250E and NEO8120 use their enum name with "standalone" removed,
    ''' and anything else gives the name UNKNOWN. With showFlexOrStandalone set, NEO8060 gets "
    ''' (controller)" appended, and NEO8060standalone, if its value lies in that range, becomes
    ''' "NEO8060 (standalone)".
    ''' </summary>
    Public Shared Function fsGetNeoDeviceModelsString(ByVal code As NEO_DEVICE_MODELS, Optional showFlexOrStandalone As Boolean = False) As String
        Dim s As String = String.Empty

        If code = NEO_DEVICE_MODELS.NEO4250E_L Then
            s = NEO_DEVICE_MODELS.NEO4250E.ToString
        ElseIf ((code >= NEO_DEVICE_MODELS.NEO4250E) And (code <= NEO_DEVICE_MODELS.NEO8120)) Then
            s = code.ToString
            s = s.Replace("standalone", "")
        Else
            s = NEO_DEVICE_MODELS.UNKNOWN.ToString
        End If

        If showFlexOrStandalone Then
            If code = NEO_DEVICE_MODELS.NEO8060 Or code = NEO_DEVICE_MODELS.NEO8120 Then
                s += " (controller)"
            ElseIf code = NEO_DEVICE_MODELS.NEO8060standalone Or code = NEO_DEVICE_MODELS.NEO8120standalone Then
                s += " (standalone)"
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Online and Connected must both be true. When connected through Sime the count comes from
    ''' sime_info; otherwise it is the zone-manager array length, with null counting as zero.
    ''' </summary>
    Public Function foGetZonesCount(ByRef zones As UShort) As Collection
        zones = 0
        If Online = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If Connected = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)

        If ConnectedFromSime Then
            zones = neo.sime_info.zonesCount
        Else
            If neo.zm.zones Is Nothing Then
                zones = 0
            Else
                zones = neo.zm.zones.Length
            End If
        End If

        ' A zero count while ZM_ZONES data is not yet up to date returns SYSTEM_BUSY instead of
        ' OK, so callers can retry rather than take zero as final.
        If zones = 0 And CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_ZONES) = False Then Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    Public Function foGetSourceVumeter(ByVal sourceId As UShort, ByRef vum As SByte) As Collection
On Error GoTo err
        ' vum starts at -100 and is set back to -100 on any error, so callers always get a defined
        ' level.
        vum = -100
        If Connected = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If neo.deviceInfo.extension = True Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION)

        ' Local mode reads the peak of one of at most 8 input channels. Ids are 1-based, so id 1
        ' maps to index 0, and ids above 8 or beyond the array are rejected.
        If vumeters_read_mode_local Then
            If sourceId < 1 Or sourceId > 8 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            If Vumeters.inCh Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            If Vumeters.inCh.Length < sourceId Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            vum = Vumeters.inCh(sourceId - 1).peakB
            Return NEO_EXIT(NEO_RESULT.OK)
        Else
            ' Otherwise the level comes from the zone-manager source list, again 1-based and
            ' bounded by its length.
            If neo.zm.sources Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            If sourceId < 1 Or sourceId > neo.zm.sources.Length Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            vum = neo.zm.sources(sourceId - 1).vum
            Return NEO_EXIT(NEO_RESULT.OK)
        End If
err:
        vum = -100
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function

    Public Function foGetZoneVumeter(ByVal zoneId As UShort, ByRef vum As SByte) As Collection
On Error GoTo err
        vum = -100
        If Connected = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        ' Only a master device answers zone levels; any other device gets FORBIDDEN_OPERATION.
        If neo.deviceInfo.master = False Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION)

        If ConnectedFromSime Then
            If neo.sime_info.zones Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            ' Only the upper bound is checked here. zoneId 0 gives index -1, which throws and is
            ' reported as UNKNOWN_ERROR with vum at -100.
            If zoneId > neo.sime_info.zones.Length Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            vum = neo.sime_info.zones(zoneId - 1).vum
        Else
            If neo.zm.zones Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            If zoneId > neo.zm.zones.Length Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            ' The zone level is the highest level among outputs assigned to the zone, so outputs
            ' at -20 and -8 in zone 3 give -8. An empty or disarmed zone, or a missing or empty
            ' output list, returns OK with vum left at -100.
            Dim v As SByte = -100
            With neo.zm.zones(zoneId - 1)
                If .size <= 0 Then Return NEO_EXIT(NEO_RESULT.OK)
                If .disarmed Then Return NEO_EXIT(NEO_RESULT.OK)
                If neo.zm.outputs Is Nothing Then Return NEO_EXIT(NEO_RESULT.OK)
                If neo.zm.outputs.Length <= 0 Then Return NEO_EXIT(NEO_RESULT.OK)
                For Each x In neo.zm.outputs
                    If x.zone = zoneId Then
                        If v < x.vum Then v = x.vum
                    End If
                Next
                vum = v
            End With
        End If
        Return NEO_EXIT(NEO_RESULT.OK)
err:
        vum = -100
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function

    Private Sub sckUnicast_DataArrival(ByVal bytesTotal As UShort)
        ' On Error Resume Next lets a failing step fall through to the next statement, so the busy
        ' flag is still cleared at the end.
        On Error Resume Next
        ' The Static busy flag persists across calls on this instance. A packet that arrives while
        ' another is being handled is dropped, not queued.
        Static busy As Boolean
        Dim cmd As UShort
        Dim data() As Byte
        If cltInfo IsNot Nothing Then
            If Thread.CurrentThread.CurrentUICulture.DisplayName <> cltInfo.DisplayName Then
                Thread.CurrentThread.CurrentUICulture = cltInfo
                Thread.CurrentThread.CurrentCulture = cltInfo
            End If
        End If
        If bytesTotal = 0 Then Exit Sub
        If busy Then Exit Sub
        busy = True

        ReDim data(bytesTotal - 1)
        sckUnicast.GetData(data)

        If data.Length < NEO240EN_COMMAND_HEADER_SIZE Then
            data = Nothing
            busy = False
            Exit Sub
        End If

        ' Bytes 0 and 1 hold a big-endian length, and the datagram must be exactly that length
        ' plus 8: bytes 0 and 12 mean a 20-byte packet. Doubles keep data(0)*256 from overflowing
        ' Byte.
        If data.Length <> data(0) * 256.0 + data(1) + 8.0 Then
            data = Nothing
            busy = False
            Exit Sub
        End If

        ' Byte 4 is the packet type; only GET, SET, FILE and NOTIFY are processed.
        If data(4) <> UDP_GET And data(4) <> UDP_SET And data(4) <> UDP_FILE And data(4) <> UDP_NOTIFY Then
            data = Nothing
            busy = False
            Exit Sub
        End If

        If check_NEO240EN_CheckSum(data) = False Then
            busy = False
            data = Nothing
            Exit Sub
        End If

        ' Any checksummed packet longer than a header counts as a reply and resets the retry
        ' counter that the ping timer checks.
        If data.Length > NEO240EN_COMMAND_HEADER_SIZE Then NEO240EN_PING_RETRIES = 0

        Select Case data(4)
            Case UDP_SET 'Comando Set Parm
                ' A SET reply must echo the pending command in bytes 2 and 3. Bytes 6 and 7 must
                ' then be the ASCII letters O and K, or the pending command is marked failed. A
                ' SET reply with nothing pending just clears the pending state.
                If NEO240EN_COMANDO.Busy And (NEO240EN_COMANDO.Comando IsNot Nothing) Then
                    If data(2) <> NEO240EN_COMANDO.Comando(2) Or data(3) <> NEO240EN_COMANDO.Comando(3) Then
                        'Hay un desfase de las respuestas en los comandos no debe suceder
                        data = Nothing
                        busy = False
                        Exit Sub
                    Else
                        If Not (data(6) = 79 And data(7) = 75) Then 'OK
                            data = Nothing
                            setErrorOn_NEO240EN_SET_COMMAND()
                            busy = False
                            Exit Sub
                        End If
                    End If
                Else
                    data = Nothing
                    clear_NEO240EN_SET_COMMAND()
                    busy = False
                    Exit Sub
                End If
                clear_NEO240EN_SET_COMMAND()
            Case UDP_GET 'Comando Get Parm
                ' Bytes 2 and 3 form the big-endian command id. clear_NEO240EN_GET_COMMAND is
                ' skipped for both ping commands, and every GET packet is then processed.
                cmd = data(2) * 256
                cmd += data(3)
                If cmd <> NEO240EN_COMMAND_GET_PING And cmd <> NEO240EN_COMMAND_GET_PING_FROM_SIME Then clear_NEO240EN_GET_COMMAND(cmd)
                procesa_NEO240EN_Command(data)
            Case UDP_FILE
                procesa_UDP_File_Command(data)
            Case UDP_NOTIFY
                procesa_Notify_Command(data)
        End Select
        data = Nothing
        busy = False

    End Sub

    Private Sub sckBroadcast_DataArrival(ByVal IP As String, ByVal bytesTotal As UShort)
        Static MY_COUNTER As Byte = 0
        MY_COUNTER += 1
        If MY_COUNTER > 10 Then Finalize()
        If MY_COUNTER > 9 Then MY_COUNTER = 0
    End Sub

    Private Sub OnTimedEvent_tmrPingUnicast(Sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Timer ticks can overlap; the Static busy flag skips a tick while the previous one is
        ' still running, and On Error Resume Next keeps a failing step from leaving the flag set.
        On Error Resume Next
        Dim slot As Integer
        Static busy As Boolean = False
        Static nTimesToSync As Integer = 1
        Dim maxPingRetries As UShort
        Dim pingCmd As UShort
        If busy = True Then Exit Sub
        busy = True

        If ConnectedFromSime Then
            maxPingRetries = MAX_PING_RETRIES_FROM_SIME
            pingCmd = NEO240EN_COMMAND_GET_PING_FROM_SIME
        Else
            maxPingRetries = MAX_PING_RETRIES
            pingCmd = NEO240EN_COMMAND_GET_PING
        End If
        ' Clock sync: while disconnected the countdown is held at 10. After connecting it drops by
        ' one each tick until zero, then foSetTime runs and the countdown is reset to one minute
        ' of ticks plus one, e.g. 60000/1000+1 = 61 with a 1000 ms interval.
        If enableTimeAutoUpdate Then
            If Connected = False Then
                nTimesToSync = 10
            ElseIf nTimesToSync > 0 Then
                nTimesToSync -= 1
            Else
                foSetTime()
                nTimesToSync = 60000 / Sender.Interval + 1
            End If
        End If

        ' Below the retry limit the link counts as up, and the parameter updater timer starts on
        ' the transition. At the limit the link counts as down: the updater stops, data is marked
        ' out of date and each version slot is reset.
        If NEO240EN_PING_RETRIES < maxPingRetries Then 'max de cambios ping consecutivos sin respuesta
            If NEO240EN_CONECTADO = False Then
                NEO240EN_CONECTADO = True
                tmrParamUpdater.Start()
            End If
        Else
            If NEO240EN_CONECTADO = True Then
                NEO240EN_CONECTADO = False
                tmrParamUpdater.Stop()
                NEO240EN_DATA_ON_DATE = False
                For slot = 0 To NEO240EN_DATA_VERSION_IN_DLL.Length - 1
                    NEO240EN_DATA_VERSION_IN_DLL(slot) = -1
                    NEO240EN_DATA_VERSION_IN_NEO(slot) = 0
                Next
            End If
        End If

        ' A ping goes out every tick, connected or not, and counts as unanswered until a reply
        ' resets the counter in sckUnicast_DataArrival.
        Dim data() As Byte = convert_Command_To_NEO240EN_Protocol(pingCmd, UDP_GET, Nothing) 'Preguntamos por un parámetro, dependiendo del modelo de NEO a detectar
        sckUnicast.SendData(data)
        data = Nothing
        NEO240EN_PING_RETRIES += 1

        busy = False

    End Sub

End Class
