Option Explicit On

Imports System.IO.Ports ' lib for serial port
Imports System.Timers ' Clase temporizador
Imports System.ComponentModel


Partial Public Class NEO240EN

#Region "Functions that read the Actions definition"

    ''' <summary>
    ''' Get the Route action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Route
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionRoute(ByVal act As sT_ACTION) As Object
        ' Returns Object: Nothing on any format error,
        ' otherwise an sT_Action_Route. Layout after swapping: type 1000, the byte count of the
        ' rest, one source word 0x1nnn, then one or more zone words 0x2nnn. Example: 03 E8 00 06
        ' 10 02 20 01 20 05 routes source 2 to zones 1 and 5.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim i As Integer
        Dim actStr As New sT_Action_Route

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 8 Then Return Nothing
        ' This swaps each 16-bit word in place, so BitConverter (which reads in machine order)
        ' decodes the stored big-endian words on a little-endian host. The array belongs to the
        ' caller, so the swap lasts beyond this call. It also happens even when a check below
        ' returns Nothing, and decoding the same bytes a second time swaps them back.
        For index = 0 To act.action.Length - 1 Step 2 'Rotate all 16 bits words
            Array.Reverse(act.action, index, 2)
        Next index

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_SET_ROUTE Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        ' The length word counts the bytes after the 4-byte header; in the example above it is 6
        ' for a 10-byte array.
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        ' Requires at least the source word and one zone word, which guarantees that zones(0)
        ' exists below.
        If (arrLength < 4) Then Return Nothing
        Dim source As UInt16
        Dim zones() As UInt16
        Dim zone As UInt16
        Dim sourceNum As UInt16
        'Get the params
        source = BitConverter.ToUInt16(act.action, index)
        ' The top nibble tags the word kind (1 = source) and the low 12 bits are the number, so
        ' 0x1002 gives source 2.
        If (source And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_SOURCE Then Return Nothing
        sourceNum = source And ACTION_ITEM_INDEX_MASK
        index += 2 ' Jump the source bytes
        ' One slot per zone word: arrLength 6 leaves 4 bytes, giving zones(0..1).
        ReDim zones(((arrLength - 2) / 2) - 1)
        For i = index To act.action.Length - 1 Step 2
            zone = BitConverter.ToUInt16(act.action, i)
            ' Unlike the volume, mute and GPIO decoders, a word with any other tag rejects the
            ' whole route.
            If (zone And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_ZONE Then Return Nothing
            zones(CInt((i - index) / 2)) = zone And ACTION_ITEM_INDEX_MASK
        Next
        'Get the description and do the info structure
        If zones.Length > 1 Then
            strOpc = My.Resources.StringResources.Rutar & " " & My.Resources.StringResources.Fuente & " #" & sourceNum.ToString & " " & My.Resources.StringResources.aLasZonas & " #"
            For Each zone In zones
                ' Zone number 0 is shown as all zones in the summary.
                If zone = 0 Then
                    strOpc &= My.Resources.StringResources.Todas & ", #"
                Else
                    strOpc &= zone.ToString & ", #"
                End If
            Next zone
            ' Drops the trailing ", #" (three characters) left by the loop.
            strOpc = strOpc.Substring(0, strOpc.Length - 3)
        Else
            If zones(0) = 0 Then
                strOpc = My.Resources.StringResources.RutarFuente & " #" & sourceNum.ToString & " " & My.Resources.StringResources.aTodasLasZonas
            Else
                strOpc = My.Resources.StringResources.RutarFuente & " #" & sourceNum.ToString & " " & My.Resources.StringResources.aLaZona & " #" & zones(0).ToString
            End If
        End If

        'Load the structure values
        actStr.id = act.id
        actStr.name = act.name
        actStr.desc = act.desc
        actStr.info = strOpc
        actStr.source = sourceNum
        actStr.zones = zones

        Return actStr
    End Function

    ''' <summary>
    ''' Get the Volume change action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Volume
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionVolume(ByVal act As sT_ACTION) As Object
        ' Returns Object: Nothing on a format error, otherwise an sT_Action_Volume. Layout: type
        ' 1001, byte count, a signed volume word, then any mix of zone (0x2nnn) and source
        ' (0x1nnn) words. Example: 03 E9 00 06 FF F6 20 03 10 01 sets -10 on zone 3 and source 1.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim i As Integer
        Dim element As UInt16
        Dim actStr As New sT_Action_Volume

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 8 Then Return Nothing
        ' Same in-place swap on the caller's array as in the route decoder; it has already
        ' happened if a later check returns Nothing.
        For index = 0 To act.action.Length - 1 Step 2 'Rotate all 16 bits words
            Array.Reverse(act.action, index, 2)
        Next index

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_SET_VOLUME Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        If (arrLength < 4) Then Return Nothing
        Dim vol As Int16
        Dim zones() As UInt16
        Dim element_t As UInt16
        Dim sources() As UInt16
        'Get the params
        vol = BitConverter.ToInt16(act.action, index) 'Read signed value to check the MSB = 1
        ' Accepts only a top nibble of 0 or F, which means values from -4096 to 4095; 0xFFF6 reads
        ' as -10.
        If ((vol And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE) And ((vol And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE_NEG) Then Return Nothing
        index += 2
        ' Words with any other tag are skipped rather than rejected, so zones, sources or both may
        ' stay Nothing, and they are stored that way in the result.
        For i = index To act.action.Length - 1 Step 2
            element_t = BitConverter.ToUInt16(act.action, i)
            If (element_t And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_ZONE Then
                ' The array grows by one per matching word, so numbers keep the order in which
                ' they were stored.
                If zones Is Nothing Then 'The array has to be sorted
                    ReDim zones(0)
                Else
                    ReDim Preserve zones(zones.Length) ' Increase the lenght
                End If
                zones((zones.Length - 1)) = element_t And ACTION_ITEM_INDEX_MASK
            ElseIf (element_t And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_SOURCE Then
                If sources Is Nothing Then 'The array has to be sorted
                    ReDim sources(0)
                Else
                    ReDim Preserve sources(sources.Length) ' Increase the lenght
                End If
                sources((sources.Length - 1)) = element_t And ACTION_ITEM_INDEX_MASK
            End If
        Next

        ' Do the info structure
        strOpc = My.Resources.StringResources.EstablecerVolumen & " " & vol.ToString & " " & My.Resources.StringResources.DecibeliosUnidad
        If Not zones Is Nothing Then
            If zones.Length > 1 Then
                strOpc &= " " & My.Resources.StringResources.enLasZonas & " #"
                For Each element In zones
                    If element = 0 Then
                        strOpc &= My.Resources.StringResources.Todas & ", #"
                    Else
                        strOpc &= element.ToString & ", #"
                    End If
                Next element
                strOpc = strOpc.Substring(0, strOpc.Length - 3)
            Else
                If (zones(0) = 0) Then
                    strOpc &= " " & My.Resources.StringResources.enTodasLasZonas
                Else
                    strOpc = strOpc & " " & My.Resources.StringResources.enLaZona & " #" & zones(0).ToString
                End If
            End If
        End If

        If Not sources Is Nothing Then
            ' The joining word is added only when both a zone part and a source part are present.
            If Not zones Is Nothing Then strOpc = strOpc & " " & My.Resources.StringResources.Y
            If sources.Length > 1 Then
                strOpc &= " " & My.Resources.StringResources.enLasFuentes & " #"
                For Each element In sources
                    If element = 0 Then
                        strOpc &= My.Resources.StringResources.Todas & ", #"
                    Else
                        strOpc &= element.ToString & ", #"
                    End If
                Next element
                strOpc = strOpc.Substring(0, strOpc.Length - 3)
            Else
                If (sources(0) = 0) Then
                    strOpc &= " " & My.Resources.StringResources.enTodasLasFuentes
                Else
                    strOpc = strOpc & " " & My.Resources.StringResources.enLaFuente & " #" & sources(0).ToString
                End If
            End If
        End If

        'Load the structure values
        actStr.id = act.id
        actStr.name = act.name
        actStr.desc = act.desc
        actStr.info = strOpc
        actStr.vol = vol
        actStr.sources = sources
        actStr.zones = zones

        Return actStr
    End Function

    ''' <summary>
    ''' Get the Volume increment action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Volume_Incr
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionVolumeIncr(ByVal act As sT_ACTION) As Object
        ' Same layout and checks as the volume decoder, with type 1002; the value is a signed step
        ' rather than a level.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim i As Integer
        Dim element As UInt16
        Dim actStr As New sT_Action_Volume_Incr

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 8 Then Return Nothing
        ' Same in-place swap on the caller's array as in the route decoder; it has already
        ' happened if a later check returns Nothing.
        For index = 0 To act.action.Length - 1 Step 2 'Rotate all 16 bits words
            Array.Reverse(act.action, index, 2)
        Next index

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_SET_VOLUME_INCR Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        If (arrLength < 4) Then Return Nothing
        Dim vol_incr As Int16
        Dim zones() As UInt16
        Dim element_t As UInt16
        Dim sources() As UInt16
        'Get the params
        vol_incr = BitConverter.ToInt16(act.action, index) 'Read signed value to check the MSB = 1
        ' Same accepted range as the volume level: -4096 to 4095.
        If ((vol_incr And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE) And ((vol_incr And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE_NEG) Then Return Nothing
        index += 2
        ' Words with any other tag are skipped, so zones, sources or both may stay Nothing in the
        ' result.
        For i = index To act.action.Length - 1 Step 2
            element_t = BitConverter.ToUInt16(act.action, i)
            If (element_t And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_ZONE Then
                If zones Is Nothing Then 'The array has to be sorted
                    ReDim zones(0)
                Else
                    ReDim Preserve zones(zones.Length) ' Increase the lenght
                End If
                zones((zones.Length - 1)) = element_t And ACTION_ITEM_INDEX_MASK
            ElseIf (element_t And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_SOURCE Then
                If sources Is Nothing Then 'The array has to be sorted
                    ReDim sources(0)
                Else
                    ReDim Preserve sources(sources.Length) ' Increase the lenght
                End If
                sources((sources.Length - 1)) = element_t And ACTION_ITEM_INDEX_MASK
            End If
        Next

        ' Do the info structure
        strOpc = My.Resources.StringResources.CambiarVolumen & vol_incr.ToString & " " & My.Resources.StringResources.DecibeliosUnidad
        If Not zones Is Nothing Then
            If zones.Length > 1 Then
                strOpc &= " " & My.Resources.StringResources.enLasZonas & " #"
                For Each element In zones
                    If element = 0 Then
                        strOpc &= My.Resources.StringResources.Todas & ", #"
                    Else
                        strOpc &= element.ToString & ", #"
                    End If
                Next element
                strOpc = strOpc.Substring(0, strOpc.Length - 3)
            Else
                If (zones(0) = 0) Then
                    strOpc &= " " & My.Resources.StringResources.enTodasLasZonas
                Else
                    strOpc = strOpc & " " & My.Resources.StringResources.enLaZona & " #" & zones(0).ToString
                End If
            End If
        End If

        If Not sources Is Nothing Then
            If Not zones Is Nothing Then strOpc = strOpc & " " & My.Resources.StringResources.Y
            If sources.Length > 1 Then
                strOpc &= " " & My.Resources.StringResources.enLasFuentes & " #"
                For Each element In sources
                    If element = 0 Then
                        strOpc &= My.Resources.StringResources.Todas & ", #"
                    Else
                        strOpc &= element.ToString & ", #"
                    End If
                Next element
                strOpc = strOpc.Substring(0, strOpc.Length - 3)
            Else
                If (sources(0) = 0) Then
                    strOpc &= " " & My.Resources.StringResources.enTodasLasFuentes
                Else
                    strOpc = strOpc & " " & My.Resources.StringResources.enLaFuente & " #" & sources(0).ToString
                End If
            End If
        End If

        'Load the structure values
        actStr.id = act.id
        actStr.name = act.name
        actStr.desc = act.desc
        actStr.info = strOpc
        actStr.vol_incr = vol_incr
        actStr.sources = sources
        actStr.zones = zones

        Return actStr
    End Function

    ''' <summary>
    ''' Get the Mute action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Mute
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionMute(ByVal act As sT_ACTION) As Object
        ' Same layout as the volume decoder, with type 1003; the first word is a mute flag.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim i As Integer
        Dim element As UInt16
        Dim actStr As New sT_Action_Mute

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 8 Then Return Nothing
        ' Same in-place swap on the caller's array as in the route decoder; it has already
        ' happened if a later check returns Nothing.
        For index = 0 To act.action.Length - 1 Step 2 'Rotate all 16 bits words
            Array.Reverse(act.action, index, 2)
        Next index

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_SET_MUTE Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        If (arrLength < 4) Then Return Nothing
        Dim mute As UInt16
        Dim zones() As UInt16
        Dim element_t As UInt16
        Dim sources() As UInt16
        'Get the params
        mute = BitConverter.ToUInt16(act.action, index)
        ' Only 0x0000 to 0x0FFF is accepted. Any nonzero value in that range means mute on, and
        ' zero means mute off.
        If ((mute And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE) Then Return Nothing
        index += 2
        Dim Mute_Bool As Boolean
        If mute > 0 Then
            Mute_Bool = 1
        Else
            Mute_Bool = 0
        End If
        ' Words with any other tag are skipped, so zones, sources or both may stay Nothing in the
        ' result.
        For i = index To act.action.Length - 1 Step 2
            element_t = BitConverter.ToUInt16(act.action, i)
            If (element_t And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_ZONE Then
                If zones Is Nothing Then 'The array has to be sorted
                    ReDim zones(0)
                Else
                    ReDim Preserve zones(zones.Length) ' Increase the lenght
                End If
                zones((zones.Length - 1)) = element_t And ACTION_ITEM_INDEX_MASK
            ElseIf (element_t And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_SOURCE Then
                If sources Is Nothing Then 'The array has to be sorted
                    ReDim sources(0)
                Else
                    ReDim Preserve sources(sources.Length) ' Increase the lenght
                End If
                sources((sources.Length - 1)) = element_t And ACTION_ITEM_INDEX_MASK
            End If
        Next

        ' Do the info structure
        If Mute_Bool Then
            strOpc = My.Resources.StringResources.EstablecerMute
        Else
            strOpc = My.Resources.StringResources.QuitarMute
        End If
        If Not zones Is Nothing Then
            If zones.Length > 1 Then
                strOpc &= " " & My.Resources.StringResources.enLasZonas & " #"
                For Each element In zones
                    If element = 0 Then
                        strOpc &= My.Resources.StringResources.Todas & ", #"
                    Else
                        strOpc &= element.ToString & ", #"
                    End If
                Next element
                strOpc = strOpc.Substring(0, strOpc.Length - 3)
            Else
                If (zones(0) = 0) Then
                    strOpc &= " " & My.Resources.StringResources.enTodasLasZonas
                Else
                    strOpc = strOpc & " " & My.Resources.StringResources.enLaZona & " #" & zones(0).ToString
                End If
            End If
        End If

        If Not sources Is Nothing Then
            If Not zones Is Nothing Then strOpc = strOpc & " " & My.Resources.StringResources.Y
            If sources.Length > 1 Then
                strOpc &= " " & My.Resources.StringResources.enLasFuentes & " #"
                For Each element In sources
                    If element = 0 Then
                        strOpc &= My.Resources.StringResources.Todas & ", #"
                    Else
                        strOpc &= element.ToString & ", #"
                    End If
                Next element
                strOpc = strOpc.Substring(0, strOpc.Length - 3)
            Else
                If (sources(0) = 0) Then
                    strOpc &= " " & My.Resources.StringResources.enTodasLasFuentes
                Else
                    strOpc = strOpc & " " & My.Resources.StringResources.enLaFuente & " #" & sources(0).ToString
                End If
            End If
        End If

        'Load the structure values
        actStr.id = act.id
        actStr.name = act.name
        actStr.desc = act.desc
        actStr.info = strOpc
        actStr.mute = Mute_Bool
        actStr.sources = sources
        actStr.zones = zones

        Return actStr
    End Function

    ''' <summary>
    ''' Get the Send UDP command action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Command_UDP
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionCommandUDP(ByVal act As sT_ACTION) As Object
        ' Returns Object: Nothing on a format error, otherwise an sT_Action_Command_UDP. Layout:
        ' type 1004, byte count, port word, four IP bytes, then the command bytes.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim actStr As New sT_Action_Command_UDP
        Dim cmd_bin() As Byte
        Dim cmd_txt As String
        Dim ip_address() As Byte = New Byte() {0, 0, 0, 0}
        Dim is_text_cmd As Boolean

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        ' 11 bytes is the smallest frame: 4 header bytes, 2 for the port, 4 for the IP and 1
        ' command byte.
        If act.action.Length < 11 Then Return Nothing
        ' Only the type, length and port words are swapped. The four IP bytes and the command
        ' bytes are used in the order they are stored.
        For index = 0 To 5 Step 2 'Rotate all 16 bits words
            Array.Reverse(act.action, index, 2)
        Next index

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_SEND_UDP_CMD Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        ' 7 = 2 port bytes + 4 IP bytes + at least one command byte.
        If (arrLength < 7) Then Return Nothing
        Dim port As UInt16
        'Get the params
        port = BitConverter.ToUInt16(act.action, index)
        index += 2
        ' Copy the IP address
        Array.Copy(act.action, index, ip_address, 0, 4)
        index += 4
        ' Everything after the port and IP is the command: arrLength 9 gives three bytes,
        ' cmd_bin(0..2).
        ReDim cmd_bin(((arrLength - 6) - 1))
        ' Copy the command to send
        Array.Copy(act.action, index, cmd_bin, 0, ((arrLength - 6)))

        ' Do the info structure
        strOpc = My.Resources.StringResources.Enviar & " " & My.Resources.StringResources.ComandoUDP & " " & My.Resources.StringResources.aLaIP & " " & ip_address(0).ToString & "." & ip_address(1).ToString & "." & ip_address(2).ToString & "." & ip_address(3).ToString & ", " & My.Resources.StringResources.Puerto & " " & port.ToString
        ' Is this text or binary?
        If (fCheckValidTextByteArray(cmd_bin)) Then ' Is text       
            is_text_cmd = True
            cmd_txt = System.Text.Encoding.ASCII.GetString(cmd_bin)
            strOpc = strOpc & ", command = """ & cmd_txt & """"
        Else ' Is not text
            is_text_cmd = False
            ' For a non-text command the text field holds the resource placeholder, so cmd_bin is
            ' the only copy of the bytes.
            cmd_txt = My.Resources.StringResources.NoASCII
            strOpc = strOpc & ", " & My.Resources.StringResources.NoASCII
        End If

        'Load the structure values
        actStr.id = act.id
        actStr.name = act.name
        actStr.desc = act.desc
        actStr.info = strOpc
        actStr.port = port
        actStr.ip = ip_address
        actStr.cmd_bin = cmd_bin
        actStr.cmd_text = cmd_txt
        actStr.is_text_cmd = is_text_cmd

        Return actStr
    End Function

    ''' <summary>
    ''' Get the Send RS485 command action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Command_RS485
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionCommandRS485(ByVal act As sT_ACTION) As Object
        ' Returns Object: Nothing on a format error, otherwise an sT_Action_Command_RS485. Types
        ' 1005 and 1012 share one layout, and the whole payload after the header is the command.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim actStr As New sT_Action_Command_RS485
        Dim cmd_bin() As Byte
        Dim cmd_txt As String
        Dim is_text_cmd As Boolean
        Dim is_va As Boolean = False

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        ' 5 bytes = 4 header bytes plus at least one command byte.
        If act.action.Length < 5 Then Return Nothing 'Minimo 1 byte de comando
        ' Only the type and length words are swapped; the command bytes after them are copied
        ' exactly as stored.
        Array.Reverse(act.action, 0, 2) 'Type
        Array.Reverse(act.action, 2, 2)  'Length

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT = ACTION_SEND_RS485_PA_CMD Then ' RS485 Principal
            is_va = False
        ElseIf funcT = ACTION_SEND_RS485_VA_CMD Then ' RS485 VA
            is_va = True
        Else
            Return Nothing
        End If

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        If (arrLength < 1) Then Return Nothing

        ReDim cmd_bin((arrLength - 1))
        ' Copy the command to send
        Array.Copy(act.action, index, cmd_bin, 0, ((arrLength)))

        ' Do the info structure
        If (is_va) Then
            strOpc = My.Resources.StringResources.Enviar & " " & My.Resources.StringResources.ComandoRS485VA
        Else
            strOpc = My.Resources.StringResources.Enviar & " " & My.Resources.StringResources.ComandoRS485PA
        End If
        ' Is this text or binary?
        If (fCheckValidTextByteArray(cmd_bin)) Then ' Is text       
            is_text_cmd = True
            cmd_txt = System.Text.Encoding.ASCII.GetString(cmd_bin)
            strOpc = strOpc & ", command = """ & cmd_txt & """"
        Else ' Is not text
            is_text_cmd = False
            cmd_txt = My.Resources.StringResources.NoASCII
            strOpc = strOpc & ", " & My.Resources.StringResources.NoASCII
        End If

        'Load the structure values
        actStr.id = act.id
        actStr.name = act.name
        actStr.desc = act.desc
        actStr.info = strOpc
        actStr.cmd_bin = cmd_bin
        actStr.cmd_text = cmd_txt
        actStr.is_text_cmd = is_text_cmd
        ' Records which of the two type codes was decoded.
        actStr.portVa = is_va

        Return actStr
    End Function

    ''' <summary>
    ''' Get the GPIO action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_GPIO
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionGPIO(ByVal act As sT_ACTION) As Object
        ' Returns Object: Nothing on a format error, otherwise an sT_Action_GPIO. Layout: type
        ' 1006, byte count, a value word, then output words tagged 0x5nnn.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim i As Integer
        Dim actStr As New sT_Action_GPIO
        Dim element As UInt16
        Dim gpio() As Byte = Nothing
        Dim override() As UInt16 = Nothing


        'Empty structure
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 8 Then Return Nothing
        ' Same in-place swap on the caller's array as in the route decoder; it has already
        ' happened if a later check returns Nothing.
        For index = 0 To act.action.Length - 1 Step 2 'Rotate all 16 bits words
            Array.Reverse(act.action, index, 2)
        Next index

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_SET_GPIO Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        If (arrLength < 4) Then Return Nothing
        Dim GpioVal As UInt16
        Dim value As Boolean
        'Get the params
        GpioVal = BitConverter.ToUInt16(act.action, index)
        ' Only 0x0000 to 0x0FFF is accepted; any nonzero value activates and zero deactivates.
        If ((GpioVal And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE) Then Return Nothing

        If GpioVal > 0 Then
            value = 1
        Else
            value = 0
        End If
        index += 2
        ' Words with any other tag are skipped. If none match, gpio and override stay Nothing and
        ' the summary is only the on/off word.
        For i = index To act.action.Length - 1 Step 2
            element = BitConverter.ToUInt16(act.action, i)
            If (element And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_GPIO Then
                element = (element And ACTION_ITEM_INDEX_MASK)
                ' Numbers from 0x1E (30) upward are overrides, stored with 30 subtracted: 0x5020
                ' gives override 2, while 0x5005 gives GPIO 5.
                If element >= ACTION_ITEM_OVERRIDE_OUT_OFFSET Then 'GPIO mayor a 29
                    If override Is Nothing Then 'The array has to be sorted
                        ReDim override(0)
                    Else
                        ReDim Preserve override(override.Length) ' Increase the lenght
                    End If
                    override((override.Length - 1)) = (element - ACTION_ITEM_OVERRIDE_OUT_OFFSET)
                ElseIf element >= ACTION_ITEM_GPIO_PIN_OFFSET Then
                    If gpio Is Nothing Then 'The array has to be sorted
                        ReDim gpio(0)
                    Else
                        ReDim Preserve gpio(gpio.Length) ' Increase the lenght
                    End If
                    gpio((gpio.Length - 1)) = (element - ACTION_ITEM_GPIO_PIN_OFFSET)
                End If
            End If
        Next

        ' Do the info structure
        If value Then
            strOpc = My.Resources.StringResources.Activar
        Else
            strOpc = My.Resources.StringResources.Desactivar
        End If

        If Not gpio Is Nothing Then
            strOpc &= " " & My.Resources.StringResources.GPIO & " #"
            For Each element In gpio
                strOpc &= element.ToString & ", #"
            Next element
            strOpc = strOpc.Substring(0, strOpc.Length - 3)
        End If

        If Not override Is Nothing Then
            strOpc &= " " & My.Resources.StringResources.Override & " #"
            For Each element In override
                strOpc &= element.ToString & ", #"
            Next element
            strOpc = strOpc.Substring(0, strOpc.Length - 3)
        End If

        'Load the structure values
        actStr.id = act.id
        actStr.name = act.name
        actStr.desc = act.desc
        actStr.info = strOpc
        actStr.value = value
        actStr.override = override
        actStr.gpio = gpio

        Return actStr
    End Function

    ''' <summary>
    ''' Get the Play MSG action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Play_Msg
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionPlayMsg(ByVal act As sT_ACTION) As Object
        ' Returns Object: Nothing on a format error, otherwise an sT_Action_Play_Msg. Layout: type
        ' 1007, byte count, two ASCII bytes of message id, a repetition word, and an optional
        ' player-slot word.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim msg_id(1) As Byte
        Dim playerSlot, repetitions As Byte
        Dim loopMode As Boolean
        Dim strMsg As String
        Dim act_struct As New sT_Action_Play_Msg

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 8 Then Return Nothing
        ' Only the header is swapped here. The two message-id bytes keep their stored order, and
        ' the repetition and slot words are swapped further down, once the id has been accepted.
        Array.Reverse(act.action, 0, 2) 'Type
        Array.Reverse(act.action, 2, 2)  'Length

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_PLAY_MSG Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        If (arrLength < 4) Then Return Nothing

        ' Copie el texto ASCII
        Array.Copy(act.action, 4, msg_id, 0, 2)
        ' Get the message code from the ASCII text 
        If fCheckValidTextByteArray(msg_id) Then ' Is text or binary? If text
            strMsg = System.Text.Encoding.ASCII.GetString(msg_id)
        Else
            ' A message id that fails the text check rejects the whole action.
            Return Nothing
        End If

        ' Get Message Repetitions
        Array.Reverse(act.action, 6, 2)
        repetitions = CByte(BitConverter.ToUInt16(act.action, 6))

        ' Zero repetitions means play in a loop with no count.
        If repetitions = 0 Then loopMode = True Else loopMode = False

        ' Che if the player ID exists
        If (act.action.Length >= 10) Then ' Optionals
            Array.Reverse(act.action, 8, 2)
            playerSlot = CByte(BitConverter.ToUInt16(act.action, 8))
        Else
            playerSlot = 1
        End If

        ' Do the info structure
        strOpc = My.Resources.StringResources.ReproducirMsg & " " & strMsg & ", " & My.Resources.StringResources.PlayerSlot.ToLower & " " & playerSlot.ToString & ", "
        If loopMode Then
            strOpc = strOpc & " " & My.Resources.StringResources.Indefinidamente
        Else
            strOpc = strOpc & " x" & repetitions.ToString
        End If

        'Load the structure values
        act_struct.id = act.id
        act_struct.name = act.name
        act_struct.desc = act.desc
        act_struct.info = strOpc
        act_struct.loopMode = loopMode
        act_struct.repetitions = repetitions
        act_struct.msgId = strMsg
        act_struct.playerSlot = playerSlot

        Return act_struct
    End Function

    ''' <summary>
    ''' Get the Delay action info from the received structure
    ''' </summary>
    ''' <param name="act">Action to revise.</param>
    ''' <returns>If the format is correct and the decoding is succefull returns a structure type sT_Action_Delay
    ''' containing the action information. If is not correct, returns nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function fDecodeActionDelay(ByVal act As sT_ACTION) As Object
        ' Returns Object: Nothing on a format error, otherwise an sT_Action_Delay. Layout: type
        ' 1008, byte count, then hours, minutes and seconds words. Example: 00 01 00 1E 00 00
        ' gives 1 h, 30 min, 0 s.
        Dim index As Integer
        Dim funcT As UInt16
        Dim strOpc As String
        Dim hour_delay As UInt16
        Dim min_delay As UInt16
        Dim sec_delay As UInt16
        Dim act_struct As New sT_Action_Delay

        'Empty structure
        If act.action Is Nothing Then Return Nothing
        If act.action.Length < 10 Then Return Nothing
        ' Same in-place swap on the caller's array as in the route decoder; it has already
        ' happened if a later check returns Nothing.
        For index = 0 To act.action.Length - 1 Step 2 'Rotate all 16 bits words
            Array.Reverse(act.action, index, 2)
        Next index

        'Check the action typo --> If not, exit
        index = 0
        funcT = BitConverter.ToUInt16(act.action, index)
        index += 2
        If funcT <> ACTION_DELAY Then Return Nothing

        ' Get correct array output sizes
        Dim arrLength As UInt16
        arrLength = BitConverter.ToUInt16(act.action, index)
        index += 2
        If (arrLength + 4) <> act.action.Length Then Return Nothing 'Si el largo de la trama no es correcto --> Salir
        ' All three words are required. Bytes after the seconds word are ignored, and no value is
        ' range-checked.
        If (arrLength < 6) Then Return Nothing

        ' Get the delay values
        hour_delay = BitConverter.ToUInt16(act.action, index)
        index += 2
        min_delay = BitConverter.ToUInt16(act.action, index)
        index += 2
        sec_delay = BitConverter.ToUInt16(act.action, index)
        index += 2

        ' Do the info structure
        strOpc = My.Resources.StringResources.Retardo & " " & hour_delay.ToString & " " & My.Resources.StringResources.Hora & ", " & min_delay.ToString & " " & My.Resources.StringResources.Minuto & ", " & sec_delay.ToString & " " & My.Resources.StringResources.Segundo

        'Load the structure values
        act_struct.id = act.id
        act_struct.name = act.name
        act_struct.desc = act.desc
        act_struct.info = strOpc
        act_struct.hours = hour_delay
        act_struct.minutes = min_delay
        act_struct.seconds = sec_delay

        Return act_struct
    End Function

#End Region

End Class
