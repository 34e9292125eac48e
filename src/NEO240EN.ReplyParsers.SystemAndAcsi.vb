' Parses reply frames from the device into the shared `neo` model and keeps the version table
' NEO240EN_DATA_VERSION_IN_DLL in step with NEO240EN_DATA_VERSION_IN_NEO. Each procesa_ handler
' starts a cursor at NEO240EN_COMMAND_HEADER_SIZE and reads the payload in order. Before
' BitConverter turns a two-byte field into a number, the handler reverses it in place in the
' caller's buffer, so big-endian wire order reads correctly on a little-endian host. A handler
' writes its slot's version only after it has applied the data. The ACSI button, installed-event
' and installed-preset handlers work through their tables one reply at a time: while a per-item
' version lags, they ask for the first stale item again. procesa_ZM_Extra_Info reads a local file
' instead of a frame and merges names into the zone manager tables under
' ZMExtraInfoControl.semaphore. It may then re-encode the tables and send them back to the device.
Imports NAudio
Imports NAudio.Wave
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets

Partial Public Class NEO240EN

    Dim v As Integer

#Region "NEO 240 MSG"



    ''' <summary>
    ''' Applies one ACSI device's button-to-zone map. With On Error Resume Next, a failing statement
    ''' is skipped and parsing continues, so a bad frame can leave a device partly updated.
    ''' </summary>
    Private Sub procesa_ACSI_Buttons_Response(ByRef command() As Byte)
        On Error Resume Next

        Dim r As Byte
        Dim boardMask As Byte
        Dim mask As Byte

        Dim udr As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim dataVer As Int16


        Dim stOk As Boolean = True
        Dim tmp16(1) As Byte

        ' The frame is applied only once the device table is in step with the device's, as
        ' foGetAcsiButtonConfig requires before asking. Otherwise it is ignored.
        If NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_DEVICES) <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_DEVICES) Then Exit Sub

        ' With no device table there is nothing to fill, so the buttons slot is marked in sync and
        ' the frame is dropped.
        If neo.acsi.devices Is Nothing Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_BUTTONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_BUTTONS)
            Exit Sub
        End If

        If neo.acsi.devices.Length <= 0 Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_BUTTONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_BUTTONS)
            Exit Sub
        End If

        Dim reqLen As Integer
        ' Version, address and board mask (3 bytes), then 8 main-board buttons × 8 zones × 2 bytes
        ' (128), then 8 extension boards × 8 buttons × 8 zones × 2 bytes (1024): 1155 bytes in all
        ' after the header.
        reqLen = 1 + 1 + 1 + 8 * 8 * 2 + 8 * 8 * 8 * 2
        If (command.Length - NEO240EN_COMMAND_HEADER_SIZE) < reqLen Then
            Exit Sub
        End If

        dataVer = command(udr) : udr += 1
        r = command(udr) : udr += 1
        If r < 1 Or r > neo.acsi.devices.Length Then Exit Sub 'Revisa el rango el acsi recibido por la NEO

        boardMask = command(udr) : udr += 1
        ' The wire address is one-based and the table index zero-based, so r = 3 fills devices(2).
        Dim addr As Byte = r - 1

        ' Only a device of type HMI_PLUS has a main board; for any other type the main-board zones
        ' are still read below but the board is marked absent.
        neo.acsi.devices(addr).mainBoard.present = neo.acsi.devices(addr).type = ACSI_DEVICE_TYPES.HMI_PLUS

        ' r is reused as a bit index. Bit r of boardMask marks extension board r present, so boardMask = 5
        ' marks boards 0 and 2.
        For r = 0 To 7
            mask = (1 << r)
            neo.acsi.devices(addr).extBoard(r).present = (mask And boardMask) > 0
        Next

        Dim btnIndex As Integer
        Dim zoneIndex As Integer


        For btnIndex = 0 To 7

            ' Each button gets a fresh array of 8 zone ids, so nothing from an earlier reply
            ' survives.
            ReDim neo.acsi.devices(addr).mainBoard.btn(btnIndex).zoneId(7)

            For zoneIndex = 0 To 7
                ' Each zone id is two big-endian bytes; reversing the copied pair lets
                ' BitConverter read bytes 00 05 as zone 5.
                Array.Copy(command, udr, tmp16, 0, tmp16.Length) : udr += tmp16.Length
                Array.Reverse(tmp16)

                'Correccion de posiciones
                neo.acsi.devices(addr).mainBoard.btn(btnIndex).zoneId(zoneIndex) = BitConverter.ToUInt16(tmp16, 0)
            Next

        Next

        Dim i As Integer
        Dim b As Integer


        For i = 0 To 7
            For b = 0 To 7

                ' Extension-board data follows the main board with the same layout, board i then
                ' button b. All 8 boards are read whether or not boardMask marks them present,
                ' because the frame always carries all of them.
                ReDim neo.acsi.devices(addr).extBoard(i).btn(b).zoneId(7)

                For zoneIndex = 0 To 7
                    Array.Copy(command, udr, tmp16, 0, tmp16.Length) : udr += tmp16.Length
                    Array.Reverse(tmp16)

                    'Correccion de posiciones
                    neo.acsi.devices(addr).extBoard(i).btn(b).zoneId(zoneIndex) = BitConverter.ToUInt16(tmp16, 0)

                Next
            Next
        Next

        ' The per-device version drives the check below, which walks the installed devices one
        ' reply at a time.
        neo.acsi.devices(addr).btnDataVersion = dataVer
        stOk = True

        ' The first installed device whose button version differs from the device's is requested
        ' again and the slot is left unchanged. Only when every installed device matches does the
        ' slot take the reply's version.
        For Each dev As sNEO240EN_ACSI_DEVICES_TABLE_INFO In neo.acsi.devices
            If dev.installed And dev.btnDataVersion <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_BUTTONS) Then
                stOk = False
                foGetAcsiButtonConfig(dev.addr)
                Exit For
            End If
        Next

        If stOk Then
            'Versión de timbres recibida correctamente
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_BUTTONS) = dataVer
        End If

    End Sub

    ''' <summary>
    ''' Fills neo.acsi.firmwareFiles from a list of NUL-terminated names. The list is kept to names
    ''' that end in .bin and begin with "v".
    ''' </summary>
    Private Sub procesa_ACSI_Firmware_Files(ByRef command() As Byte)
        On Error Resume Next

        Dim files As Int16
        Dim f As Integer
        Dim fileLen As Int16
        Dim udr As UInt16 = NEO240EN_COMMAND_HEADER_SIZE '8   'ultimo data read
        Dim currentFwFile As String
        Dim counter As Int16 = 0

        Dim fwFileExtension As String = ".bin"


        If (command.Length - NEO240EN_COMMAND_HEADER_SIZE) < 2 Then
            'Es una pedido hacia el SIME
            foGetAcsiFirmwareFiles()
            Exit Sub
        End If

        ' The reversal is done in the command buffer itself, so parsing the same buffer twice
        ' would read the count byte-swapped.
        Array.Reverse(command, udr, 2)
        Dim fileCount As Integer = BitConverter.ToUInt16(command, udr) : udr += 2

        '   Cada nombre ocupa al menos su terminador '\0'
        If fileCount > command.Length - udr Then fileCount = command.Length - udr
        ' The clamp keeps the loop inside the buffer: a declared count of 500 with 20 bytes left
        ' becomes 20.
        files = fileCount

        ' Sized for the declared count and trimmed to the accepted names at the end. A count of 0
        ' gives an empty array.
        ReDim neo.acsi.firmwareFiles(files - 1)

        For f = 0 To files - 1

            If udr >= command.Length Then Exit For

            fileLen = 0

            ' Scans to the terminator. If the buffer ends first, fileLen stops at command.Length -
            ' udr, so an unterminated last name runs to the end of the frame.
            Do While (command(udr + fileLen) <> 0)
                fileLen += 1
                '   Prevent Overflow
                If (udr + fileLen) >= command.Length Then
                    Exit Do
                End If
            Loop

            currentFwFile = System.Text.Encoding.ASCII.GetString(command, udr, fileLen)

            ' Both checks ignore case: "V1_0.BIN" is accepted and "boot.bin" is not.
            If Path.GetExtension(currentFwFile).ToLower = fwFileExtension AndAlso currentFwFile.Trim.ToLower.Substring(0, 1) = "v" Then

                neo.acsi.firmwareFiles(counter).fileName = System.Text.Encoding.ASCII.GetString(command, udr, fileLen)
                ' The version is the text before the first dot, with underscores turned into dots:
                ' "v1_2_3.bin" gives "v1.2.3".
                neo.acsi.firmwareFiles(counter).fwVer = neo.acsi.firmwareFiles(counter).fileName.Substring(0, neo.acsi.firmwareFiles(counter).fileName.IndexOf("."))
                neo.acsi.firmwareFiles(counter).fwVer = neo.acsi.firmwareFiles(counter).fwVer.Replace("_", ".")

                counter += 1
            End If

            ' Skips the name and its terminator to reach the next name.
            udr += fileLen + 1
        Next

        ' Drops the unused tail, leaving an empty array when no name qualified.
        ReDim Preserve neo.acsi.firmwareFiles(counter - 1)

    End Sub


    ''' <summary>
    ''' Decodes the 16-bit system status word into neo.systemStatus and raises events when ACSI mode
    ''' or the emergency state changes.
    ''' </summary>
    Private Sub procesa_System_Status_Flags(ByRef command() As Byte)

        Dim emgWasActive As Boolean
        Dim ACSIModeIsActive As Boolean

        Dim actStates As UInt16
        Dim udr As UInt16 = NEO240EN_COMMAND_HEADER_SIZE '8   'ultimo data read

        Dim dataVer As UInt16 = Convert.ToUInt16(command(udr)) : udr += 1


        ' After the version byte, two status bytes must follow.
        If (command.Length - udr) < 2 Then Exit Sub

        Array.Reverse(command, udr, 2)

        actStates = BitConverter.ToUInt16(command, udr)

        ' The previous emergency state is saved before decoding, so a change can be detected and
        ' reported once the version is stored.
        emgWasActive = neo.systemStatus.EMG_Active

        ' Each flag is true when its SYSTEM_FLAGS bit is set in the word; a word with only
        ' SYS_STATUS_FLT set clears every other flag.
        neo.systemStatus.EMG_Active = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG) <> 0
        neo.systemStatus.FLT_Active = (actStates And SYSTEM_FLAGS.SYS_STATUS_FLT) <> 0
        neo.systemStatus.DIS_Active = (actStates And SYSTEM_FLAGS.SYS_STATUS_DIS) <> 0
        neo.systemStatus.Test_Mode = (actStates And SYSTEM_FLAGS.SYS_STATUS_TEST_MODE) <> 0
        neo.systemStatus.EMG_From_FR = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_FROM_FR) <> 0
        neo.systemStatus.EMG_From_ECI = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_FROM_ECI) <> 0
        neo.systemStatus.EMG_From_Event = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_FROM_EVENT) <> 0
        neo.systemStatus.EMG_From_NET = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_FROM_NET) <> 0
        neo.systemStatus.EMG_Source_EMIC = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_SOURCE_EMIC_ACTIVE) <> 0
        neo.systemStatus.EMG_Source_EVAC = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_SOURCE_EVAC_ACTIVE) <> 0
        neo.systemStatus.EMG_Source_ALERT = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_SOURCE_ALERT_ACTIVE) <> 0
        neo.systemStatus.EMG_Beep_Active = (actStates And SYSTEM_FLAGS.SYS_STATUS_EMG_BEEP_PLAYING) <> 0
        neo.systemStatus.FLT_Beep_Active = (actStates And SYSTEM_FLAGS.SYS_STATUS_FLT_BEEP_PLAYING) <> 0
        neo.systemStatus.Record_Playing = (actStates And SYSTEM_FLAGS.SYS_STATUS_RECORD_PLAYING) <> 0

        If ((actStates) And SYSTEM_FLAGS.SYS_STATUS_ACSI_ACTIVE) <> 0 Then
            ACSIModeIsActive = True
        Else
            ACSIModeIsActive = False
        End If

        ' The event fires only on a change and carries the device IP as text. It fires before the
        ' version slot is updated, whereas the emergency event below fires after.
        If ACSIModeIsActive <> neo.systemStatus.ACSI_Mode Then
            neo.systemStatus.ACSI_Mode = ACSIModeIsActive

            RaiseEvent evAcsiModeChanged(myIpToText(neo.ethConfig.ip), ACSIModeIsActive)
        End If


        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.SYSTEM_FLAGS) = dataVer

        If emgWasActive <> neo.systemStatus.EMG_Active Then
            RaiseEvent evEMGStatusChanged(myIpToText(neo.ethConfig.ip), neo.systemStatus.EMG_Active)
        End If
    End Sub

    ''' <summary>
    ''' Expands the payload into one boolean per bit, least significant bit first: errorsVector(8*m
    ''' + n) is bit n of payload byte m, so a first byte of 0x05 sets entries 0 and 2. A frame of
    ''' exactly the header size gives an empty array; a shorter one leaves errorsVector as Nothing.
    ''' </summary>
    Private Sub procesa_System_Errors_Vector(ByRef command() As Byte)
        Dim bitMask As Byte = 1
        If command.Length < NEO240EN_COMMAND_HEADER_SIZE Then
            errorsVector = Nothing
            Exit Sub
        End If

        ReDim errorsVector(((command.Length - NEO240EN_COMMAND_HEADER_SIZE) * 8) - 1)

        Dim k As Integer = 0

        For b As Integer = NEO240EN_COMMAND_HEADER_SIZE To command.Length - 1
            For n As Integer = 0 To 7
                bitMask = (1 << n)
                errorsVector(k) = ((bitMask And command(b)) <> 0)
                k += 1
            Next
        Next
    End Sub
#End Region

#Region "SIME240EN"
#End Region

#Region "Zone Manager"
#End Region

#Region "NEO VOLUME SETTINGS SECTION"
#End Region

#Region "NEO Events Section"
#End Region

#Region "NEO Serial Ports Section"
    Private Sub procesa_Serial_Ports_Config(ByRef command() As Byte)
        Dim udr As UInt16 = NEO240EN_COMMAND_HEADER_SIZE '8   'ultimo data read
        Dim dataVer As UInt16 = Convert.ToUInt16(command(udr)) : udr += 1

        ' Ten bytes follow the version, five per port in the order mode, parity, stop bits, baud
        ' rate and Vcc mode. Raw byte codes are stored without conversion.
        If (command.Length - udr) < 10 Then Exit Sub

        neo.serialPorts.PA.mode = command(udr) : udr += 1
        neo.serialPorts.PA.parity = command(udr) : udr += 1
        neo.serialPorts.PA.stopBits = command(udr) : udr += 1
        neo.serialPorts.PA.baud_rate = command(udr) : udr += 1
        neo.serialPorts.PA.workingInVccMode = command(udr) : udr += 1

        neo.serialPorts.VA.mode = command(udr) : udr += 1
        neo.serialPorts.VA.parity = command(udr) : udr += 1
        neo.serialPorts.VA.stopBits = command(udr) : udr += 1
        neo.serialPorts.VA.baud_rate = command(udr) : udr += 1
        neo.serialPorts.VA.workingInVccMode = False : udr += 1 'No se usa para VA.workingInVccMode pero para no romper se deja.

        ' Set only after the VA fields, because the length check above guarantees every field was
        ' present.
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.SERIAL_PORTS) = dataVer

    End Sub
#End Region

#Region "NEO VCC Devices Section"
    ''' <summary>
    ''' Builds neo.vcc from 8 zone slots plus a description for each used slot. On Error GoTo TheEnd
    ''' sends any runtime error to the cleanup, which skips the version update.
    ''' </summary>
    Private Sub procesa_VCC_Devices_Config(ByRef command() As Byte)
        On Error GoTo TheEnd
        Dim udr As UInt16 = NEO240EN_COMMAND_HEADER_SIZE '8   'ultimo data read

        Dim zones(7) As UInt16
        Dim descriptions(7) As String
        Dim activeDevices As Integer = 0
        Dim strLen As Integer
        Dim dataVer As UInt16
        ' The version byte plus 8 two-byte zone ids. The descriptions that follow are not counted,
        ' because their length is variable.
        Dim reqLen As Integer = 8 * 2 + 1
        Dim i As Integer
        Dim j As Integer
        Dim rawStr() As Byte

        If (command.Length - udr) < reqLen Then Exit Sub

        dataVer = Convert.ToUInt16(command(udr)) : udr += 1

        'Lee los UInt16 del pack
        For i = 0 To 7 'ZoneCounter
            Array.Reverse(command, udr, 2)
            zones(i) = BitConverter.ToUInt16(command, udr)
            ' A zone id of 0 marks the slot unused; only nonzero slots have a description in the
            ' frame.
            If zones(i) <> 0 Then activeDevices += 1
            udr += 2
        Next

        'Lee los strings
        If activeDevices > 0 Then
            ' Descriptions appear in slot order, one per used slot, each terminated by NUL.
            For i = 0 To 7 'ZoneCounter
                If zones(i) = 0 Then Continue For
                If udr >= command.Length Then Exit For
                ' Copies the whole rest of the frame, then cuts it at the first NUL.
                ReDim rawStr(command.Length - udr - 1)
                Array.Copy(command, udr, rawStr, 0, rawStr.Length)
                For strLen = 0 To rawStr.Length - 1
                    If rawStr(strLen) = &H0 Then
                        'Necesito dejar el string justo/sin '\0'.
                        Exit For
                    End If
                Next
                ' Trims only when a NUL was found. A description with no terminator runs to the
                ' end of the frame, and a NUL at the first byte gives an empty string.
                If strLen < rawStr.Length Then ReDim Preserve rawStr(strLen - 1)
                descriptions(i) = Encoding.ASCII.GetString(rawStr)
                ' ASCII decoding yields one character per byte, so the string length plus 1 is
                ' exactly the bytes consumed, terminator included.
                udr += descriptions(i).Length + 1
            Next
        End If


        If activeDevices = 0 Then
            neo.vcc = Nothing
        Else
            'Desperdicio espacio por no elegantes reallocations
            ReDim neo.vcc(activeDevices - 1)

            j = 0

            For i = 0 To 7
                If (zones(i) <> 0) Then
                    neo.vcc(j).addr = CByte(i)
                    neo.vcc(j).zoneId = zones(i)
                    neo.vcc(j).info = descriptions(i)
                    j += 1
                End If
            Next

        End If
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.VCC_DEVICES) = dataVer
' Reached both after a normal parse and after an error. The version slot is written only on the
' normal path above.
TheEnd:
        descriptions = Nothing
        zones = Nothing
    End Sub
#End Region

#Region "NEO VCC DTMF Keys Section"

#End Region

#Region "NEO VCC Mix Section"
#End Region

#Region "NEO VCC Zones Section"
#End Region

    ''' <summary>
    ''' Merges the names and descriptions in the local extra-info file into sources (S), outputs (O)
    ''' and zones (Z), filling defaults for anything missing. When something was missing or wrong on
    ''' firmware 124 or later and the connection is not from SIME, the tables are re-encoded and
    ''' sent back. Otherwise the slot is marked in sync. The Err path deletes the file, releases the
    ''' semaphore if held and sets the slot to -1.
    ''' </summary>
    Private Sub procesa_ZM_Extra_Info()
        On Error GoTo Err

        Dim tmpId As String
        Dim tmpNameArray() As Char

        Dim tmpName As String
        Dim tmpDesc As String
        Dim dctAux As New Dictionary(Of String, String)
        Dim dctAux2 As New Dictionary(Of String, String)

        Dim error0 As Boolean = False
        Dim containError As Boolean = False
        Dim containsSourceNames As Boolean = False
        Dim containsZoneNames As Boolean = False
        Dim containsOutputNames As Boolean = False

        Dim tmpZoneOrSField As UInt16
        Dim headerRest As String

        Dim tmpAudioAndZoneVer As Integer
        Dim tmpFileVer As Integer
        Dim tmpItemsCount As Integer
        Dim i As Integer
        Dim j As Integer
        Dim cachedIndex As Integer

        Dim cadena As String
        Dim vector() As String
        Dim LockSemaphoreTaken As Boolean = False

        Dim maxSources As UInt16
        Dim maxOutputs As UInt16
        Dim maxZones As UInt16

        ' Counts CobraNet-range sources actually present, used to tell file entries beyond them.
        Dim originalSourceCount As UInt16
        ' Counts of skipped '@' lines per type; later ids of that type are shifted down by these
        ' counts.
        Dim skippedOutputs As Int16 = 0
        Dim skippedZones As Int16 = 0

        Dim ZoneManagerChar As String
        Dim fieldNumber As Integer

        Dim removedFields As UInt16

        Dim foundField As Boolean = False

        If File.Exists(Path.Combine(workingPath, ZM_EXTRA_INFO_LOCAL_FILENAME)) = False Then
            Exit Sub
        End If

        ' While names are queued or being sent, the file is left in place so a later call can
        ' apply it.
        If ZMExtraInfoControl.changes2send Or ZMExtraInfoControl.sending Then
            '   Pueden estar activas las operaciones de Change (get) o + SetNewInfo
            Exit Sub
        End If

        ' The device info, outputs and zones must be current, because their lengths decide which
        ' file ids are in range.
        If Not CheckParamIsOnDate(NEO_DATA_VERSIONS.NEO_DEVICE_INFO) Or Not CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_OUTPUTS) Or Not CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_ZONES) Then
            Exit Sub
        End If

        '   Level 1
        vector = System.IO.File.ReadAllLines(Path.Combine(workingPath, ZM_EXTRA_INFO_LOCAL_FILENAME))

        If vector Is Nothing Then Exit Sub
        If vector.Length < 1 Then Exit Sub


        ' From SIME, outputs are not handled (maximum 0) and zones come from sime_info. Otherwise
        ' every maximum comes from neo.zm.
        If ConnectedFromSime Then

            maxOutputs = 0
            If neo.zm.sources Is Nothing Then
                maxSources = 0
            Else
                maxSources = neo.zm.sources.Length
            End If


            If neo.sime_info.zones Is Nothing Then
                maxZones = 0
            Else
                maxZones = neo.sime_info.zones.Length
            End If
        Else
            If neo.zm.sources Is Nothing Then
                maxSources = 0
            Else
                maxSources = neo.zm.sources.Length
            End If
            If neo.zm.sources_cn Is Nothing Then
                originalSourceCount = 0
            Else

                originalSourceCount = 0

                ' Counts ids from ZONE_MANAGER_FIRST_SOURCE_COBRANET up to, but not including,
                ' ZONE_MANAGER_FIRST_SOURCE_HIDDEN.
                For Each item As sT_SOURCE_CN_STATUS In neo.zm.sources_cn
                    If item.id >= ZONE_MANAGER_FIRST_SOURCE_COBRANET And item.id < ZONE_MANAGER_FIRST_SOURCE_HIDDEN Then
                        originalSourceCount += 1
                    End If
                Next
            End If

            If neo.zm.outputs Is Nothing Then
                maxOutputs = 0
            Else
                maxOutputs = neo.zm.outputs.Length
            End If

            If neo.zm.zones Is Nothing Then
                maxZones = 0
            Else
                maxZones = neo.zm.zones.Length
            End If
        End If

        '   Level 2           
        headerRest = vector(0).ToUpper.Replace("ITEMS", "I")
        headerRest = headerRest.Substring(headerRest.IndexOf("=") + 1)


        cadena = headerRest.Substring(0, headerRest.IndexOf("=") - 1)
        headerRest = headerRest.Substring(headerRest.IndexOf("=") + 1)
        If Int32.TryParse(cadena, tmpFileVer) = False Then GoTo Err

        cadena = headerRest.Substring(0, headerRest.IndexOf("=") - 1)
        headerRest = headerRest.Substring(headerRest.IndexOf("=") + 1)
        If Int32.TryParse(cadena, tmpAudioAndZoneVer) = False Then GoTo Err
        '   Level 2

        If Int32.TryParse(headerRest, tmpItemsCount) = False Then GoTo Err
        '   Level 2
        If tmpFileVer <> 1 Or ((tmpAudioAndZoneVer <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ZM_EXTRA_INFO)) And tmpAudioAndZoneVer <> 0) And neo.deviceInfo.etxFwVer < 124 Then
            '       El archivo no fue creado por esta versión, o el SIME y la NEO tienen distinta versión de Audio.
            foSetZmExtraInfoInitRequest()
            GoTo Err
        End If
        '   Level 1
        For i = 1 To vector.Length - 1
            ' Fixed layout: type letter at 0, four-character id at 1–4, name at 6–37 (32
            ' characters), description at 39–102 (64 characters), hence at least 103 characters.
            If vector(i).Length < 103 Then GoTo Err 'Level 2
            '---------------------------------------------------
            '   Line found here has the correct size
            '---------------------------------------------------
            ZoneManagerChar = vector(i).Substring(0, 1)
            If "SOZ".IndexOf(ZoneManagerChar) < 0 Then 'Level 2
                'No se encontró el char de la línea actual
                GoTo Err
            End If

            '   La medida es la correcta y SOZ
            tmpId = vector(i).Substring(1, 4)
            '   Arma el id con formato (S0001,O0006,Z0053)

            If Int32.TryParse(tmpId, fieldNumber) = False Then 'Level 2
                ' A non-numeric id containing '@' is skipped and shifts later Z or O numbers down
                ' by one. Any other non-numeric id rejects the whole file.
                If tmpId.Contains("@") = False Then 'Level 2
                    GoTo Err
                End If

                If ZoneManagerChar = "Z" Then
                    skippedZones += 1
                ElseIf ZoneManagerChar = "O" Then
                    skippedOutputs += 1
                End If
                containError = True
                Continue For 'Level 2
            End If

            If fieldNumber = 0 Then
                containError = True
                Continue For 'Level 2
            End If


            ' Names and descriptions are NUL-padded to their width and cut at the first NUL.
            tmpName = vector(i).Substring(6, 32)
            tmpNameArray = tmpName.ToCharArray()
            For j = 0 To tmpNameArray.Length - 1
                If tmpNameArray(j) = ControlChars.NullChar Then
                    tmpName = tmpName.Substring(0, j)
                    Exit For
                End If
            Next

            tmpDesc = vector(i).Substring(39, 64)
            tmpNameArray = tmpDesc.ToCharArray()
            For j = 0 To tmpNameArray.Length - 1
                If tmpNameArray(j) = ControlChars.NullChar Then
                    tmpDesc = tmpDesc.Substring(0, j)
                    Exit For
                End If
            Next

            If ZoneManagerChar = "S" Then

                ' Plain sources in 1..maxSources jump straight to storing. Out-of-range ones are
                ' flagged and dropped, so the file will be rewritten.
                If fieldNumber < ZONE_MANAGER_FIRST_SOURCE_COBRANET Then

                    If (fieldNumber >= 1 And fieldNumber <= maxSources) Then
                        GoTo WhereZoneManagerIsFound
                    Else
                        '   Este caso contempla las retrocompatibilidades
                        '   y cuando en la duplicación el SIME MASTER no
                        '   tiene instalado todas las placas CNs

                        containsSourceNames = True
                    End If
                    Continue For
                Else
                    ' CobraNet sources beyond those present are flagged, but still stored when
                    ' their id is at most 73.
                    If (fieldNumber - ZONE_MANAGER_FIRST_SOURCE_COBRANET + 1) > originalSourceCount Then
                        containsSourceNames = True
                        If fieldNumber >= ZONE_MANAGER_FIRST_SOURCE_COBRANET And fieldNumber <= 73 Then
                        Else
                            Continue For
                        End If
                    End If
                End If
            ElseIf ZoneManagerChar = "O" Then
                ' After two '@' output lines, O0010 is stored as O0008. Out-of-range outputs are
                ' flagged and kept only within 1..1024; zones below follow the same rule up to
                ' ZM_MAX_ZONES_COUNT.
                fieldNumber -= skippedOutputs
                If fieldNumber < 1 Or fieldNumber > maxOutputs Then
                    containsOutputNames = True
                    If fieldNumber >= 1 And fieldNumber <= 1024 Then
                    Else
                        Continue For
                    End If
                End If
            ElseIf ZoneManagerChar = "Z" Then
                fieldNumber -= skippedZones
                If fieldNumber < 1 Or fieldNumber > maxZones Then
                    containsZoneNames = True
                    If fieldNumber >= 1 And fieldNumber <= ZM_MAX_ZONES_COUNT Then
                    Else
                        Continue For
                    End If
                End If
            End If

WhereZoneManagerIsFound:
            '           Primera columna convertida a ID
            tmpId = String.Concat(ZoneManagerChar, fieldNumber.ToString("D4"))

            ' The first line with a given key wins; a duplicate only sets error0, which forces a
            ' rewrite.
            If dctAux.ContainsKey(tmpId) Then 'Level 2
                error0 = True
            Else
                dctAux.Add(tmpId, tmpName)
                dctAux2.Add(tmpId, tmpDesc)
            End If
        Next

        ' Held while the model tables are written; LockSemaphoreTaken tells Err whether it must
        ' release it.
        ZMExtraInfoControl.semaphore.WaitOne()
        LockSemaphoreTaken = True

        removedFields = 0

        If Not neo.zm.sources Is Nothing Then
            For i = 0 To neo.zm.sources.Length - 1

                If neo.zm.sources(i).id < 1 Then Continue For

                tmpId = String.Concat("S", neo.zm.sources(i).id.ToString("0000"))

                If dctAux.ContainsKey(tmpId) Then
                    neo.zm.sources(i).name = dctAux.Item(tmpId)
                    neo.zm.sources(i).desc = dctAux2.Item(tmpId)
                Else
                    ' A source absent from the file gets its default name as both name and
                    ' description, and is flagged so the rewritten file will include it.
                    neo.zm.sources(i).name = fsGetDefaultSourceName(neo.zm.sources(i).id)
                    neo.zm.sources(i).desc = neo.zm.sources(i).name
                    containsSourceNames = True
                End If
            Next
        End If

        If ConnectedFromSime Then

            If neo.sime_info.zones IsNot Nothing Then

                For i = 0 To neo.sime_info.zones.Length - 1

                    If neo.sime_info.zones(i).id < 1 Then Continue For

                    ' removedZones lists file ids that no longer exist. The offset grows past each
                    ' one, so with removedZones {3}, zone 3 is looked up as Z0004 and zone 4 as
                    ' Z0005.
                    tmpZoneOrSField = neo.sime_info.zones(i).id + removedFields
                    If ZMExtraInfoControl.removedZones.Length > 0 Then
                        'Has removed fields before me
                        While Array.IndexOf(ZMExtraInfoControl.removedZones, tmpZoneOrSField) >= 0
                            containError = True
                            removedFields += 1
                            tmpZoneOrSField = neo.sime_info.zones(i).id + removedFields
                        End While
                    End If


                    tmpId = String.Concat("Z", tmpZoneOrSField.ToString("0000"))

                    If dctAux.ContainsKey(tmpId) Then
                        neo.sime_info.zones(i).name = dctAux.Item(tmpId)
                        neo.sime_info.zones(i).desc = dctAux2.Item(tmpId)

                    Else
                        neo.sime_info.zones(i).name = fsGetDefaultZoneName(neo.sime_info.zones(i).id)
                        neo.sime_info.zones(i).desc = neo.sime_info.zones(i).name
                        containsZoneNames = True
                    End If
                Next
            End If

        Else
            removedFields = 0
            If Not neo.zm.sources_cn Is Nothing Then

                For i = 0 To neo.zm.sources_cn.Length - 1

                    ' Only CobraNet sources with ids up to 100 are matched here; others keep their
                    ' current names.
                    If neo.zm.sources_cn(i).id >= ZONE_MANAGER_FIRST_SOURCE_COBRANET And neo.zm.sources_cn(i).id <= 100 Then
                        tmpZoneOrSField = neo.zm.sources_cn(i).id + removedFields
                        If ZMExtraInfoControl.removedSources.Length > 0 Then
                            'Has removed fields before me
                            While Array.IndexOf(ZMExtraInfoControl.removedSources, tmpZoneOrSField) >= 0
                                containError = True
                                removedFields += 1
                                tmpZoneOrSField = neo.zm.sources_cn(i).id + removedFields
                            End While
                        End If

                        tmpId = String.Concat("S", tmpZoneOrSField.ToString("0000"))

                        If dctAux.ContainsKey(tmpId) Then

                            neo.zm.sources_cn(i).name = dctAux.Item(tmpId)
                            neo.zm.sources_cn(i).desc = dctAux2.Item(tmpId)

                        Else

                            ' A source missing from the file can take a cached new name.
                            ' foundField then keeps the cache and forces the file to be resent.
                            If ZMExtraInfoControl.newSourcesInfoId.Length > 0 Then
                                'Checks the cached names
                                cachedIndex = Array.IndexOf(ZMExtraInfoControl.newSourcesInfoId, tmpZoneOrSField)
                                If cachedIndex >= 0 Then
                                    neo.zm.sources_cn(i).name = ZMExtraInfoControl.newSourcesInfoName(cachedIndex)
                                    neo.zm.sources_cn(i).desc = ZMExtraInfoControl.newSourcesInfoDesc(cachedIndex)
                                    foundField = True
                                    Continue For
                                End If
                            End If

                            neo.zm.sources_cn(i).name = fsGetDefaultSourceName(neo.zm.sources_cn(i).id)
                            neo.zm.sources_cn(i).desc = neo.zm.sources_cn(i).name
                            containsSourceNames = True
                        End If
                    End If
                Next
            End If

            removedFields = 0
            If Not neo.zm.outputs Is Nothing Then
                For i = 0 To neo.zm.outputs.Length - 1
                    If neo.zm.outputs(i).id < 1 Then Continue For

                    tmpZoneOrSField = neo.zm.outputs(i).id + removedFields
                    '     Está agregada porque puede que no esté instalada
                    If ZMExtraInfoControl.removedOutputs.Length > 0 Then
                        '           Has removed fields before me
                        While Array.IndexOf(ZMExtraInfoControl.removedOutputs, tmpZoneOrSField) >= 0
                            containError = True
                            removedFields += 1
                            tmpZoneOrSField = neo.zm.outputs(i).id + removedFields
                        End While
                    End If

                    tmpId = String.Concat("O", tmpZoneOrSField.ToString("0000"))

                    If dctAux.ContainsKey(tmpId) Then
                        neo.zm.outputs(i).name = dctAux.Item(tmpId)
                        neo.zm.outputs(i).desc = dctAux2.Item(tmpId)

                    Else


                        neo.zm.outputs(i).name = fsGetDefaultOutputName(neo.zm.outputs(i).id)
                        neo.zm.outputs(i).desc = neo.zm.outputs(i).name
                        containsOutputNames = True
                    End If
                Next i
            End If

            removedFields = 0
            If Not neo.zm.zones Is Nothing Then
                For i = 0 To neo.zm.zones.Length - 1
                    If neo.zm.zones(i).id < 1 Then Continue For

                    tmpZoneOrSField = neo.zm.zones(i).id + removedFields
                    If ZMExtraInfoControl.removedZones.Length > 0 Then
                        'Has removed fields before me
                        While Array.IndexOf(ZMExtraInfoControl.removedZones, tmpZoneOrSField) >= 0
                            containError = True
                            removedFields += 1
                            tmpZoneOrSField = neo.zm.zones(i).id + removedFields
                        End While
                    End If


                    tmpId = String.Concat("Z", tmpZoneOrSField.ToString("0000"))


                    If dctAux.ContainsKey(tmpId) Then
                        neo.zm.zones(i).name = dctAux.Item(tmpId)
                        neo.zm.zones(i).desc = dctAux2.Item(tmpId)


                    Else

                        neo.zm.zones(i).name = fsGetDefaultZoneName(neo.zm.zones(i).id)
                        neo.zm.zones(i).desc = neo.zm.zones(i).name
                        containsZoneNames = True

                    End If

                Next
            End If
        End If

        ' The removed lists are cleared so their offsets apply to this pass only.
        ZMExtraInfoControl.removedSources = New UInt16() {}
        ZMExtraInfoControl.removedOutputs = New UInt16() {}
        ZMExtraInfoControl.removedZones = New UInt16() {}


        If Not foundField Then
            ZMExtraInfoControl.newSourcesInfoId = New UInt16() {}
            ZMExtraInfoControl.newSourcesInfoName = New String() {}
            ZMExtraInfoControl.newSourcesInfoDesc = New String() {}

        End If
        ZMExtraInfoControl.semaphore.Release()
        LockSemaphoreTaken = False

        vector = Nothing
        dctAux = Nothing
        dctAux2 = Nothing


        ' The file is consumed once applied, so the merge runs once per received file.
        TryDeleteFile(Path.Combine(workingPath, ZM_EXTRA_INFO_LOCAL_FILENAME))

        ' Any mismatch is pushed back only on firmware 124 or later and not from SIME. An import
        ' already in transfer is aborted first, and the semaphore is released before the import is
        ' started.
        If (error0 Or containsSourceNames Or containsZoneNames Or containsOutputNames Or containError Or foundField) And neo.deviceInfo.etxFwVer >= 124 And Not ConnectedFromSime Then
            ZMExtraInfoControl.semaphore.WaitOne()
            LockSemaphoreTaken = True
            If th.sending = True Then
                If th.internalOpCode = FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then
                    foUdpFileAbortTransfers_Local()
                End If
            End If

            foEncodeZoneManagerExtraInfo(neo.zm, ZMExtraInfoControl.fileName)

            ZMExtraInfoControl.semaphore.Release()
            LockSemaphoreTaken = False
            foImportZoneManagerExtraInfo(ZMExtraInfoControl.fileName) '   Call the SM in NEO
        Else
            ' Nothing needed correcting, so the slot takes the device's version.
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_EXTRA_INFO) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ZM_EXTRA_INFO)
        End If
        Exit Sub
' Reached by the explicit GoTo rejections and by any runtime error. Setting -1 leaves the slot out
' of step with any real version.
Err:

        vector = Nothing
        dctAux = Nothing
        dctAux2 = Nothing
        If File.Exists(Path.Combine(workingPath, ZM_EXTRA_INFO_LOCAL_FILENAME)) = True Then
            File.Delete(Path.Combine(workingPath, ZM_EXTRA_INFO_LOCAL_FILENAME))
        End If


        If LockSemaphoreTaken Then
            ZMExtraInfoControl.semaphore.Release()
        End If

        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_EXTRA_INFO) = -1

    End Sub

#Region "NEO Sources Broadcast Section"
    ''' <summary>
    ''' Decodes the CobraNet broadcast settings: flags byte, source mask and 16-bit bundle number.
    ''' </summary>
    Private Sub procesa_Sources_Broadcast(ByRef command() As Byte)

        Dim udr As UInt16 = NEO240EN_COMMAND_HEADER_SIZE '8   'ultimo data read
        Dim dataVer As UInt16 = Convert.ToUInt16(command(udr)) : udr += 1

        Dim currMsk, srcMask As Byte

        Dim currentSources() As Byte

        ReDim currentSources(-1)

        ' Four bytes must follow the version: flags, mask and two bundle bytes.
        If (command.Length - udr) < 4 Then Exit Sub

        ' Bits 0, 1 and 2 of the first byte give enable, dinamic and privateMode.
        neo.zm.cnBroadcast.enable = CBool(command(udr) And 1)
        neo.zm.cnBroadcast.dinamic = CBool(command(udr) And 2)
        neo.zm.cnBroadcast.privateMode = CBool(command(udr) And 4)
        udr += 1
        currMsk = command(udr) : udr += 1

        Array.Reverse(command, udr, 2)
        neo.zm.cnBroadcast.bundle = BitConverter.ToUInt16(command, udr) : udr += 2

        ' Each set bit of the mask becomes a one-based source number in disabledSources, so a mask
        ' of 0x09 gives {1, 4} and a mask of 0 an empty array.
        For s As Integer = 0 To 7
            srcMask = (1 << s)
            If (currMsk And srcMask) Then
                'Fuente Activa
                ReDim Preserve currentSources(currentSources.Length)
                currentSources(currentSources.Length - 1) = s + 1
            End If
        Next

        neo.zm.cnBroadcast.disabledSources = currentSources

        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.SOURCES_BROADCAST) = dataVer

    End Sub

#End Region

#Region "Timers Section"


#End Region

#Region "KILL CONNECTION"
#End Region

    ''' <summary>
    ''' Installed events reply (20022), the answer to foGetInstalledEvents(startIndex). Same shape
    ''' as the trigger, condition and action replies. After the 8-byte header: data version (1),
    ''' event count (1), then records up to the end of the packet:
    ''' position (1, one-based: E05 is 5 and goes to eInstalled(4)),
    ''' flags (1, firmware 107 and later only: bit 6 = VA event; bit 5 = installed, as in the
    ''' siblings, not stored), data length (1), name length (1), description length (1), then the
    ''' event data, name and description, which are skipped.
    ''' Only what the library reads is kept: eCount, the array length, id, vaEvent
    ''' (fCheckValidTriggerCode, fCheckValidTriggersInCondition) and dataVer (fAskMissingEventsInfo).
    ''' When every event carries the reply's version, slot INSTALLED_EVENTS is marked in sync.
    ''' Otherwise the first stale position is requested again.
    ''' </summary>
    Private Sub procesa_Installed_Events_Response(ByRef command() As Byte)
        Dim current As Integer = NEO240EN_COMMAND_HEADER_SIZE
        Dim dataVer As Int16
        Dim pos As Byte
        Dim i As Integer

        ' Both the version and the count must be present.
        If Not packetHasBytes(command, current, 2) Then Exit Sub
        dataVer = command(current)
        current += 1
        neo.events.eCount = command(current)
        current += 1

        ' A count of 0 clears the table and marks the slot in sync at once.
        If neo.events.eCount = 0 Then
            neo.events.eInstalled = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_EVENTS) = dataVer
            Exit Sub
        End If

        ' Preserve keeps entries from earlier replies. A reply that covers only some positions
        ' therefore adds to them, and the version check below sees every position.
        ReDim Preserve neo.events.eInstalled(neo.events.eCount - 1)
        Dim flagsLen As Integer = If(neo.deviceInfo.etxFwVer >= 107, 1, 0)

        Do While current < command.Length
            pos = command(current)
            ' A position outside the table ends parsing and skips the sync check, so the slot is
            ' not updated by this reply.
            If pos < 1 Or pos > neo.events.eInstalled.Length Then Exit Sub
            current += 1
            If Not packetHasBytes(command, current, flagsLen + 3) Then Exit Sub

            Dim isVA As Boolean = False
            If flagsLen > 0 Then
                isVA = (command(current) And BIT_6) <> 0
                current += 1
            End If
            ' data + name + description lengths: the record body is skipped.
            Dim bodyLen As Integer = CInt(command(current)) + command(current + 1) + command(current + 2)
            current += 3
            If Not packetHasBytes(command, current, bodyLen) Then Exit Sub
            current += bodyLen

            neo.events.eInstalled(pos - 1).id = pos
            neo.events.eInstalled(pos - 1).vaEvent = isVA
            neo.events.eInstalled(pos - 1).dataVer = dataVer
        Loop

        ' Positions are one-based, so a stale eInstalled(2) asks again from position 3.
        For i = 1 To neo.events.eInstalled.Length
            If neo.events.eInstalled(i - 1).dataVer <> dataVer Then
                foGetInstalledEvents(CByte(i))
                Exit Sub
            End If
        Next
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_EVENTS) = dataVer
    End Sub

    ''' <summary>
    ''' Installed presets reply (20025), the answer to foGetInstalledPresets(startIndex). After the
    ''' 8-byte header: data version (1), preset count (1), then records up to the end of the
    ''' packet: position (1, zero-based, the numbering startIndex uses: the param updater asks
    ''' foGetInstalledPresets(0) and foGetInstalledPresets(arrayIndex)), date (6: year - 2000,
    ''' month, day, hour, minute, second, as foSetTime sends it), name length (1), description
    ''' length (1), name, description. Date, name and description are skipped.
    ''' Only what the library reads is kept: the array length, id and dataVer (param updater,
    ''' compared with slot INSTALLED_PRESETS). When every preset carries the reply's version the
    ''' slot is marked in sync; otherwise the first stale position is requested again.
    ''' </summary>
    Private Sub procesa_Installed_Presets_Response(ByRef command() As Byte)
        Dim current As Integer = NEO240EN_COMMAND_HEADER_SIZE
        Dim dataVer As Int16
        Dim count As Byte
        Dim pos As Byte
        Dim i As Integer

        If Not packetHasBytes(command, current, 2) Then Exit Sub
        dataVer = command(current)
        current += 1
        count = command(current)
        current += 1

        If count = 0 Then
            neo.presets = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_PRESETS) = dataVer
            Exit Sub
        End If

        ' Preserve keeps versions from earlier replies, so several replies can complete the table
        ' together.
        ReDim Preserve neo.presets(count - 1)

        Do While current < command.Length
            pos = command(current)
            ' Positions are zero-based, so a position equal to the table length is already outside
            ' it.
            If pos >= neo.presets.Length Then Exit Sub
            current += 1
            If Not packetHasBytes(command, current, 8) Then Exit Sub
            ' date (6) + name length + description length: the record body is skipped.
            Dim bodyLen As Integer = 6 + 2 + CInt(command(current + 6)) + command(current + 7)
            If Not packetHasBytes(command, current, bodyLen) Then Exit Sub
            current += bodyLen

            neo.presets(pos).id = pos
            neo.presets(pos).dataVer = dataVer
        Loop

        ' Here the index is itself the zero-based position that foGetInstalledPresets takes.
        For i = 0 To neo.presets.Length - 1
            If neo.presets(i).dataVer <> dataVer Then
                foGetInstalledPresets(CByte(i))
                Exit Sub
            End If
        Next
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_PRESETS) = dataVer
    End Sub

    ''' <summary>
    ''' RS-485 self-test result (20049). No data version: this record has no slot in
    ''' NEO_DATA_VERSIONS. After the 8-byte header one byte of flags: bit 0 = test error,
    ''' bit 1 = VA to PA error, bit 2 = PA to VA error. lastExecution is the time the reply
    ''' arrived. Fills serial_selftest_result.
    ''' </summary>
    Private Sub procesa_Serial_Self_Test_Result(ByRef command() As Byte)
        Dim udr As Integer = NEO240EN_COMMAND_HEADER_SIZE
        If Not packetHasBytes(command, udr, 1) Then Exit Sub

        Dim flags As Byte = command(udr)
        serial_selftest_result.test_error = (flags And BIT_0) <> 0
        serial_selftest_result.VA_to_PA_error = (flags And BIT_1) <> 0
        serial_selftest_result.PA_to_VA_error = (flags And BIT_2) <> 0
        serial_selftest_result.lastExecution = DateTime.Now
    End Sub

    ''' <summary>
    ''' Player status reply (20055). No data version: this record has no slot in
    ''' NEO_DATA_VERSIONS. After the 8-byte header: slot count (1), then 6 bytes per slot, slot 1
    ''' first (playerSlots(0)): status (1, PLAYER_SLOT_STATUS, 0 = idle), remaining repetitions
    ''' (1), message id (1, signed), message length as minutes (1) and seconds (1) like the audio
    ''' record info reply, id of the event that started the message (1).
    ''' neo.playerSlots is replaced only when the whole reply is present.
    ''' </summary>
    Private Sub procesa_Player_Status(ByRef command() As Byte)
        Dim udr As Integer = NEO240EN_COMMAND_HEADER_SIZE
        Dim count As Byte
        Dim i As Integer

        If Not packetHasBytes(command, udr, 1) Then Exit Sub
        count = command(udr)
        udr += 1
        If count = 0 Then
            neo.playerSlots = Nothing
            Exit Sub
        End If
        ' The whole reply is checked before anything is built, so a short frame leaves the
        ' previous slots untouched.
        If Not packetHasBytes(command, udr, CInt(count) * 6) Then Exit Sub

        Dim slots(count - 1) As stNEO240EN_PLAYER_SLOT
        For i = 0 To count - 1
            slots(i).status = command(udr) : udr += 1
            slots(i).remainigRep = command(udr) : udr += 1
            slots(i).msgId = myCSByte(command(udr)) : udr += 1
            ' Hours are 0, so minutes 2 and seconds 30 give 00:02:30.
            slots(i).msgLen = New TimeSpan(0, command(udr), command(udr + 1)) : udr += 2
            slots(i).activeEventId = command(udr) : udr += 1
        Next
        ' A single assignment replaces the array, so readers see either the old slots or the
        ' complete new set.
        neo.playerSlots = slots
    End Sub

End Class
